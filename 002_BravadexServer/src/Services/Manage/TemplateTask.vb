Imports System.IO
Imports System.IO.Compression
Imports Bravadex.Services
Imports Bravadex.Services.Manage
Imports Jade.Data
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core.Plugins

Namespace Services.Manage

  ''' <summary>
  ''' Imports Bravadex templates
  ''' </summary>
  Friend NotInheritable Class TemplateTask
    Inherits ServiceTask

    ''' <summary>
    ''' Identifies the plugin whose "translation" files are read for mapping data and whose
    ''' "template" files are replaced by this import.
    ''' </summary>
    Private ReadOnly PluginID As Guid
    ''' <summary>
    ''' Keyed by the SubType of each mapping file, holding the schema attributes declared on the
    ''' roots of the mapping files of that subtype; both keys and values compare case-insensitively.
    ''' </summary>
    Private ReadOnly SchemaMap As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Gets a key for every listed mapping file, even one with no version elements, so Validate can
    ''' tell an unmapped type apart from an unmapped version of a known type.
    ''' </summary>
    Private ReadOnly VersionMap As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Types already seen in this package; its default comparer is case-sensitive, which suits
    ''' values produced by WorkbookType.ToString.
    ''' </summary>
    Private ReadOnly TemplateTypes As New HashSet(Of String)

    ''' <summary>
    ''' Private so that instances are only built through RunImport.
    ''' </summary>
    Private Sub New(pluginID As Guid)
      Me.PluginID = pluginID
    End Sub

    ''' <summary>
    ''' Hands ImportTemplatesTask and the package to RunTask and returns the new task's Id so the
    ''' caller can follow its progress.
    ''' </summary>
    Friend Shared Function RunImport(pluginID As Guid, req As PackageDTO) As TaskDTO
      Dim task = New TemplateTask(pluginID)
      task.RunTask(AddressOf task.ImportTemplatesTask, req)
      Return New TaskDTO(task.Id)
    End Function

    ''' <summary>
    ''' A MappingException leaves both Using blocks before it is caught, so the session and
    ''' transaction are disposed first; it is recorded as an error and marks the task failed, while
    ''' any other exception type is not caught here.
    ''' </summary>
    Private Sub ImportTemplatesTask(state As Object)
      Dim req = DirectCast(state, PackageDTO)

      Try
        Using New CoreSession()
          Using New CoreTransaction()
            ImportTemplates(req)
          End Using
        End Using
      Catch ex As MappingException
        AddError(ex.Message)

        'problem: fail the task
        Failed = True
      End Try
    End Sub

    Private Sub ImportTemplates(req As PackageDTO)
      'total steps will be = 1 + (number of templates * 3)
      AddSteps(1)
      ' For a package with 4 templates this gives 1 + 4 * 3 = 13 steps: one after the mapping
      ' files load and three per template. CountTemplates throws when no entry qualifies, so
      ' nothing is loaded or deleted for an empty package.
      AddSteps(CountTemplates(req.FilePath) * 3)

      'load the mapping files; that way we can see if there is any version missing.
      LoadMappingFiles()

      NextStep(1)

      'load the templates from the package file
      Dim firstRun = True
      ' UnPackFiles is lazy, so each entry is read only when the loop reaches it and the archive
      ' stays open until the loop ends.
      For Each template In UnPackFiles(req.FilePath)

        'kick it off for this file
        NextStep(1)

        'validate the file
        Validate(template)

        NextStep(1)

        'delete the existing templates
        If firstRun Then
          ' The deletion runs only after the first template has passed Validate, so a package
          ' whose first template is rejected leaves the stored templates untouched.
          DeleteTemplates()
          firstRun = False
        End If

        'save the template as a new entity
        SaveTemplate(template)

        NextStep(1)
      Next

    End Sub

#Region " Helper Functions "

    ''' <summary>
    ''' Name and Content come from the archive entry; Type, Schema and Version are filled in by
    ''' Validate before SaveTemplate reads them.
    ''' </summary>
    Private NotInheritable Class Template
      Friend Property Name As String
      Friend Property Content As Byte()
      Friend Property [Type] As String
      Friend Property Schema As String
      Friend Property Version As String
    End Class

    Private Function UnPackFile(entry As ZipArchiveEntry) As Template
      SetAction(My.Resources.TEMPLATE_UNPACKING_FILE, entry.FullName)

      Dim length = entry.Length
      ' The buffer is a single array with an Integer index, so larger entries are rejected.
      If length >= Integer.MaxValue Then Throw New MappingException(My.Resources.TEMPLATE_FILE_TOO_BIG)

      Dim data(0 To Convert.ToInt32(length) - 1) As Byte
      ' A MemoryStream over a fixed array cannot grow, so CopyTo writes straight into data, which
      ' is what the Template returns.
      Dim ms As New MemoryStream(data)

      Using stream = entry.Open()
        stream.CopyTo(ms)
      End Using

      Return New Template() With {
        .Name = entry.Name,
        .Content = data
      }
    End Function

    Private Function CountTemplates(filePath As String) As Integer
      Dim count As Integer = 0
      Using fs = New FileStream(filePath, FileMode.Open, FileAccess.Read)
        ' leaveOpen is True; the outer Using closes the FileStream.
        Using archive = New ZipArchive(fs, ZipArchiveMode.Read, True)
          For Each entry In archive.Entries
            If IsTemplate(entry) Then
              count += 1
            End If
          Next
        End Using
      End Using

      If count = 0 Then
        Throw New MappingException(My.Resources.TEMPLATE_NO_FILES_FOUND)
      End If

      Return count
    End Function

    Private Iterator Function UnPackFiles(filePath As String) As IEnumerable(Of Template)
      AddInfo(My.Resources.TEMPLATE_UNPACKING)
      SetAction(My.Resources.TEMPLATE_UNPACKING)

      Using fs = New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Using archive = New ZipArchive(fs, ZipArchiveMode.Read, True)
          For Each entry In archive.Entries
            If IsTemplate(entry) Then
              Yield UnPackFile(entry)
            End If
          Next
        End Using
      End Using
    End Function

    Private Function IsTemplate(entry As ZipArchiveEntry) As Boolean
      ' Entries whose path ends in a slash have an empty Name, so directory entries are skipped
      ' before the extension check.
      If String.IsNullOrWhiteSpace(entry.Name) Then Return False
      Return WorkbookReader.HasValidExtension(entry.Name)
    End Function

    ''' <summary>
    ''' Load the mapping files and save the versions in the map
    ''' </summary>
    Private Sub LoadMappingFiles()
      For Each file In PluginFile.List(PluginID, "translation")
        Dim doc = file.GetMetadataXML

        'save the schema of the mapping file
        Dim schema = doc.Root.@schema
        ' A mapping file without a schema attribute adds nothing to SchemaMap, so for its subtype
        ' the schema check is skipped unless another file of that subtype declares one.
        If Not String.IsNullOrWhiteSpace(schema) Then
          Dim map As HashSet(Of String) = Nothing
          If Not SchemaMap.TryGetValue(file.SubType, map) Then
            map = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SchemaMap(file.SubType) = map
          End If
          map.Add(schema)
        End If

        Dim vMap As HashSet(Of String) = Nothing
        If Not VersionMap.TryGetValue(file.SubType, vMap) Then
          vMap = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
          VersionMap(file.SubType) = vMap
        End If

        'add the mapped versions
        For Each elementItem In doc.Root.<version>
          vMap.Add(elementItem.Value.Trim)
        Next
      Next

      ' Since every listed file adds a VersionMap key, a count of zero means no translation files
      ' exist at all.
      If VersionMap.Count = 0 Then
        AddWarn(My.Resources.TEMPLATE_NO_MAPPING_FILES)
      End If
    End Sub

    Private Sub Validate(template As Template)
      ' The reader throws MappingException when the version text is missing or its first word is
      ' not a known type, which fails the whole task.
      Dim reader = New WorkbookReader(template.Name, template.Content)
      template.Type = reader.Type.ToString
      template.Schema = reader.Schema
      template.Version = reader.Version

      'make sure that the types are not been repeated
      If Not TemplateTypes.Add(template.Type) Then
        Throw New MappingException(My.Resources.TEMPLATE_DUPLICATE_TYPE, template.Type)
      End If

      'get the list of schemas
      Dim sMap As HashSet(Of String) = Nothing
      ' The schema is only checked when the template has one and schemas are known for its type; a
      ' mismatch only warns.
      If template.Schema IsNot Nothing AndAlso SchemaMap.TryGetValue(template.Type, sMap) Then
        'see if the schema is included in the map of schemas
        If Not sMap.Contains(template.Schema) Then
          AddWarn(My.Resources.TEMPLATE_NO_MAPPING_SCHEMA, template.Schema)
        End If
      End If

      'is this version mapped?
      Dim vMap As HashSet(Of String) = Nothing
      ' Missing mappings produce warnings only, so the template is still saved.
      If Not VersionMap.TryGetValue(template.Type, vMap) Then
        AddWarn(My.Resources.TEMPLATE_NO_MAPPING_TYPE, template.Type)
      Else
        If Not vMap.Contains(template.Version) Then
          AddWarn(My.Resources.TEMPLATE_NO_MAPPING_VERSION, template.Version)
        End If
      End If

    End Sub

    Private Sub DeleteTemplates()
      ' Removes every "template" file of this plugin, whatever its subtype.
      PluginFile.DeleteFiles(PluginID, "template")
    End Sub

    Private Sub SaveTemplate(template As Template)
      ' The subtype is the template type, matching how LoadMappingFiles keys mapping files by
      ' SubType.
      Dim f As New PluginFile(PluginID, template.Name, "template", template.Type)

      'set the metadata
      Dim metaData = <metadata type=<%= template.Type %> schema=<%= template.Schema %>>
                       <version><%= template.Version %></version>
                     </metadata>
      ' In a Visual Basic XML literal an embedded attribute value of Nothing omits the attribute,
      ' so templates without a schema get no schema attribute.
      f.SetMetadataXML(metaData)

      f.SetContent(template.Content)
      f.Persist()
    End Sub

#End Region

  End Class

End Namespace
