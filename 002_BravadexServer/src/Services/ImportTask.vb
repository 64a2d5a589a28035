' Imports a spreadsheet workbook into an entity's extension data as a tracked background task,
' then stores the workbook file and can run a rule set on the result. RunImport builds the task
' and hands ImportWorkbookTask to RunTask. That method opens a session and transaction around
' ImportWorkbook, which runs eight progress stages in a fixed order: load entity, check
' permission, read workbook, load mapping and overrides, import worksheets, save the file, and run
' rules. Each mapped cell is parsed by the class of its target column. The parsed value is then
' either written, or compared with the stored value and reported on mismatch. Rule output gathers
' in Response, which is attached to the task status once the task completes or fails.
Imports System.Data.SqlTypes
Imports System.Globalization
Imports Bravadex.Services
Imports Aspose.Cells
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Rules
Imports Jade.Server
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Explorer
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Files
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Rules
Imports ProspectDirector.Core.Security
Imports ProspectDirector.Services.Rules

Namespace Services

Partial Friend NotInheritable Class ImportTask
    Inherits WorkbookTask

    ''' <summary>
    ''' Filled only by ExecuteRules, so it stays empty when the import fails before the rules stage;
    ''' OnTaskStatus serializes it on completion or failure.
    ''' </summary>
    Private ReadOnly Response As New ScriptResponse

#Region " Construction "

    ''' <summary>
    ''' Private, so instances come only from RunImport.
    ''' </summary>
    Private Sub New(pluginID As Guid, entityID As Integer)
        MyBase.New(pluginID, entityID)
    End Sub

#End Region

    ''' <summary>
    ''' The request travels to ImportWorkbookTask as RunTask's untyped state; the caller gets back
    ''' only the task id to poll status with.
    ''' </summary>
    Friend Shared Function RunImport(pluginID As Guid, req As ImportRequest) As TaskDTO
        Dim task As New ImportTask(pluginID, req.EntityID)
        task.RunTask(AddressOf task.ImportWorkbookTask, req)
        Return New TaskDTO(task.Id)
    End Function

    ''' <summary>
    ''' Only terminal statuses carry the response, so in-progress polls never see a partly filled
    ''' one.
    ''' </summary>
    Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
        If status.Complete OrElse status.Failed Then
            status.Tags("response") = ToJSON(Response)
        End If
    End Sub

    ''' <summary>
    ''' The state must be an ImportRequest or DirectCast throws. A WorkbookException marks the task
    ''' failed without adding a message, a MappingException adds its message first, and any other
    ''' exception is not caught here.
    ''' </summary>
    Private Sub ImportWorkbookTask(state As Object)
        Dim req = DirectCast(state, ImportRequest)
        Try
            Using New CoreSession
                Using New CoreTransaction
                    ImportWorkbook(req)
                End Using
            End Using
        Catch ex As WorkbookException
            Failed = True
        Catch ex As MappingException
            AddError(ex.Message)
            Failed = True
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: Entity is loaded first because later stages read Entity.Id, the mapping
    ''' must exist before ImportWorksheets, and the rules run only after the data and file are
    ''' saved. The eight steps match the eight NextStep calls.
    ''' </summary>
    Private Sub ImportWorkbook(req As ImportRequest)
        ' Must be set before ImportWorksheets, which asks Session for the DAL.
        Session = ExtensionSession.GetCurrent
        AddSteps(8)
        LoadEntity(req.EntityID)
        NextStep()
        CheckPermissions(req)
        NextStep()
        LoadWorkbook(req)
        NextStep()
        LoadMapping()
        NextStep()
        LoadOverrides()
        NextStep()
        ImportWorksheets()
        NextStep()
        SaveWorkbook(req)
        NextStep()
        ExecuteRules(req)
        NextStep()
    End Sub

    Private Sub ImportWorksheets()
        Mapping.InitImport()
        ' Adds one progress step per mapped extension, matched by the NextStep after each
        ' ImportExtension.
        AddSteps(Mapping.CountExtensions)
        ' One DAL for the entity is shared by all extensions; ImportRows and ImportColumns read
        ' its EntId.
        DAL = Session.GetDAL(Entity.Id, 0)
        For Each ws In Mapping.Worksheets
            AddInfo(My.Resources.IMPORT_WORKSHEET, ws.Name)
            SetAction(My.Resources.IMPORT_WORKSHEET, ws.Name)
            For Each ext In ws.Extensions
                ImportExtension(ext)
                NextStep()
            Next
        Next
        ' Pending changes from every worksheet are written together after the loops.
        Session.Flush()
    End Sub

    Private Sub ImportExtension(ext As Mapping.Extension)
        ' Extensions with no mapped cells are skipped, and Extension keeps its previous value.
        If ext.Cells.Count = 0 Then Return

        Extension = LoadExtension(ext)
        ' Non-list extensions read single cells; list extensions read down rows when MaxRows is
        ' set, else across columns when MaxCols is set; a list with neither imports nothing.
        If Not Extension.IsList Then
            ImportCells(ext)
        ElseIf ext.MaxRows IsNot Nothing Then
            ImportRows(ext)
        ElseIf ext.MaxCols IsNot Nothing Then
            ImportColumns(ext)
        End If
    End Sub

    Private Sub ImportRows(ext As Mapping.Extension)
        ' Existing list rows are matched to worksheet rows by position, so the first stored row id
        ' receives the first worksheet row.
        Dim rowIDs As New List(Of Integer)(ExtensionDAO.ListRowIDs(Extension, DAL.EntId))
        ' Update and add rows
        Dim row As Integer = 0
        ' Row is declared outside the loop so the delete loop below can use the index where this
        ' loop ended. That is the first all-null row, or MaxRows if every row had data. Example: 5
        ' stored rows, MaxRows 10, data in 3 rows: rows 0-2 are updated, the loop exits at 3, and
        ' ids 3 and 4 are deleted.
        For row = 0 To ext.MaxRows.Value - 1
            ' A row id of 0 gives the DAO a new row.
            Dim rowID = If(row < rowIDs.Count, rowIDs(row), 0)
            Dim dao = New ExtensionDAO(Extension, DAL.EntId, rowID)
            ' Every column of a reused row is cleared first, so columns with no mapping or a null
            ' cell end up empty instead of keeping old values.
            If rowID <> 0 Then
                For Each col In Extension.Columns
                    dao.SetObject(col.Id, Nothing)
                Next
            End If
            Dim saveRow = False
            For Each mc As Mapping.Cell In ext.Cells
                Dim cell = GetCell(mc, row, 0)
                Dim col = GetColumn(mc)
                ' A per-row copy of the mapping cell, carrying the name of the cell actually read.
                Dim rmc As New Mapping.Cell(mc, cell.Name)
                ImportData(dao, rmc, col, cell)
                ' Only a cell of type IsNull counts as empty here. A cell of whitespace text still
                ' keeps the row, although HasNullValue treats its value as null.
                If cell.Type <> CellValueType.IsNull Then
                    saveRow = True
                End If
            Next
            ' The first row whose cells are all null ends the list, and that row is not flushed.
            If Not saveRow Then Exit For
            dao.Flush()
        Next
        ' Remove extra rows
        While row < rowIDs.Count
            ExtensionDAO.Delete(Extension, DAL.EntId, rowIDs(row))
            row += 1
        End While
    End Sub

    Private Sub ImportColumns(ext As Mapping.Extension)
        ' Mirrors ImportRows, with each worksheet column index mapped to one stored list row.
        Dim rowIDs As New List(Of Integer)(ExtensionDAO.ListRowIDs(Extension, DAL.EntId))
        ' Update and add columns
        Dim col As Integer = 0
        ' Col keeps its final value after the loop, for the same reason as in ImportRows. Example:
        ' 4 stored rows, MaxCols 2, both filled: col ends at 2, so ids at positions 2 and 3 are
        ' deleted.
        For col = 0 To ext.MaxCols.Value - 1
            Dim rowID = If(col < rowIDs.Count, rowIDs(col), 0)
            Dim dao = New ExtensionDAO(Extension, DAL.EntId, rowID)
            If rowID <> 0 Then
                For Each colx In Extension.Columns
                    dao.SetObject(colx.Id, Nothing)
                Next
            End If
            Dim saveRow = False
            For Each mc As Mapping.Cell In ext.Cells
                Dim cell = GetCell(mc, 0, col)
                Dim column = GetColumn(mc)
                Dim rmc As New Mapping.Cell(mc, cell.Name)
                ImportData(dao, rmc, column, cell)
                If cell.Type <> CellValueType.IsNull Then
                    saveRow = True
                End If
            Next
            If Not saveRow Then Exit For
            dao.Flush()
        Next
        ' Remove extra columns
        While col < rowIDs.Count
            ExtensionDAO.Delete(Extension, DAL.EntId, rowIDs(col))
            col += 1
        End While
    End Sub

    Private Sub ImportCells(ext As Mapping.Extension)
        ' Each mapped cell is read once at its own address and written through the DAO that GetDAO
        ' returns for its mapping column.
        For Each mc As Mapping.Cell In ext.Cells
            Dim cell = GetCell(mc)
            Dim col = GetColumn(mc)
            Dim dao = GetDAO(mc.Column)
            ImportData(dao, mc, col, cell)
        Next
    End Sub

    ''' <summary>
    ''' Names accepted as boolean text. Parsing is case-insensitive, so "yes", "Y" and "TRUE" all
    ''' work. Enum.TryParse also accepts numeric text, so "2" parses to 2 and converts to True.
    ''' </summary>
    Private Enum BooleanAlias As Integer
        [False] = 0
        [True] = 1
        F = 0
        T = 1
        No = 0
        Yes = 1
        N = 0
        Y = 1
    End Enum

    Private Sub ImportData(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        ' Matching is on the ColumnClass string against the type names. Any other class throws
        ' NotSupportedException, which ImportWorkbookTask does not catch.
        Select Case col.ColumnClass
            Case NameOf(BooleanColumn)
                ImportBoolean(dao, mc, col, cell)
            Case NameOf(DateTimeColumn)
                ImportDateTime(dao, mc, col, cell)
            Case NameOf(DecimalColumn)
                ImportDecimal(dao, mc, col, cell)
            Case NameOf(Int32Column)
                ImportInt32(dao, mc, col, cell)
            Case NameOf(Int64Column)
                ImportInt64(dao, mc, col, cell)
            Case NameOf(StringColumn)
                ImportString(dao, mc, col, cell)
            Case NameOf(SingleSelectListColumn)
                ImportSSL(dao, mc, col, cell)
            Case NameOf(EntityColumn)
                ImportEntityRef(dao, mc, col, cell)
            Case NameOf(UserColumn)
                ImportUserRef(dao, mc, col, cell)
            Case Else
                Throw New NotSupportedException($"{col.ColumnType.Name} columns are not supported.")
        End Select
    End Sub

    ''' <summary>
    ''' Boolean cells are used directly; other cells go through their unformatted text. Example:
    ''' "No" gives BooleanAlias 0, which is False. On an error the method exits before SetValue, so
    ''' the stored value is left as it was.
    ''' </summary>
    Private Sub ImportBoolean(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As Boolean? = Nothing
        If Not HasNullValue(mc, cell) Then
            If cell.Type = CellValueType.IsBool Then
                value = cell.BoolValue
            Else
                Dim str = cell.StringValueWithoutFormat
                Dim ba As BooleanAlias
                If [Enum].TryParse(str, True, ba) Then
                    value = Convert.ToBoolean(ba)
                Else
                    Dim i As Integer = 0
                    If Not Integer.TryParse(str, i) Then
                        OnError(mc, col, cell, My.Resources.IMPORT_INVALID_BOOL, str)
                        Exit Sub
                    End If
                    value = i <> 0
                End If
            End If
        End If
        If Not SetValue(dao, mc, col, value) Then
            CompareValues(mc, col, cell, value, GetBoolean(dao, col))
        End If
    End Sub

    Private Sub ImportDateTime(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As Date? = Nothing
        If Not HasNullValue(mc, cell) Then
            If cell.Type = CellValueType.IsDateTime Then
                value = cell.DateTimeValue
            Else
                ' Formatted text is parsed with the current culture's date rules.
                Dim str As String = cell.StringValue
                Dim dt As Date
                If Not Date.TryParse(str, dt) Then
                    OnError(mc, col, cell, My.Resources.IMPORT_INVALID_DATE, str)
                    Exit Sub
                End If
                value = dt
            End If
            ' Sanity check
            If value < SqlDateTime.MinValue.Value Then
                OnError(mc, col, cell, "Date must not be before {0:d}.", SqlDateTime.MinValue.Value)
                Exit Sub
            ElseIf value > SqlDateTime.MaxValue.Value Then
                OnError(mc, col, cell, "Date must not be after {0:d}.", SqlDateTime.MaxValue.Value)
                Exit Sub
            End If
        End If
        If Not SetValue(dao, mc, col, value) Then
            CompareValues(mc, col, cell, value, GetDate(dao, col))
        End If
    End Sub

    Private Sub ImportDecimal(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As Decimal? = Nothing
        If Not HasNullValue(mc, cell) Then
            ' The unformatted text is parsed with the current culture, allowing thousands
            ' separators and exponents. Example: "1.5E3" gives 1500.
            Dim str = cell.StringValueWithoutFormat
            Dim d As Decimal
            If Not Decimal.TryParse(str, NumberStyles.Number Or NumberStyles.AllowExponent,
             Nothing, d) Then
                OnError(mc, col, cell, My.Resources.IMPORT_INVALID_DECIMAL, str)
                Exit Sub
            End If
            ' The column's adapter, if any, converts the cell value into the stored one.
            Dim adapter = MappingAdapter.GetAdapter(mc.Column.AdapterID)
            value = If(adapter Is Nothing, d, adapter.ImportValue(d))
        End If
        If Not SetValue(dao, mc, col, value) Then
            CompareValues(mc, col, cell, value, GetDecimal(dao, col))
        End If
    End Sub

    Private Sub ImportInt32(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            Dim str = cell.StringValueWithoutFormat
            Dim i As Integer
            ' Default integer parsing allows no decimal point or thousands separator, so "1,000"
            ' and "3.0" are reported as invalid.
            If Not Integer.TryParse(str, i) Then
                OnError(mc, col, cell, My.Resources.IMPORT_INVALID_INT32, str)
                Exit Sub
            End If
            value = i
        End If
        If Not SetValue(dao, mc, col, value) Then
            CompareValues(mc, col, cell, value, GetInt32(dao, col))
        End If
    End Sub

    Private Sub ImportInt64(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As Long? = Nothing
        If Not HasNullValue(mc, cell) Then
            Dim str = cell.StringValueWithoutFormat
            Dim l As Long
            ' Same rules as ImportInt32, but with the Int64 range.
            If Not Long.TryParse(str, l) Then
                OnError(mc, col, cell, My.Resources.IMPORT_INVALID_INT64, str)
                Exit Sub
            End If
            value = l
        End If
        If Not SetValue(dao, mc, col, value) Then
            CompareValues(mc, col, cell, value, GetInt64(dao, col))
        End If
    End Sub

    Private Sub ImportString(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As String = Nothing
        If Not HasNullValue(mc, cell) Then
            ' Text is trimmed, and an empty result is stored as null.
            value = cell.StringValueWithoutFormat.Trim()
            If String.IsNullOrEmpty(value) Then
                value = Nothing
            End If
        End If
        ' SetValue needs a structure type, so its write-or-compare logic is repeated inline for
        ' strings.
        If mc.Column.Depth Is Nothing Then
            dao.SetObject(col.Id, value)
        ElseIf mc.Column.ErrorMode <> Mapping.ErrorMode.Ignore Then
            CompareValues(mc, col, cell, value, GetString(dao, col))
        End If
    End Sub

    Private Sub ImportEntityRef(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As String = Nothing
        Dim id As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            value = cell.StringValueWithoutFormat.Trim()
            Dim typeID As String = mc.Column.EntityType
            ' The text is looked up as an entity name within the entity type configured on the
            ' mapping column.
            Dim ids = EntityBase.Find(typeID, value)
            If ids.Count = 0 Then
                Dim type = ElementWithCustomId(Of EntityType, Integer).Load(typeID)
                If type Is Nothing Then
                    ExtensionError(mc, col, My.Resources.IMPORT_ENT_TYPE_NOT_FOUND, typeID)
                End If
                OnError(mc, col, cell, My.Resources.IMPORT_ENT_NAME_NOT_FOUND, type.Name, value)
                Exit Sub
            ElseIf ids.Count > 1 Then
                Dim type = ElementWithCustomId(Of EntityType, Integer).Load(typeID)
                If type Is Nothing Then
                    ExtensionError(mc, col, My.Resources.IMPORT_ENT_TYPE_NOT_FOUND, typeID)
                End If
                ExtensionError(mc, col, My.Resources.IMPORT_ENT_NAME_NOT_UNIQUE, type.Name, value)
            End If
            ' The first match is used after the checks for no match and more than one match.
            id = ids.First
        End If
        If Not SetValue(dao, mc, col, id) Then
            ' For depth-mapped columns the comparison uses the name of the referenced entity, not
            ' its id.
            CompareValues(mc, col, cell, value, GetEntity(dao, col)?.Name)
        End If
    End Sub

    Private Sub ImportUserRef(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)
        Dim value As String = Nothing
        Dim id As Integer? = Nothing
        If Not HasNullValue(mc, cell) Then
            value = cell.StringValueWithoutFormat.Trim()
            ' The text is looked up as a user; a missing or ambiguous match leaves the stored
            ' value unchanged.
            Dim uids = User.Find(value)
            If uids.Count = 0 Then
                OnError(mc, col, cell, My.Resources.IMPORT_USER_NOT_FOUND, value)
                Exit Sub
            ElseIf uids.Count > 1 Then
                ExtensionError(mc, col, My.Resources.IMPORT_USER_NOT_UNIQUE, value)
                Exit Sub
            End If
            id = uids.First
        End If
        If Not SetValue(dao, mc, col, id) Then
            ' The comparison uses the stored user's display name, ignoring case.
            CompareValues(mc, col, cell, value, GetUser(dao, col)?.DisplayName)
        End If
    End Sub

    ''' <summary>
    ''' A cell counts as empty when its type is IsNull, its value is Nothing, its unformatted text
    ''' is blank, or the trimmed text is one of the mapping's NullValues. Example: with NullValues
    ''' holding "N/A", " N/A " is empty.
    ''' </summary>
    Private Function HasNullValue(mc As Mapping.Cell, cell As Cell) As Boolean
        If cell.Type = CellValueType.IsNull Then
            Return True
        ElseIf cell.Value Is Nothing Then
            Return True
        Else
            Dim value = cell.StringValueWithoutFormat
            If String.IsNullOrWhiteSpace(value) Then
                Return True
            ElseIf mc.NullValues?.Contains(value.Trim()) = True Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sets the value in the database.
    ''' </summary>
    ''' <typeparam name="T">The type of the value.</typeparam>
    ''' <param name="dao">The data access object.</param>
    ''' <param name="mc">The mapping cell for the attribute.</param>
    ''' <param name="col">The extension column.</param>
    ''' <param name="val">The value to set or null.</param>
    ''' <returns>True if a value was set, false if the existing value should be compared.</returns>
    Private Function SetValue(Of T As Structure)(dao As ExtensionDAO, mc As Mapping.Cell, col As ExtensionColumn, val As T?) As Boolean
        ' A null Depth means the column is written directly. Otherwise nothing is written, and
        ' True is returned only under ErrorMode Ignore so that the caller skips the comparison.
        If mc.Column.Depth Is Nothing Then
            If val IsNot Nothing Then
                dao.SetObject(col.Id, val.Value)
            Else
                dao.SetObject(col.Id, Nothing)
            End If
            Return True
        Else
            Return mc.Column.ErrorMode = Mapping.ErrorMode.Ignore
        End If
    End Function

    ''' <summary>
    ''' Reports three cases: the cell has a value but the stored one is null, the cell is null but
    ''' the stored one is not, or both are set and differ.
    ''' </summary>
    Private Sub CompareValues(Of T As Structure)(mc As Mapping.Cell, col As ExtensionColumn, cell As Cell, val As T?, cval As T?)
        If cval Is Nothing Then
            If val IsNot Nothing Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL1, val.Value)
            End If
        Else
            If val Is Nothing Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL2, cval.Value)
            ElseIf Not EqualityComparer(Of T).Default.Equals(val.Value, cval.Value) Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH, val.Value, cval.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ordinal comparison ignoring case, so "abc" matches a stored "ABC".
    ''' </summary>
    Private Sub CompareValues(mc As Mapping.Cell, col As ExtensionColumn, cell As Cell, val As String, cval As String)
        If cval Is Nothing Then
            If val IsNot Nothing Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL1, val)
            End If
        Else
            If val Is Nothing Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH_NULL2, cval)
            ElseIf Not String.Equals(val, cval, StringComparison.OrdinalIgnoreCase) Then
                OnError(mc, col, cell, My.Resources.IMPORT_MISMATCH, val, cval)
            End If
        End If
    End Sub

    Private Sub CheckPermissions(req As ImportRequest)
        ' Throwing MappingException makes ImportWorkbookTask record the denial message and mark
        ' the task failed.
        If Not HasPermissions(Permission.Edit) Then
            Throw New MappingException(My.Resources.IMPORT_DENIED)
        End If
    End Sub

    Private Sub LoadWorkbook(req As ImportRequest)
        AddInfo(My.Resources.IMPORT_LOAD_WORKBOOK)
        SetAction(My.Resources.IMPORT_LOAD_WORKBOOK)
        Reader = New WorkbookReader(req.FilePath)
        ' The detected format must match the declared one. The detailed mismatch is logged, and
        ' the thrown message is logged as well by ImportWorkbookTask.
        If Reader.Type <> req.FileType Then
            AddError(My.Resources.IMPORT_TYPE_MISMATCH, Reader.Type, req.FileType)
            Throw New MappingException(My.Resources.IMPORT_INVALID_WORKBOOK)
        End If
    End Sub

    Private Sub SaveWorkbook(req As ImportRequest)
        ' The workbook is kept as one entity file per entity and plugin, so a later import
        ' replaces the content of the earlier one.
        Dim tfile = EntityFile.Load(Entity.Id, PluginID)
        If tfile Is Nothing Then
            tfile = EntityFile.Create(req.FilePath, req.FileName, req.FileType.ToString(),
                                      Entity.Id, PluginID)
        Else
            tfile.Replace(req.FilePath, req.FileName, req.FileType.ToString())
        End If
        ' Filing into a folder is optional; a missing or unusable folder only produces a warning.
        If Not String.IsNullOrWhiteSpace(req.FolderID) Then
            Dim folder = GetFolder(req.FolderID)
            If folder IsNot Nothing Then
                ' Load metadata
                Dim metadata = tfile.GetMetadataXML()
                If metadata Is Nothing Then
                    ' Starts an empty metadata document so the repository file id can be recorded
                    ' later.
                    metadata = XDocument.Parse("<metadata/>")
                End If
                ' Determine doc type
                Dim docType As DocumentType = Nothing
                ' The document type falls back in order: the requested type, then the entity
                ' type's default, then the global default.
                If Not String.IsNullOrWhiteSpace(req.DocumentTypeID) Then
                    docType = ElementWithCustomId(Of DocumentType, Integer).Load(req.DocumentTypeID)
                    If docType Is Nothing Then
                        AddWarn(My.Resources.DOC_TYPE_NOT_FOUND, req.DocumentTypeID)
                    End If
                End If
                If docType Is Nothing Then
                    docType = Entity.Type.DefaultDocType
                    If docType Is Nothing Then
                        docType = DocumentType.LoadDefault()
                    End If
                End If
                ' Load File
                Dim file = GetFile(metadata)
                ' A Draft repository file already linked in the metadata is overwritten in place.
                ' Otherwise a new repository file is added, and its id is stored in the metadata
                ' so the next import finds it.
                If file IsNot Nothing AndAlso file.Status = EntityStatus.Draft Then
                    file.DocType = docType
                    FileRepository.ReplaceFile(req.FilePath, file)
                    ' Rename the file
                    file.Rename(If(req.FileName, req.FilePath))
                Else
                    Dim repository = FileRepository.Load
                    ' The repository name drops the extension; for example "Budget.xlsx" becomes
                    ' "Budget".
                    Dim name As String = IO.Path.ChangeExtension(req.FileName, Nothing)
                    file = repository.AddFile(name, Entity, folder, docType, req.FilePath)
                    ' Update metadata and save it back to file
                    metadata.Root.@file = file.Id.ToString()
                    tfile.SetMetadataXML(metadata)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no metadata or the root's file attribute is missing or not an
    ''' integer.
    ''' </summary>
    Private Function GetFile(metadata As XDocument) As File
        If metadata Is Nothing Then Return Nothing
        Dim fileID As Integer? = Nothing
        Dim fid As Integer = 0
        If Integer.TryParse(metadata.Root.@file, fid) Then
            fileID = fid
        End If
        If fileID Is Nothing Then Return Nothing
        Return File.Load(fileID.Value)
    End Function

    Private Function GetFolder(folderID As String) As ExplorerFolder
        Dim folder As ExplorerFolder
        Dim id As Integer
        ' Numeric text is loaded as a folder id; other text is looked up within the entity's type
        ' by its CustomId.
        If Integer.TryParse(folderID, id) Then
            folder = PersistableBase(Of ExplorerFolder, Integer).Load(id)
        Else
            folder = ExplorerFolder.Load(Entity.Type.CustomId, folderID)
        End If
        If folder Is Nothing Then
            AddWarn(My.Resources.FOLDER_NOT_FOUND, folderID)
            Return Nothing
        ElseIf Not TypeOf (folder.Form) Is FileFolderForm Then
            AddWarn(My.Resources.FOLDER_NOT_FILE_FOLDER)
            Return Nothing
        End If
        Return folder
    End Function

    Private Sub ExecuteRules(req As ImportRequest)
        ' Having no rule set configured is not an error; the rules stage simply does nothing.
        Dim script = GetRuleSet(req)
        If script Is Nothing Then Return

        Dim args = New EntityContextArgs(Me, True, False) With {.EntityID = req.EntityID}
        Dim ctx = New EntityContext(args)
        ' The state snapshot is taken before the script runs, so GetChanges below reports only
        ' what the rules changed.
        Dim state = New EntityState(ctx.GetTargetEntity())
        If Log.IsDebugEnabled Then Log.DebugFormat("Executing '{0}' rules ...", script.ScriptName)
        Try
            script.Execute(ctx)
        Catch ex As Exception
            ' Script failures are wrapped so they fail the task with their message logged.
            Throw New MappingException(ex, ex.Message)
        End Try

        ' Response is filled before the error checks, so a failed task still returns the event,
        ' context, prompt and redirect.
        Response.EventName = ctx.EventName
        Response.Context = New ContextValueCollection(ctx.Values)
        Response.Prompt = ctx.GetPrompt
        Response.Redirect = ctx.GetRedirect

        ' Rule errors or a prompt asking for rollback fail the import. Context changes are flushed
        ' only when neither happens.
        If ctx.HasErrors Then
            Response.ScriptErrors = New ScriptErrors(ctx.Errors)
            For Each err In ctx.Errors
                AddError(err)
            Next
            Throw New MappingException("Failed to import workbook due to errors in rules.")
        ElseIf Response.Prompt?.Rollback = True Then
            Throw New MappingException("Unable to import workbook because a rules prompt forced a rollback.")
        Else
            ctx.Flush()
        End If
        ' Alerts do not stop the import; they are returned and logged as information.
        If ctx.HasAlerts Then
            Response.ScriptAlerts = New ScriptAlerts(ctx.Alerts)
            For Each msg In ctx.Alerts
                AddInfo(msg)
            Next
        End If

        Dim changes = state.GetChanges
        If changes.Count > 0 Then
            Response.EntityChanges = changes
        End If
        If Log.IsDebugEnabled Then Log.DebugFormat("'{0}' rules executed.", script.ScriptName)
    End Sub

    ''' <summary>
    ''' The request's ScriptID selects the cached rule set. A missing id returns Nothing, and lookup
    ''' failures become MappingException so the task records them.
    ''' </summary>
    Private Shared Function GetRuleSet(req As ImportRequest) As RuleSet
        If Not req.ScriptID.HasValue Then
            Return Nothing
        End If
        Try
            Return RuleSetCache.Instance.GetRuleSet(req.ScriptID.Value)
        Catch ex As Exception
            Throw New MappingException(ex, ex.Message)
        End Try
    End Function

End Class

End Namespace
