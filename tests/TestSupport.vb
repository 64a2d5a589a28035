Imports System.IO
Imports System.IO.Compression
Imports Bravadex.Services
Imports Bravadex.Services.Manage
Imports ClosedXML.Excel
Imports Jade.Server.Services
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core.Extensions

' The tests share the host's records, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the host as the program does, and makes the files the jobs take.
''' </summary>
Friend Module TestSupport

    Friend ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)

    Private Function FindRoot(dir As String) As String
        Return If(File.Exists(Path.Combine(dir, "Bravadex.slnx")), dir, FindRoot(Path.GetDirectoryName(dir)))
    End Function

    Friend Function Sample(name As String) As String
        Return Path.Combine(Root, "stubs", "Host", "samples", name)
    End Function

    Friend Dir As String

    ''' <summary>
    ''' Loads the sample records (on another platform version when given) with a new work folder.
    ''' </summary>
    Friend Sub StartHost(Optional platform As String = Nothing)
        Dir = Directory.CreateTempSubdirectory("bravadex").FullName
        AppContext.SetData("Bravadex.WorkDirectory", Path.Combine(Dir, "work"))
        Dim records = XDocument.Load(Path.Combine(Root, "stubs", "Host", "records.xml"))
        If platform IsNot Nothing Then records.Root.@platform = platform
        records.Save(Path.Combine(Dir, "records.xml"))
        Host.Program.Start(Path.Combine(Dir, "records.xml"))
    End Sub

    Friend ReadOnly Property Workbooks As IWorkbookService
        Get
            Return ServiceHost.GetService(Of IWorkbookService)()
        End Get
    End Property

    Friend ReadOnly Property Manage As IManageService
        Get
            Return ServiceHost.GetService(Of IManageService)()
        End Get
    End Property

    Friend Function Wait(task As TaskDTO) As TaskStatusDTO
        Return ServiceTask.GetStatus(task.Id, True)
    End Function

    Friend Function Texts(status As TaskStatusDTO) As String
        Return String.Join(Environment.NewLine, status.Messages.Select(Function(m) m.Level.ToString() & ": " & m.Text & " " & String.Join(" ", m.Details)))
    End Function

    ''' <summary>
    ''' A zip in the test folder holding the named entries.
    ''' </summary>
    Friend Function Zip(name As String, ParamArray entries() As KeyValuePair(Of String, Byte())) As String
        Dim zipPath = Path.Combine(Dir, name)
        Using z = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            For Each e In entries
                Using s = z.CreateEntry(e.Key).Open()
                    s.Write(e.Value, 0, e.Value.Length)
                End Using
            Next
        End Using
        Return zipPath
    End Function

    Friend Function Entry(name As String, content As String) As KeyValuePair(Of String, Byte())
        Return New KeyValuePair(Of String, Byte())(name, Text.Encoding.UTF8.GetBytes(content))
    End Function

    Friend Function Entry(name As String, content As Byte()) As KeyValuePair(Of String, Byte())
        Return New KeyValuePair(Of String, Byte())(name, content)
    End Function

    ''' <summary>
    ''' A copy of a sample workbook, changed by edit.
    ''' </summary>
    Friend Function Book(name As String, edit As Action(Of XLWorkbook), Optional sampleName As String = "Well-A.xlsx") As String
        Dim bookPath = Path.Combine(Dir, name)
        Using wb As New XLWorkbook(Sample(sampleName))
            edit(wb)
            wb.SaveAs(bookPath)
        End Using
        Return bookPath
    End Function

    ''' <summary>
    ''' The sample mappings and templates imported, and the sample overrides saved.
    ''' </summary>
    Friend Sub ImportSamples(Optional withOverrides As Boolean = True)
        Assert.False(Wait(Manage.ImportMappings(New PackageDTO With {.FilePath = Sample("mappings.zip")}).Data).Failed)
        Assert.False(Wait(Manage.ImportTemplates(New PackageDTO With {.FilePath = Sample("templates.zip")}).Data).Failed)
        If withOverrides Then Manage.SaveOverrides(New OverridesDTO With {.Content = File.ReadAllText(Sample("overrides.xml"))})
    End Sub

    Friend Function Import(entID As Integer, filePath As String, Optional type As WorkbookType = WorkbookType.MMRA,
                           Optional folder As String = Nothing, Optional script As Integer? = Nothing) As TaskStatusDTO
        Return Wait(Workbooks.ImportWorkbook(New ImportRequest With {.EntityID = entID, .FileType = type, .FilePath = filePath,
            .FileName = Path.GetFileName(filePath), .FolderID = folder, .ScriptID = script}).Data)
    End Function

    ''' <summary>
    ''' The stored values of the entity's rows of the extension, by column custom ID.
    ''' </summary>
    Friend Function Rows(entID As Integer, extID As String) As List(Of Dictionary(Of String, Object))
        Dim ext = Extension.Load(extID)
        Return ExtensionRow.All().Where(Function(r) r.EntityId = entID AndAlso r.ExtensionId = ext.Id).Select(
            Function(r) ext.Columns.ToDictionary(Function(c) c.CustomId, Function(c) If(r.Values.ContainsKey(c.Id), r.Values(c.Id), Nothing))).ToList()
    End Function

End Module
