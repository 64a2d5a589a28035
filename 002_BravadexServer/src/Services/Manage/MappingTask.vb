' Imports a zipped package of XML mapping files into a plugin's stored "translation" files as a
' background task. RunImport starts the task, which opens a session and a transaction, counts the
' .xml entries to size the progress, then streams each entry through unpack, validation and save.
' The validation state in SchemaMap and Versions lives on the task instance, so schemas and
' versions must be unique across all files of one package. Existing translation files are deleted
' once, just before the first validated mapping is saved, and a MappingException ends the task as
' failed.
Imports Bravadex.Services.Manage
Imports Jade.Data
Imports Jade.Services.Tasks
Imports Jade.Server.Services.Tasks
Imports ProspectDirector.Core.Plugins
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Schema


Namespace Services.Manage

  Friend NotInheritable Class MappingTask
    Inherits ServiceTask

    Private ReadOnly PluginID As Guid
    ''' <summary>
    ''' Schemas seen so far, grouped by mapping type and compared case-insensitively; the same
    ''' schema may appear under two different types but not twice within one type.
    ''' </summary>
    Private ReadOnly SchemaMap As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Every version seen so far in the package, whatever the type; a later file that repeats a
    ''' version fails validation.
    ''' </summary>
    Private ReadOnly Versions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)


    Private Sub New(ByVal pluginID As Guid)
      Me.PluginID = pluginID
    End Sub

    Friend Shared Function RunImport(ByVal pluginID As Guid, ByVal req As PackageDTO) As TaskDTO
      Dim t As New MappingTask(pluginID)
      ' The package is passed as the task state, and the returned TaskDTO carries only the task
      ' id, which the caller uses to follow progress.
      t.RunTask(AddressOf t.ImportMappingsTask, req)
      Return New TaskDTO(t.Id)
    End Function

    Private Sub ImportMappingsTask(ByVal state As Object)
      Dim req = DirectCast(state, PackageDTO)
      Try
        Using New CoreSession()
          Using New CoreTransaction()
            ImportMappingFiles(req)
          End Using
        End Using
      Catch ex As MappingException
        ' Only MappingException is turned into a task error and the Failed flag; other exception
        ' types are not caught here.
        AddError(ex.Message)
        Failed = True
      End Try
    End Sub

    Private Sub ImportMappingFiles(ByVal req As PackageDTO)
      ' Three steps per file match the three NextStep calls in the loop, so 4 XML entries give 12
      ' steps. The count also throws on a package with no XML entries, before anything is deleted.
      AddSteps(CountMappingFiles(req.FilePath) * 3)

      Dim deleteExisting = True
      For Each map As Mapping In UnPackFiles(req.FilePath)
        NextStep(1)
        Validate(map)
        NextStep(1)

        ' Deletion waits until the first mapping has passed validation, so a package whose first
        ' file is invalid leaves the existing files in place. The flag limits deletion to a single
        ' call.
        If (deleteExisting) Then
          DeleteMappings()
          deleteExisting = False
        End If

        SaveMapping(map)
        NextStep(1)
      Next

    End Sub

    Private Function UnPackMapping(ByVal entry As ZipArchiveEntry) As Mapping

      SetAction(My.Resources.MAPPING_UNPACKING_FILE, entry.FullName)
      Dim result As Mapping

      Using s = entry.Open()
        Dim doc As XDocument = XDocument.Load(s, LoadOptions.SetLineInfo)
        result = New Mapping(doc, entry.Name)
      End Using
      Return result
    End Function

    Private Function CountMappingFiles(ByVal filePath As String) As Integer
      Dim result As Integer = 0

      Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Using archive As New ZipArchive(stream, ZipArchiveMode.Read, True)

          For Each entry In archive.Entries
            If IsMappingFile(entry) Then
              result += 1
            End If
          Next
        End Using
      End Using

      If result = 0 Then
        Throw New MappingException(My.Resources.MAPPING_NO_FILES_FOUND)
      End If
      Return result
    End Function

    Private Function IsMappingFile(ByVal entry As ZipArchiveEntry) As Boolean
      ' Directory entries have an empty Name and are skipped. The extension check ignores case, so
      ' "maps/Order.XML" counts.
      If String.IsNullOrWhiteSpace(entry.Name) Then Return False
      If Not IO.Path.GetExtension(entry.Name).Equals(".xml", StringComparison.OrdinalIgnoreCase) Then Return False
      Return True
    End Function

    Private Sub Validate(ByVal mapping As Mapping)
      AddInfo(My.Resources.MAPPING_VALIDATING_FILE, mapping.Name)
      SetAction(My.Resources.MAPPING_VALIDATING_FILE, mapping.Name)

      Dim errors As Integer = 0
      mapping.Validate(Sub(obj, e)
                         If e.Severity = XmlSeverityType.Error Then
                           AddWarn("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
                         ElseIf e.Severity = XmlSeverityType.Warning Then
                           AddWarn("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
                         End If
                         ' The counter also grows for warnings, so a single warning rejects the
                         ' file.
                         errors += 1
                       End Sub)

      If errors > 0 Then
        AddError("Found {0} validation error{1}.", errors, If(errors = 1, String.Empty, "s"))
        Throw New MappingException(My.Resources.MAPPING_INVALID_FILE)
      End If

      If Not String.IsNullOrWhiteSpace(mapping.Schema) Then
        Dim schemas As HashSet(Of String) = Nothing
        If Not SchemaMap.TryGetValue(mapping.Type, schemas) Then
          schemas = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
          SchemaMap(mapping.Type) = schemas
        End If

        If schemas.Add(mapping.Schema) = False Then
          AddError(My.Resources.MAPPING_DUPLICATE_SCHEMA, mapping.Schema)
          Throw New MappingException(My.Resources.MAPPING_INVALID_FILE)
        End If
      End If

      For Each v In mapping.GetVersions()
        If Versions.Add(v) = False Then
          AddError(My.Resources.MAPPING_DUPLICATE_VERSION, v)
          Throw New MappingException(My.Resources.MAPPING_INVALID_FILE)
        End If
      Next
    End Sub

    Private Sub DeleteMappings()
      ' Removes the plugin's files in the "translation" category, which is the same category
      ' SaveMapping writes.
      PluginFile.DeleteFiles(PluginID, "translation")
    End Sub

    Private Sub SaveMapping(ByVal mapping As Mapping)
      Dim file = New PluginFile(PluginID, mapping.Name, "translation", mapping.Type)
      file.SetMetadataXML(mapping.GetMetadata())
      file.SetStringContent(mapping.GetContent())
      file.Persist()
    End Sub

    Private Iterator Function UnPackFiles(ByVal filePath As String) As IEnumerable(Of Mapping)
      AddInfo(My.Resources.MAPPING_UNPACKING)
      SetAction(My.Resources.MAPPING_UNPACKING)

      ' The archive opens only when enumeration starts. It stays open while the caller validates
      ' and saves each yielded mapping, and it is disposed when the loop ends or an exception
      ' leaves it.
      Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Using archive As New ZipArchive(stream, ZipArchiveMode.Read, True)
          For Each entry In archive.Entries
            If IsMappingFile(entry) Then
              Yield UnPackMapping(entry)
            End If
          Next
        End Using
      End Using
    End Function

  End Class

End Namespace
