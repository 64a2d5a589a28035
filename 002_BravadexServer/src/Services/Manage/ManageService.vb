' Provides service operations to list, export and import the current plugin's translation mappings
' and templates, and to load and save its single overrides document. Each operation first resolves
' the plugin ID through BravadexServer.GetPlugin(False), then reads or writes plugin files inside
' a CoreSession and CoreTransaction that are opened in that order and disposed in reverse. Both
' export operations share ExportFiles, which writes either one raw file or a zip of several into
' the work directory and returns its path and download name. Saving overrides validates the XML
' before any database work, so rejected content never replaces the stored file.
Imports Bravadex.Services.Manage
Imports ProspectDirector.Core.Plugins
Imports Jade.Data
Imports Jade.Services
Imports Jade.Services.Contracts
Imports Jade.Server.Services

Namespace Services.Manage
    Friend NotInheritable Class ManageService
        Inherits ServiceHost(Of IManageService, ManageService)
        Implements IManageService

#Region " METHODS "

#Region " EXPORT MAPPINGS "

        <ServiceOperation()>
        Friend Function ExportMappings(req As ExportRequest) As ServiceResponse(Of ExportResponse) Implements IManageService.ExportMappings

            ' The file type "translation" must match the subtype ListMappings reads, so that the
            ' IDs a client gets from listing resolve here; "Translations" only prefixes the zip
            ' name.
            Return New ServiceResponse(Of ExportResponse)(ExportFiles(req.FileIDs, "translation", "Translations"))

        End Function

#End Region

#Region " EXPORT TEMPLATES "

        <ServiceOperation()>
        Friend Function ExportTemplates(req As ExportRequest) As ServiceResponse(Of ExportResponse) Implements IManageService.ExportTemplates

            Return New ServiceResponse(Of ExportResponse)(ExportFiles(req.FileIDs, "template", "Templates"))

        End Function

#End Region

#Region " IMPORT MAPPINGS "

        <ServiceOperation()>
        Friend Function ImportMappings(req As PackageDTO) As ServiceResponse(Of Tasks.TaskDTO) Implements IManageService.ImportMappings

            ' PluginID is nullable, and calling .Value on it throws InvalidOperationException when
            ' the plugin has no ID.
            Dim pluginID As Guid? = BravadexServer.GetPlugin(False).PluginID
            Return New ServiceResponse(Of Tasks.TaskDTO)(MappingTask.RunImport(pluginID.Value, req))

        End Function

#End Region

#Region " IMPORT TEMPLATES "

        <ServiceOperation()>
        Friend Function ImportTemplates(req As PackageDTO) As ServiceResponse(Of Tasks.TaskDTO) Implements IManageService.ImportTemplates

            Dim pluginID As Guid? = BravadexServer.GetPlugin(False).PluginID
            Return New ServiceResponse(Of Tasks.TaskDTO)(TemplateTask.RunImport(pluginID.Value, req))

        End Function

#End Region

#Region " LIST MAPPINGS "

        <ServiceOperation()>
        Friend Function ListMappings() As ServiceResponse(Of MappingCollection) Implements IManageService.ListMappings

            Dim pluginID As Guid = BravadexServer.GetPlugin(False).PluginID.Value

            Dim list As New List(Of MappingDTO)

            Using cn As New CoreSession
                Using tx As New CoreTransaction
                    ' One translation file can yield several rows, one per "version" element in
                    ' its metadata, and these rows differ only in Version; a file with no version
                    ' elements adds no rows.
                    For Each file As PluginFile In PluginFile.List(pluginID, "translation")
                        Dim xml As XDocument = file.GetMetadataXML()
                        For Each el As XElement In xml.Root.Elements("version")
                            Dim mapping As New MappingDTO
                            mapping.ID = file.Id
                            mapping.Name = file.FileName
                            mapping.Type = file.SubType
                            mapping.Version = ManageService.GetVersion(el)
                            mapping.CreatedBy = file.CreatedBy
                            ' CreatedDate.Value throws if the date is missing, and "g" formats it
                            ' as a short date and time in the current culture.
                            mapping.CreatedDate = file.CreatedDate.Value.ToString("g")
                            list.Add(mapping)
                        Next
                    Next
                End Using
            End Using

            ' Version is a string, so it sorts textually, and "10" comes before "9".
            Dim res As New MappingCollection(list.OrderBy(Function(mapping) mapping.Type).ThenBy(Function(mapping) mapping.Version))
            Return New ServiceResponse(Of MappingCollection)(res)

        End Function

#End Region

#Region " LIST TEMPLATES "

        <ServiceOperation()>
        Friend Function ListTemplates() As ServiceResponse(Of TemplateCollection) Implements IManageService.ListTemplates

            Dim pluginID As Guid = BravadexServer.GetPlugin(False).PluginID.Value

            Dim list As New List(Of TemplateDTO)

            Using cn As New CoreSession
                Using tx As New CoreTransaction
                    For Each file As PluginFile In PluginFile.List(pluginID, "template")
                        Dim xml As XDocument = file.GetMetadataXML()
                        ' Unlike ListMappings, this reads only the first version element, and
                        ' First throws InvalidOperationException for a template whose metadata has
                        ' none.
                        Dim el As XElement = xml.Root.Elements("version").First()
                        Dim template As New TemplateDTO
                        template.ID = file.Id
                        template.Name = file.FileName
                        template.Type = file.SubType
                        template.Version = ManageService.GetVersion(el)
                        template.CreatedBy = file.CreatedBy
                        template.CreatedDate = file.CreatedDate.Value.ToString("g")
                        list.Add(template)
                    Next
                End Using
            End Using

            Dim res As New TemplateCollection(list.OrderBy(Function(template) template.Type))
            Return New ServiceResponse(Of TemplateCollection)(res)

        End Function

#End Region

        ''' <summary>
        ''' Returns the second space-separated token of the element text, e.g. "  Version 2.1 "
        ''' splits to {"Version", "2.1"} and gives "2.1"; text with fewer than two tokens throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Private Shared Function GetVersion(e As XElement) As String
            Return e.Value.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)(1).Trim()
        End Function

#Region " OVERRIDES "

#Region " LOAD OVERRIDES "

        <ServiceOperation()>
        Friend Function LoadOverrides() As ServiceResponse(Of OverridesDTO) Implements IManageService.LoadOverrides

            Dim pluginID As Guid = BravadexServer.GetPlugin(False).PluginID.Value

            Using cn As New CoreSession
                Using tx As New CoreTransaction
                    Dim file As PluginFile = PluginFile.Load(pluginID, "overrides")
                    Dim res As New OverridesDTO
                    ' Content stays Nothing when no overrides file has been stored, so callers can
                    ' tell "never saved" apart from saved empty content.
                    res.Content = If(file Is Nothing, Nothing, file.GetStringContent())
                    Return New ServiceResponse(Of OverridesDTO)(res)
                End Using
            End Using

        End Function

#End Region

#Region " SAVE OVERRIDES "

        <ServiceOperation()>
        Friend Function SaveOverrides(req As OverridesDTO) As ServiceResponse Implements IManageService.SaveOverrides

            Dim pluginID As Guid = BravadexServer.GetPlugin(False).PluginID.Value

            ' Validation runs before the session opens, so invalid content is rejected before the
            ' stored file is loaded or changed.
            ValidateOverrides(req.Content)

            Using cn As New CoreSession
                Using tx As New CoreTransaction
                    Dim file As PluginFile = PluginFile.Load(pluginID, "overrides")
                    ' The first save creates "overrides.xml" with the subtype "overrides" that
                    ' Load searches for; later saves overwrite that same record's content.
                    If file Is Nothing Then
                        file = New PluginFile(pluginID, "overrides.xml", "overrides", Nothing)
                    End If
                    file.SetStringContent(req.Content)
                    file.Persist()
                End Using
            End Using

            Return ServiceResponse.OK

        End Function

#End Region

#End Region

#End Region

#Region " SUPPORT METHODS "

        Friend Shared Function ExportFiles(fileIDs As ISet(Of Guid), fileType As String, zipPrefix As String) As ExportResponse

            Dim pluginID As Guid = BravadexServer.GetPlugin(False).PluginID.Value

            ' CreateDirectory does nothing when the directory already exists, so repeated exports
            ' reuse it.
            Dim workDir As String = BravadexServer.GetWorkDirectory(IManageService.Error.InvalidWorkDirectory)
            IO.Directory.CreateDirectory(workDir)

            Dim res As New ExportResponse
            ' The base name is a fresh GUID with no extension, which keeps each export's output
            ' path distinct; the extension is added later by whichever branch runs.
            res.FilePath = IO.Path.Combine(workDir, Guid.NewGuid().ToString("D"))

            Using cn As New CoreSession
                Using tx As New CoreTransaction

                    Dim files As List(Of PluginFile) = PluginFile.LoadFiles(pluginID, fileType, fileIDs)
                    ' This throws only when nothing at all was loaded, and the message depends on
                    ' how many IDs were asked for; if just some of several IDs are found, the
                    ' export goes on with those.
                    If files.Count = 0 Then
                        If fileIDs.Count = 0 Then
                            Throw New ServiceException(IManageService.Error.FilesNotFound, "No {0} files found.", New Object() {fileType})
                        ElseIf fileIDs.Count = 1 Then
                            Throw New ServiceException(IManageService.Error.FilesNotFound, "Selected {0} file not found.", New Object() {fileType})
                        Else
                            Throw New ServiceException(IManageService.Error.FilesNotFound, "Selected {0} files not found.", New Object() {fileType})
                        End If
                    End If
                    ' The branch depends on the number of requested IDs, not loaded files: exactly
                    ' one ID writes that file's raw bytes under its own extension, while an empty
                    ' ID set always goes to the zip branch, even if it loads a single file.
                    If fileIDs.Count = 1 Then
                        Dim file As PluginFile = files(0)
                        Dim fileExt As String = IO.Path.GetExtension(file.FileName)
                        res.FileName = file.FileName
                        res.FilePath = IO.Path.ChangeExtension(res.FilePath, fileExt)
                        IO.File.WriteAllBytes(res.FilePath, file.GetContent())
                    Else
                        ' The timestamp appears only in the download name, e.g.
                        ' "Templates-...-PM.zip"; "hh" is a 12-hour clock, so "tt" adds AM or PM
                        ' to keep morning and evening names apart.
                        res.FileName = $"{zipPrefix}-{DateTime.Now:yyyy-MM-dd-hh-mm-ss-tt}.zip"
                        res.FilePath = IO.Path.ChangeExtension(res.FilePath, ".zip")
                        Using fs As New IO.FileStream(res.FilePath, IO.FileMode.Create)
                            ' With leaveOpen True the archive does not close fs; it is disposed
                            ' first, which writes the zip's central directory, and then the outer
                            ' Using closes the stream.
                            Using z As New IO.Compression.ZipArchive(fs, IO.Compression.ZipArchiveMode.Create, True)
                                For Each file As PluginFile In files
                                    ' Entries are named by file name alone, so two files with the
                                    ' same name become two entries with the same name in the zip.
                                    Using s As IO.Stream = z.CreateEntry(file.FileName).Open()
                                        Dim data As Byte() = file.GetContent()
                                        s.Write(data, 0, data.Length)
                                    End Using
                                Next
                            End Using
                        End Using
                    End If

                End Using
            End Using

            Return res

        End Function

        Private Shared Sub ValidateOverrides(content As String)
            ' Empty or whitespace content skips validation and is saved as is.
            If String.IsNullOrWhiteSpace(content) Then
                Exit Sub
            End If
            Try
                Dim xml As XDocument = XDocument.Parse(content, LoadOptions.SetLineInfo)
                Dim [overrides] As New MappingOverrides(xml)
                [overrides].Validate(AddressOf ValidationHandler)
            Catch ex As ServiceException
                ' ServiceExceptions thrown by ValidationHandler pass through unchanged and keep
                ' their Line tag; any other failure, such as an XML parse error, is wrapped as
                ' InvalidOverrides using its message.
                Throw
            Catch ex As Exception
                Throw New ServiceException(IManageService.Error.InvalidOverrides, ex.Message)
            End Try
        End Sub

        Private Shared Sub ValidationHandler(obj As Object, e As Xml.Schema.ValidationEventArgs)
            ' Throwing here stops validation at the first problem, and LineNumber is available
            ' because the document was parsed with SetLineInfo.
            Throw New ServiceException(IManageService.Error.InvalidOverrides, e.Exception.Message).AddTag("Line", e.Exception.LineNumber)
        End Sub

#End Region

    End Class
End Namespace
