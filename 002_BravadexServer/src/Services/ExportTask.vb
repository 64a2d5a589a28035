' Fills a workbook template with an entity's extension data and saves it as a background task
' whose result is a file path. RunExport starts the task and returns its id. ExportWorkbookTask
' wraps the run in a session and a transaction. ExportWorkbook then walks fixed steps: load and
' authorize the entity, load the template, mapping and overrides, write each mapped worksheet,
' then save. ExportData fills each mapped cell by picking a typed writer from the column class,
' and empty values fall back to ExportNullValue. Once the task completes without failure,
' OnTaskStatus publishes the saved path and a download name in the status tags.
Imports System.IO
Imports Bravadex.Services
Imports Bravadex.Server.Mapping
Imports Aspose.Cells
Imports Jade.Data
Imports Jade.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Quotes
Imports ProspectDirector.Core.Security

Namespace Services

    Friend NotInheritable Class ExportTask
        Inherits WorkbookTask

        ''' <summary>
        ''' The constructor is private, so instances are created only through RunExport.
        ''' </summary>
        Private Sub New(pluginID As Guid, entityID As Int32)
            MyBase.New(pluginID, entityID)
        End Sub

        ''' <summary>
        ''' Only SaveWorkbook sets this, and only after the save returns, so a non-empty value means
        ''' a saved file exists.
        ''' </summary>
        Private ExportPath As String

        ''' <summary>
        ''' Tags are added only when the task is complete, not failed, and has a path. The name
        ''' joins the template type, the entity name and the template's extension: a template named
        ''' book.xlsx for entity North gives "{type} - North.xlsx".
        ''' </summary>
        Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
            If status.Complete AndAlso Not Failed AndAlso Not String.IsNullOrWhiteSpace(ExportPath) Then
                Dim ext = Path.GetExtension(Reader.Name)
                Dim name = String.Format("{0} - {1}{2}", Reader.Type, Entity.Name, ext)
                status.Tags("name") = name
                status.Tags("path") = ExportPath
            End If
        End Sub


        ''' <summary>
        ''' RunTask receives the request as its state; the returned DTO carries only the task id,
        ''' not the exported file.
        ''' </summary>
        Friend Shared Function RunExport(pluginID As Guid, req As ExportRequest) As TaskDTO
            Dim task = New ExportTask(pluginID, req.EntityID)
            task.RunTask(AddressOf task.ExportWorkbookTask, req)
            Return New TaskDTO(task.Id)
        End Function

        ''' <summary>
        ''' A WorkbookException only marks the task failed, while a MappingException also records
        ''' its message as an error. Any other exception, such as the NotSupportedException from
        ''' ExportData, is not caught here.
        ''' </summary>
        Private Sub ExportWorkbookTask(state As Object)
            Dim req As ExportRequest = CType(state, ExportRequest)
            Try
                ' The session and transaction span the whole export and are disposed in reverse
                ' order even when a step throws.
                Using New CoreSession()
                    Using New CoreTransaction()
                        ExportWorkbook(req)
                    End Using
                End Using
            Catch ex As WorkbookException
                Failed = True
            Catch ex As MappingException
                AddError(ex.Message)
                Failed = True
            End Try
        End Sub


        Private Sub ExportWorkbook(req As ExportRequest)
            Session = ExtensionSession.GetCurrent()
            ' The six base steps match the six NextStep calls below; ExportWorksheets adds one
            ' step per extension, so the total is 6 plus the extension count.
            AddSteps(6)
            LoadEntity(req.EntityID)
            ' Permissions are checked before the template is loaded, so a denied user fails before
            ' any file is read.
            CheckPermissions()
            NextStep(1)
            LoadTemplate(req)
            NextStep(1)
            LoadMapping()
            NextStep(1)
            LoadOverrides()
            NextStep(1)
            ExportWorksheets()
            NextStep(1)
            SaveWorkbook()
            NextStep(1)
        End Sub


        Private Sub ExportWorksheets()
            ' InitExport runs before CountExtensions, so the step count reflects the mapping as
            ' prepared for export.
            Mapping.InitExport()
            AddSteps(Mapping.CountExtensions())
            ' A single DAL for the entity is fetched once, and its EntId is shared by every row
            ' lookup below.
            DAL = Session.GetDAL(Entity.Id, 0)
            For Each ws In Mapping.Worksheets
                AddInfo(My.Resources.EXPORT_WORKSHEET, ws.Name)
                SetAction(My.Resources.EXPORT_WORKSHEET, ws.Name)
                For Each ext In ws.Extensions
                    ' Each extension advances one step, even when ExportExtension returns early.
                    ExportExtension(ext)
                    NextStep(1)
                Next
            Next
        End Sub

        Private Sub ExportExtension(ext As Mapping.Extension)
            ' Extensions with no mapped cells are skipped without loading their definition.
            If ext.Cells.Count = 0 Then
                Exit Sub
            End If
            Extension = LoadExtension(ext)
            ' Non-list extensions fill single cells. List extensions need a row or column limit,
            ' MaxRows wins when both are set, and a list with neither writes nothing.
            If Not Extension.IsList Then
                ExportCells(ext)
            ElseIf ext.MaxRows.HasValue Then
                ExportRows(ext)
            ElseIf ext.MaxCols.HasValue Then
                ExportColumns(ext)
            End If
        End Sub

        Private Sub ExportRows(ext As Mapping.Extension)
            ' Rows are written in the order ListRowIDs returns them. The limit is the smaller of
            ' MaxRows and the row count: MaxRows 10 with 3 stored rows fills offsets 0 to 2, and
            ' with MaxRows 2 and 5 stored rows, the last 3 are left out.
            Dim ids = New List(Of Int32)(ExtensionDAO.ListRowIDs(Extension, DAL.EntId))
            Dim i As Int32 = 0
            Dim lim = Math.Min(ext.MaxRows.GetValueOrDefault(), ids.Count)
            While i < lim
                Dim dao = New ExtensionDAO(Extension, DAL.EntId, ids(i))
                For Each mc In ext.Cells
                    ' Each mapped cell is offset downward by the record index. Formula cells are
                    ' skipped, so template formulas stay in place.
                    Dim cell = GetCell(mc, i, 0)
                    If cell.IsFormula Then
                        Continue For
                    End If
                    Dim col = GetColumn(mc)
                    Dim mcc = New Mapping.Cell(mc, cell.Name)
                    ExportData(dao, mcc, col, cell)
                Next
                i += 1
            End While
        End Sub

        ''' <summary>
        ''' Works like ExportRows, except each record moves one column to the right, bounded by
        ''' MaxCols.
        ''' </summary>
        Private Sub ExportColumns(ext As Mapping.Extension)
            Dim ids = New List(Of Int32)(ExtensionDAO.ListRowIDs(Extension, DAL.EntId))
            Dim i As Int32 = 0
            ' Reading MaxCols.Value directly is fine, because ExportExtension calls this method
            ' only when MaxCols has a value.
            Dim lim = Math.Min(ext.MaxCols.Value, ids.Count)
            While i < lim
                Dim dao = New ExtensionDAO(Extension, DAL.EntId, ids(i))
                For Each mc In ext.Cells
                    Dim cell = GetCell(mc, 0, i)
                    If cell.IsFormula Then
                        Continue For
                    End If
                    Dim col = GetColumn(mc)
                    Dim mcc = New Mapping.Cell(mc, cell.Name)
                    ExportData(dao, mcc, col, cell)
                Next
                i += 1
            End While
        End Sub


        ''' <summary>
        ''' Each mapped cell in a non-list extension receives a single value, read through a DAO
        ''' chosen for its mapped column.
        ''' </summary>
        Private Sub ExportCells(ext As Mapping.Extension)
            For Each mc In ext.Cells
                Dim cell = GetCell(mc)
                Dim col = GetColumn(mc)
                Dim dao = GetDAO(mc.Column)
                ' With debug logging on, a formula cell is reported through OnError and left
                ' untouched; otherwise WorksheetError reports it.
                If cell.IsFormula Then
                    If Log.IsDebugEnabled Then
                        OnError(mc, col, cell, My.Resources.EXPORT_CELL_FORMULA)
                        Continue For
                    Else
                        WorksheetError(mc, col, cell, My.Resources.EXPORT_CELL_FORMULA)
                    End If
                End If
                ExportData(dao, mc, col, cell)
            Next
        End Sub


        Private Sub ExportData(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            ' Dispatch is by the column class name as a string, so a new column type needs a case
            ' here. Any other class raises NotSupportedException, which escapes
            ' ExportWorkbookTask's handlers.
            Select Case col.ColumnClass
                Case "BooleanColumn"
                    ExportBoolean(dao, mc, col, cell)
                Case "DateTimeColumn"
                    ExportDate(dao, mc, col, cell)
                Case "DecimalColumn"
                    ExportDecimal(dao, mc, col, cell)
                Case "Int32Column"
                    ExportInt32(dao, mc, col, cell)
                Case "Int64Column"
                    ExportInt64(dao, mc, col, cell)
                Case "StringColumn"
                    ExportString(dao, mc, col, cell)
                Case "SingleSelectListColumn"
                    ExportSSL(dao, mc, col, cell)
                Case "EntityColumn"
                    ExportEntityRef(dao, mc, col, cell)
                Case "UserColumn"
                    ExportUserRef(dao, mc, col, cell)
                Case Else
                    Throw New NotSupportedException($"{col.ColumnType.Name} columns are not supported.")
            End Select
        End Sub


        Private Sub ExportBoolean(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim value = GetBoolean(dao, col)
            If value Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(value.Value)
            End If
        End Sub

        Private Sub ExportDate(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim value = GetDate(dao, col)
            If value Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(value.Value)
            End If
        End Sub

        Private Sub ExportDecimal(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim value = GetDecimal(dao, col)
            If value Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                ' The column's adapter, if any, converts the stored value into the cell value.
                Dim adapter = MappingAdapter.GetAdapter(mc.Column.AdapterID)
                cell.PutValue(Convert.ToDouble(If(adapter Is Nothing, value.Value, adapter.ExportValue(value.Value))))
            End If
        End Sub

        Private Sub ExportInt32(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim value = GetInt32(dao, col)
            If value Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(value.Value)
            End If
        End Sub

        Private Sub ExportInt64(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim value = GetInt64(dao, col)
            If value Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                ' Int64 values are written as Double, so magnitudes above 2^53 may be rounded.
                cell.PutValue(CDbl(value.Value))
            End If
        End Sub

        Private Sub ExportString(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim value = GetString(dao, col)
            If value Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(value)
            End If
        End Sub

        Private Sub ExportSSL(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim item = GetListItem(dao, col)
            If item Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(item.Value)
            End If
        End Sub

        ''' <summary>
        ''' References are written as display text: the entity's Name here and the user's
        ''' DisplayName in ExportUserRef.
        ''' </summary>
        Private Sub ExportEntityRef(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim ent = GetEntity(dao, col)
            If ent Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(ent.Name)
            End If
        End Sub

        Private Sub ExportUserRef(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Aspose.Cells.Cell)
            Dim user = GetUser(dao, col)
            If user Is Nothing Then
                ExportNullValue(mc, cell)
            Else
                cell.PutValue(user.DisplayName)
            End If
        End Sub

        ''' <summary>
        ''' DefaultValue takes precedence over NullValue. With neither set, the cell is set to
        ''' Nothing, which replaces whatever the template held there.
        ''' </summary>
        Private Sub ExportNullValue(mc As Mapping.Cell, cell As Aspose.Cells.Cell)
            If mc.DefaultValue IsNot Nothing Then
                cell.Value = mc.DefaultValue
            ElseIf mc.NullValue IsNot Nothing Then
                cell.Value = mc.NullValue
            Else
                cell.Value = Nothing
            End If
        End Sub

        Private Sub CheckPermissions()
            ' ExportWorkbookTask catches this MappingException, records EXPORT_DENIED as an error
            ' and marks the task failed.
            If Not HasPermissions(AccessLevel.Export) Then
                Throw New MappingException(My.Resources.EXPORT_DENIED)
            End If
        End Sub

        Private Sub LoadTemplate(req As ExportRequest)
            AddInfo(My.Resources.EXPORT_LOAD_TEMPLATE)
            SetAction(My.Resources.EXPORT_LOAD_TEMPLATE)
            ' The template is looked up by the name of the requested file type, so each type needs
            ' its own stored template.
            Dim file = PluginFile.Load(PluginID, "template", req.FileType.ToString)
            If file Is Nothing Then
                Throw New MappingException(My.Resources.EXPORT_NO_TEMPLATE)
            End If
            Reader = New WorkbookReader(file.FileName, file.GetContent)
            ' The type the reader detects must match the request; on a mismatch both types are
            ' recorded before the export fails.
            If Reader.Type <> req.FileType Then
                AddError(My.Resources.EXPORT_TYPE_MISMATCH, Reader.Type, req.FileType)
                Throw New MappingException(My.Resources.EXPORT_INVALID_TEMPLATE)
            End If
            AddInfo("Using {0} ...", file.FileName)
        End Sub

        Private Sub SaveWorkbook()
            ' Every save gets a fresh GUID file name with the template's extension, so concurrent
            ' exports never overwrite each other and the library saves in the template's format.
            Dim dir = Path.Combine(BravadexServer.GetWorkDirectory(-1), "Workbooks")
            Dim filePath = Path.Combine(dir, Guid.NewGuid.ToString() & Path.GetExtension(Reader.Name))
            ' CreateDirectory returns without error when the folder already exists, so it runs on
            ' every save.
            Directory.CreateDirectory(dir)
            Reader.Workbook.Save(filePath)
            ' This is assigned only after Save returns, so a failed save leaves the path empty and
            ' OnTaskStatus adds no tags.
            ExportPath = filePath
        End Sub

    End Class

End Namespace
