' The host stand-in: a short console program that does the host platform's part and no more. It
' loads the records, installs the plug-in, offers its services, registers its web feature sets,
' then runs one command a line.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Bravadex.Server
Imports Bravadex.Services
Imports Bravadex.Services.Manage
Imports Jade.Server.Services
Imports Jade.Server.Services.Tasks
Imports Jade.Services
Imports Jade.Services.Tasks
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Security
Imports ProspectDirector.Web.Plugins
Imports ProspectDirector.Web.Plugins.Actions
Imports ProspectDirector.Web.Plugins.Editors
Imports ProspectDirector.Web.Plugins.Editors.Modifiers
Imports ProspectDirector.Web.UI.FeatureSets
Imports ProspectDirector.Web.UI.FeatureSets.Modules

Public Module Program

    Public Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Host RECORDS.xml")
            Return 2
        End If
        Start(args(0))
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            If Not String.IsNullOrWhiteSpace(line) Then
                Console.WriteLine("> " & line)
                Run(line)
            End If
            line = Console.ReadLine()
        End While
        Return 0
    End Function

    ''' <summary>
    ''' Loads the records, installs every plug-in of the server part whose platform range holds the
    ''' records' platform version, offers the services, and registers the web part's feature sets.
    ''' </summary>
    Public Sub Start(recordsPath As String)
        Dim root = RecordsFile.Load(recordsPath)
        Dim platform = New Version(root.@platform)
        Dim server = GetType(SchemaValidator).Assembly
        For Each t In server.GetTypes().Where(Function(x) Not x.IsAbstract AndAlso GetType(PluginBase).IsAssignableFrom(x))
            Dim plugin = CType(Activator.CreateInstance(t, True), PluginBase)
            PluginBase.Uninstall(plugin.Name)
            If plugin.Install(platform) Then
                Console.WriteLine("Installed {0} on platform {1}.", plugin.DisplayName, platform)
            Else
                Console.WriteLine("Not installed {0}: platform {1} is outside {2} to {3}.", plugin.DisplayName, platform, plugin.MinPlatform, plugin.MaxPlatform)
            End If
        Next
        ServiceHost.Register(server)
        Dim web = GetType(Bravadex.Web.FeatureSetsRegistrar).Assembly
        For Each t In web.GetTypes().Where(Function(x) Not x.IsAbstract AndAlso GetType(FeatureSetRegistrar).IsAssignableFrom(x))
            CType(Activator.CreateInstance(t), FeatureSetRegistrar).Register()
        Next
    End Sub

    ''' <summary>
    ''' Runs one command and prints its answer; a fault is printed, and the program goes on.
    ''' </summary>
    Public Sub Run(line As String)
        Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim arg = Function(i As Integer) If(i < words.Length AndAlso words(i) <> "-", words(i), Nothing)
        Dim workbooks = ServiceHost.GetService(Of IWorkbookService)()
        Dim manage = ServiceHost.GetService(Of IManageService)()
        Try
            Select Case words(0)
                Case "ImportMappings"
                    PrintTask(manage.ImportMappings(New PackageDTO With {.FilePath = Path.GetFullPath(arg(1))}).Data)
                Case "ImportTemplates"
                    PrintTask(manage.ImportTemplates(New PackageDTO With {.FilePath = Path.GetFullPath(arg(1))}).Data)
                Case "ImportWorkbook"
                    Dim req As New ImportRequest With {.EntityID = CInt(arg(1)), .FileType = ParseType(arg(2)),
                        .FilePath = Path.GetFullPath(arg(3)), .FileName = Path.GetFileName(arg(3)),
                        .FolderID = arg(4), .DocumentTypeID = arg(5)}
                    If arg(6) IsNot Nothing Then req.ScriptID = CInt(arg(6))
                    PrintTask(workbooks.ImportWorkbook(req).Data)
                Case "ExportWorkbook"
                    PrintTask(workbooks.ExportWorkbook(New Bravadex.Services.ExportRequest With {.EntityID = CInt(arg(1)), .FileType = ParseType(arg(2))}).Data)
                Case "ListMappings"
                    For Each m In manage.ListMappings().Data
                        Console.WriteLine("{0} | {1} | {2} | {3} | {4} | {5}", m.ID, m.Name, m.Type, m.Version, m.CreatedBy, m.CreatedDate)
                    Next
                Case "ListTemplates"
                    For Each t In manage.ListTemplates().Data
                        Console.WriteLine("{0} | {1} | {2} | {3} | {4} | {5}", t.ID, t.Name, t.Type, t.Version, t.CreatedBy, t.CreatedDate)
                    Next
                Case "ExportMappings", "ExportTemplates"
                    Dim req As New Bravadex.Services.Manage.ExportRequest
                    For Each id In words.Skip(1)
                        req.FileIDs.Add(Guid.Parse(id))
                    Next
                    Dim res = If(words(0) = "ExportMappings", manage.ExportMappings(req), manage.ExportTemplates(req)).Data
                    PrintFile(res.FileName, res.FilePath)
                Case "GetWorkbook"
                    Dim res = workbooks.GetWorkbook(CInt(arg(1))).Data
                    PrintFile(res.FileName, res.FilePath)
                Case "GetTemplate"
                    Dim res = workbooks.GetTemplate(ParseType(arg(1))).Data
                    PrintFile(res.FileName, res.FilePath)
                Case "LoadOverrides"
                    Console.WriteLine(If(manage.LoadOverrides().Data.Content, "(none)"))
                Case "SaveOverrides"
                    Dim res = manage.SaveOverrides(New OverridesDTO With {.Content = File.ReadAllText(arg(1))})
                    Console.WriteLine(If(res.HasError, res.Error, "OK"))
                Case "ValidateMapping"
                    SchemaValidator.ValidateMapping(arg(1))
                    Console.WriteLine("Validated.")
                Case "ValidateOverrides"
                    SchemaValidator.ValidateOverrides(arg(1))
                    Console.WriteLine("Validated.")
                Case "ReadWorkbook"
                    Dim reader As New WorkbookReader(arg(1))
                    Console.WriteLine("Name: {0}{4}Type: {1}{4}Version: {2}{4}Schema: {3}", reader.Name, reader.Type, reader.Version, reader.Schema, Environment.NewLine)
                Case "Record"
                    PrintRecord(CInt(arg(1)))
                Case "User"
                    Dim id = User.Find(arg(1)).FirstOrDefault()
                    If id = 0 Then Throw New ArgumentException("User not found: " & arg(1))
                    User.Current = User.Load(id)
                    Console.WriteLine("User: {0}", User.Current.DisplayName)
                Case "FeatureSets"
                    For Each fs In Configuration.Current.FeatureSets.Values
                        Console.WriteLine("{0}: categories {1}", fs.ActionType.Name, String.Join(", ", fs.Modules.OfType(Of CategoryOrder)().SelectMany(Function(x) x.Names)))
                        For Each g In fs.Groups
                            Console.WriteLine("  group {0} ({1}): {2}", g.Id, g.Name, String.Join(", ", g.Features.Select(Function(x) x.Name)))
                        Next
                    Next
                Case "EditAction"
                    EditAction(FindFeatureSet(arg(1)), words.Skip(2))
                Case "RunAction"
                    Dim action = CType(Activator.CreateInstance(FindFeatureSet(arg(1)).ActionType), ActionBase)
                    Dim res = action.Execute(New ActionContext(CInt(arg(2)), If(arg(3) Is Nothing, Nothing, Path.GetFullPath(arg(3)))))
                    If res.Task IsNot Nothing Then PrintTask(res.Task) Else PrintFile(res.FileName, res.FilePath)
                    If res.Refresh.HasValue Then Console.WriteLine("Refresh: {0}", res.Refresh)
                Case Else
                    Console.WriteLine("Unknown command: {0}", words(0))
            End Select
        Catch ex As ServiceException
            Console.WriteLine("Fault {0}: {1}", ex.Code, ex.Message)
            For Each tag In ex.Tags
                Console.WriteLine("  {0} = {1}", tag.Key, tag.Value)
            Next
        Catch ex As Exception
            Console.WriteLine("Error: {0}", ex.Message)
        End Try
    End Sub

    Private Function ParseType(text As String) As WorkbookType
        Return CType([Enum].Parse(GetType(WorkbookType), text, True), WorkbookType)
    End Function

    Private Sub PrintFile(name As String, path As String)
        Console.WriteLine("FileName: {0}", name)
        Console.WriteLine("FilePath: {0}", path)
    End Sub

    ''' <summary>
    ''' Waits for the task to end, then prints its end state, messages and tags.
    ''' </summary>
    Private Sub PrintTask(task As TaskDTO)
        PrintTask(ServiceTask.GetStatus(task.Id, True))
    End Sub

    Private Sub PrintTask(status As TaskStatusDTO)
        Console.WriteLine("Task {0}", If(status.Failed, "failed", "completed"))
        For Each msg In status.Messages
            Console.WriteLine("  {0}: {1}", msg.Level, msg.Text)
            For Each detail In msg.Details
                Console.WriteLine("      {0}", detail)
            Next
        Next
        For Each tag In status.Tags
            Console.WriteLine("  tag {0} = {1}", tag.Key, tag.Value)
        Next
    End Sub

    Private Function FindFeatureSet(action As String) As FeatureSet
        Dim found = Configuration.Current.FeatureSets.Values.FirstOrDefault(Function(x) String.Equals(x.ActionType.Name, action, StringComparison.OrdinalIgnoreCase))
        If found Is Nothing Then Throw New ArgumentException("Unknown action: " & action)
        Return found
    End Function

    ''' <summary>
    ''' Opens the action's editors as a page does, sets the given properties (NAME=VALUE), saves,
    ''' and prints the editors' lists, properties and errors, and the saved parameters.
    ''' </summary>
    Private Sub EditAction(featureSet As FeatureSet, settings As IEnumerable(Of String))
        For Each t In featureSet.Groups.SelectMany(Function(g) g.Features)
            Dim editor = CType(Activator.CreateInstance(t, New TargetContext()), ActionFeature)
            Console.WriteLine(t.Name)
            For Each item In editor.GetInitializationData()
                Dim list = TryCast(item.Value, EditorList)
                Console.WriteLine("  data {0}: {1}", item.Key, If(list Is Nothing, item.Value, String.Join(", ", list.Select(Function(x) x.Text & "=" & x.Value))))
            Next
            editor.Load()
            For Each setting In settings
                Dim pair = setting.Split({"="c}, 2)
                Dim prop = t.GetProperty(pair(0))
                If prop Is Nothing OrElse pair.Length < 2 Then Throw New ArgumentException("Unknown property: " & setting)
                prop.SetValue(editor, Convert.ChangeType(pair(1), prop.PropertyType, CultureInfo.InvariantCulture))
            Next
            editor.Save()
            For Each prop In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).OrderBy(Function(x) If(x.GetCustomAttribute(Of OrderAttribute)()?.Value, Integer.MaxValue))
                Dim category = prop.GetCustomAttribute(Of CategoryAttribute)()
                Console.WriteLine("  {0}{1} = {2}", If(category Is Nothing, "", "[" & category.Name & "] "), prop.Name, prop.GetValue(editor))
            Next
            For Each p In ActionParameter.List(editor.ActionType)
                Console.WriteLine("  parameter {0} = {1}{2}", p.Index, p.Value, If(p.Label Is Nothing, "", " (" & p.Label & ")"))
            Next
            For Each e In editor.Errors
                Console.WriteLine("  error: {0}", e)
            Next
        Next
    End Sub

    Private Sub PrintRecord(entID As Integer)
        Dim ent = ProspectDirector.Core.EntityBase.Load(entID)
        If ent Is Nothing Then Throw New ArgumentException("Entity not found: " & entID)
        Console.WriteLine("{0} ({1}) {2}", ent.Name, ent.Type?.Name, ent.Id)
        For Each row In ExtensionRow.All().Where(Function(x) x.EntityId = entID)
            Dim ext = Extension.Load(row.ExtensionId)
            Console.WriteLine("  {0} row {1}", ext.CustomId, row.Id)
            For Each col In ext.Columns
                Dim value As Object = Nothing
                If row.Values.TryGetValue(col.Id, value) AndAlso value IsNot Nothing Then
                    Console.WriteLine("    {0} = {1}", col.CustomId, Convert.ToString(value, CultureInfo.InvariantCulture))
                End If
            Next
        Next
        For Each f In ProspectDirector.Core.Files.File.All().Where(Function(x) x.EntityId = entID)
            Console.WriteLine("  file {0} ({1}, {2}) in folder {3}", f.Name, f.DocType?.Name, f.Status, f.FolderId)
        Next
    End Sub

End Module
