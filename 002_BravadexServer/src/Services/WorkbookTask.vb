' Provides a base for server tasks that map a spreadsheet workbook onto an entity's extension
' data. The constructor records the current user and whether they are a system administrator.
' Callers then load the entity, choose a mapping file that matches the reader's schema or version,
' optionally apply overrides, and call LoadExtension so that column lookups work. Cell helpers
' find mapped cells through Reader, and DAO helpers read typed values. Message helpers record task
' messages, and all of them except WorksheetWarning end by throwing WorkbookException. Reader must
' be set before LoadMapping, Mapping before LoadOverrides and label lookup, and Entity before
' GetDAO or HasPermissions.
Imports Aspose.Cells
Imports Jade.Data
Imports Jade.Server.Services.Tasks
Imports Jade.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Security

Namespace Services

    Friend MustInherit Class WorkbookTask
        Inherits ServiceTask

#Region " Fields "

        ''' <summary>
        ''' Used only to build SyncTaskID; LoadEntity takes its own entity id argument.
        ''' </summary>
        Private ReadOnly EntityID As Integer
        ''' <summary>
        ''' Used by GetDAO to find the ancestor entity at a given depth from Entity.
        ''' </summary>
        Private ReadOnly EntCache As New EntityCache
        Protected ReadOnly PluginID As Guid
        Protected ReadOnly User As User
        Protected ReadOnly IsAdmin As Boolean
        Protected Entity As EntityBase
        Protected Mapping As Mapping
        Protected Reader As WorkbookReader
        Protected DAL As ExtensionDAL
        Protected Session As ExtensionSession
        Protected Extension As Extension
        ''' <summary>
        ''' Keyed by column CustomId, ignoring case; it stays Nothing until LoadExtension runs, so
        ''' GetColumn needs that call first.
        ''' </summary>
        Protected ColumnMap As Dictionary(Of String, ExtensionColumn)

#End Region

#Region " Properties "

        Protected Overrides ReadOnly Property SyncTaskID As String
            Get
                ' Appends the entity id to the base id, so with a base id S and EntityID 42 the
                ' result is "S/42", and tasks for different entities get distinct ids.
                Return String.Format("{0}/{1}", MyBase.SyncTaskID, EntityID)
            End Get
        End Property

        Protected Overrides ReadOnly Property TaskType As Type
            Get
                ' Returns the abstract base type, so every derived workbook task reports the same
                ' task type.
                Return GetType(WorkbookTask)
            End Get
        End Property

#End Region

#Region " Constructors "

        Protected Sub New(pluginID As Guid, entityID As Integer)

            MyBase.New()

            Me.PluginID = pluginID
            Me.EntityID = entityID

            ' The user and group lookups run inside a core session and transaction, and both are
            ' disposed before the constructor returns.
            Using New CoreSession
                Using New CoreTransaction
                    Me.User = User.GetCurrentUser
                    ' IsAdmin decides whether column, extension and selection-list ids appear in
                    ' worksheet messages.
                    Me.IsAdmin = Me.User.GetGroupIDs().Contains(Group.GetSystemAdministratorsID)
                End Using
            End Using

        End Sub

#End Region

#Region " Cell Functions "

        Protected Function GetCell(src As Mapping.Cell) As Cell
            If (src.IsRange) Then
                ' A range mapping resolves through GetRange, a single cell through GetCell; both
                ' are looked up by worksheet name and mapped name.
                Return Me.Reader.GetRange(src.Worksheet.Name, src.Name, False)
            Else
                Return Me.Reader.GetCell(src.Worksheet.Name, src.Name, False)
            End If
        End Function

        Protected Function GetCell(src As Mapping.Cell, rowOffset As Integer, colOffset As Integer) As Cell
            With Me.GetCell(src)
                ' The offsets are relative to the resolved cell on the same worksheet: a cell at
                ' row 4, column 2 with offsets (1, 0) gives row 5, column 2.
                Return .Worksheet.Cells(.Row + rowOffset, .Column + colOffset)
            End With
        End Function

        Protected Function GetColumn(mc As Mapping.Cell) As ExtensionColumn
            Dim col As ExtensionColumn = Nothing
            ' ExtensionError always throws, so col is returned only when the lookup succeeded.
            If (Not Me.ColumnMap.TryGetValue(mc.Column.ID, col)) Then
                Me.ExtensionError(mc, Nothing, My.Resources.EXTENSION_COLUMN_NOT_FOUND)
            End If
            Return col
        End Function

#Region " DAO Functions "

        Protected Function GetDAO(col As Mapping.Column) As ExtensionDAO

            ' With no depth, the value is read through the task's own DAL; with a depth, it comes
            ' from the ancestor entity at that depth.
            If Not col.Depth.HasValue Then
                Return Me.DAL.GetDAO(Me.Extension)
            End If

            Dim ent = Me.EntCache.GetEntity(Me.Entity.Id, col.Depth.Value)
            If ent Is Nothing Then
                ' OverrideError always throws, so ent.Id below is never read on Nothing.
                Me.OverrideError(col, My.Resources.ANCESTOR_NOT_FOUND, col.Depth.Value)
            End If

            ' Opens a DAL for the ancestor through the shared Session, passing 0 as the second
            ' argument.
            Return Me.Session.GetDAL(ent.Id, 0).GetDAO(Me.Extension)

        End Function

        Protected Function GetBoolean(dao As ExtensionDAO, col As ExtensionColumn) As Boolean?
            ' Each typed getter follows the same pattern: a stored null gives Nothing, and any
            ' other value goes through CType, which throws if the stored type cannot convert.
            Dim value = dao.GetObject(col.Id, False)
            If (value Is Nothing) Then Return Nothing
            Return CType(value, Boolean)
        End Function

        Protected Function GetDate(dao As ExtensionDAO, col As ExtensionColumn) As Date?
            Dim value = dao.GetObject(col.Id, False)
            If (value Is Nothing) Then Return Nothing
            Return CType(value, Date)
        End Function

        Protected Function GetDecimal(dao As ExtensionDAO, col As ExtensionColumn) As Decimal?
            Dim value = dao.GetObject(col.Id, False)
            If (value Is Nothing) Then Return Nothing
            Return CType(value, Decimal)
        End Function

        Protected Function GetInt32(dao As ExtensionDAO, col As ExtensionColumn) As Integer?
            Dim value = dao.GetObject(col.Id, False)
            If (value Is Nothing) Then Return Nothing
            Return CType(value, Integer)
        End Function

        Protected Function GetInt64(dao As ExtensionDAO, col As ExtensionColumn) As Long?
            Dim value = dao.GetObject(col.Id, False)
            If (value Is Nothing) Then Return Nothing
            Return CType(value, Long)
        End Function

        Protected Function GetString(dao As ExtensionDAO, col As ExtensionColumn) As String
            Dim value = dao.GetObject(col.Id, False)
            If (value Is Nothing) Then Return Nothing
            Return CType(value, String)
        End Function

        Protected Function GetListItem(dao As ExtensionDAO, col As ExtensionColumn) As SelectionListItem
            ' Selection items, entities and users are stored as integer ids; a null id returns
            ' Nothing without loading anything.
            Dim id = Me.GetInt32(dao, col)
            If id Is Nothing Then Return Nothing
            Return SelectionListItem.Load(CInt(id))
        End Function

        Protected Function GetEntity(dao As ExtensionDAO, col As ExtensionColumn) As EntityBase
            Dim id = Me.GetInt32(dao, col)
            If id Is Nothing Then Return Nothing
            Return EntityBase.Load(CInt(id))
        End Function

        Protected Function GetUser(dao As ExtensionDAO, col As ExtensionColumn) As User
            Dim id = Me.GetInt32(dao, col)
            If id Is Nothing Then Return Nothing
            Return User.Load(CInt(id))
        End Function

#End Region

        Protected Function HasPermissions(perms As Integer) As Boolean
            ' Checks the loaded entity's ACL against the user captured in the constructor.
            Return Me.Entity.ACL.HasPermissions(perms, Me.User)
        End Function

        Protected Function LoadExtension(src As Mapping.Extension) As Extension
            Dim ext = Extension.Load(src.ID)
            If ext Is Nothing Then
                ' A missing extension stops the task before ColumnMap is replaced.
                Throw New MappingException(My.Resources.EXTENSION_NOT_FOUND, src.ID)
            End If
            ' Rebuilds ColumnMap on each load, so GetColumn always uses the most recently loaded
            ' extension.
            Me.ColumnMap = Me.LoadColumns(ext)
            Return ext
        End Function

        Private Function LoadColumns(ext As Extension) As Dictionary(Of String, ExtensionColumn)
            Dim map As New Dictionary(Of String, ExtensionColumn)(StringComparer.OrdinalIgnoreCase)
            For Each col In ext.Columns
                ' Columns without a CustomId cannot be mapped and are skipped; when two CustomIds
                ' differ only in case, the later column wins.
                If String.IsNullOrWhiteSpace(col.CustomId) Then Continue For
                map(col.CustomId) = col
            Next
            Return map
        End Function

#End Region

#Region " Load Functions "

        Protected Sub LoadEntity(entID As Integer)
            AddInfo(My.Resources.WORKBOOK_LOAD_ENTITY)
            SetAction(My.Resources.WORKBOOK_LOAD_ENTITY)
            Me.Entity = EntityBase.Load(entID)
            ' A missing entity throws, so later code can use Entity without null checks.
            If Me.Entity Is Nothing Then Throw New MappingException(My.Resources.ENTITY_NOT_FOUND)
        End Sub

        Protected Sub LoadMapping()
            AddInfo(My.Resources.WORKBOOK_LOAD_MAPPING)
            SetAction(My.Resources.WORKBOOK_LOAD_MAPPING)
            Me.Mapping = Me.LoadMappingFile
            ' No matching file records an error and then throws, so Mapping is never left Nothing
            ' after this method returns.
            If Me.Mapping Is Nothing Then
                AddError(My.Resources.WORKBOOK_NO_MAPPING_FILES)
                Throw New MappingException(My.Resources.WORKBOOK_UNSUPPORTED)
            End If
            AddInfo("Using {0} ...", Me.Mapping.Name)
        End Sub

        Private Function LoadMappingFile() As Mapping

            ' Candidates come from the plugin's "translation" files for the reader's type, and the
            ' first match in list order wins. Each file checks schema before version, so a file
            ' matching only on version still beats a later file whose schema matches.
            For Each pf In PluginFile.List(Me.PluginID, "translation", Me.Reader.Type.ToString())
                Dim xml = pf.GetMetadataXML()
                ' The schema match is tried only when the reader reports a schema; otherwise only
                ' the version elements decide.
                If (Me.Reader.Schema IsNot Nothing) _
                  AndAlso String.Equals(Me.Reader.Schema, xml.Root.@schema, StringComparison.OrdinalIgnoreCase) Then
                    Return New Mapping(pf.GetDocument, pf.FileName)
                End If
                ' Each version element is trimmed and then compared to the reader's version,
                ' ignoring case.
                For Each ver In xml.Root.<version>.Select(Function(e) e.Value.Trim)
                    If String.Equals(Me.Reader.Version, ver, StringComparison.OrdinalIgnoreCase) Then
                        Return New Mapping(pf.GetDocument, pf.FileName)
                    End If
                Next
            Next

            Return Nothing

        End Function

        Protected Sub LoadOverrides()
            ' Overrides are optional: with no file or no document, Mapping is left as loaded.
            Dim pf = PluginFile.Load(Me.PluginID, "overrides")
            If Not pf Is Nothing Then
                Dim doc = pf.GetDocument()
                If Not doc Is Nothing Then Me.Mapping.InitOverrides(doc)
            End If
        End Sub

#End Region

#Region " Message Functions "

        Protected Sub OnError(mc As Mapping.Cell, col As ExtensionColumn, cell As Cell, msg As String, ParamArray args() As Object)
            ' Any mode other than Fail or Warn adds no message and lets the import carry on.
            Select Case mc.Column.ErrorMode
                Case Mapping.ErrorMode.Fail
                    Me.WorksheetError(mc, col, cell, msg, args)
                Case Mapping.ErrorMode.Warn
                    Me.WorksheetWarning(mc, col, cell, msg, args)
            End Select
        End Sub

        ''' <summary>
        ''' Carries no text of its own, because the details are added as a task message before it is
        ''' thrown.
        ''' </summary>
        Protected NotInheritable Class WorkbookException
            Inherits MappingException

            Public Sub New()
            End Sub

        End Class

        ''' <summary>
        ''' Reports a mapping column whose configuration cannot be resolved, then always throws.
        ''' </summary>
        Protected Sub OverrideError(col As Mapping.Column, fmt As String, ParamArray args() As Object)
            Dim tmessage = New TaskMessageDTO(TaskMessageLevel.Error, My.Resources.TASK_ERROR, String.Format(fmt, args))
            tmessage.AddInfo("Column: {0}", col.ID)
            tmessage.AddInfo("Extension: {0}", col.Extension.ID)
            Me.AddMessage(tmessage)
            Throw New WorkbookException
        End Sub

        ''' <summary>
        ''' col may be Nothing, as when GetColumn could not find it; the field line is then left
        ''' out.
        ''' </summary>
        Protected Sub ExtensionError(mc As Mapping.Cell, col As ExtensionColumn, fmt As String, ParamArray args() As Object)
            Dim tmessage = New TaskMessageDTO(TaskMessageLevel.Error, My.Resources.TASK_ERROR, String.Format(fmt, args))
            If col IsNot Nothing Then
                tmessage.AddInfo("Field: {0}", col.Name)
            End If
            tmessage.AddInfo("Column: {0}", mc.Column.ID)
            tmessage.AddInfo("Extension: {0}", mc.Extension.ID)
            Me.AddMessage(tmessage)
            Throw New WorkbookException
        End Sub

        Protected Sub WorksheetError(mc As Mapping.Cell, col As ExtensionColumn, cell As Cell, fmt As String, ParamArray args() As Object)
            Dim tmessage As New TaskMessageDTO(TaskMessageLevel.Error, My.Resources.TASK_ERROR, String.Format(fmt, args))
            Me.AddWorksheetInfo(tmessage, mc, col, cell)
            Me.AddMessage(tmessage)
            Throw New WorkbookException
        End Sub

        ''' <summary>
        ''' Unlike the error helpers, this does not throw, so processing continues after the
        ''' warning.
        ''' </summary>
        Protected Sub WorksheetWarning(mc As Mapping.Cell, col As ExtensionColumn, cell As Cell, fmt As String, ParamArray args() As Object)
            Dim tmessage As New TaskMessageDTO(TaskMessageLevel.Warning, My.Resources.TASK_WARNING, String.Format(fmt, args))
            Me.AddWorksheetInfo(tmessage, mc, col, cell)
            Me.AddMessage(tmessage)
        End Sub

        Private Sub AddWorksheetInfo(msg As TaskMessageDTO, mc As Mapping.Cell, col As ExtensionColumn, cell As Cell)

            If mc.IsRange Then
                ' For a range, the actual cell name is shown alongside the range name, which
                ' pinpoints the offending cell inside the range.
                msg.AddInfo("Worksheet: {0}, Cell: {1}, Range: {2}", mc.Worksheet.Name, cell.Name, mc.Name)
            Else
                msg.AddInfo("Worksheet: {0}, Cell: {1}", mc.Worksheet.Name, cell.Name)
            End If

            Dim label = Me.GetLabelText(mc)
            If (label IsNot Nothing) Then
                msg.AddInfo("Label: {0}", label)
            End If

            If Not col Is Nothing Then
                msg.AddInfo("Field: {0}", col.Name)
            End If

            ' Internal ids are shown only to system administrators.
            If Me.IsAdmin Then
                msg.AddInfo("Column: {0}", mc.Column.ID)
                msg.AddInfo("Extension: {0}", mc.Extension.ID)
                Dim listCol = TryCast(col, ListColumn)
                If (listCol IsNot Nothing) Then
                    msg.AddInfo("Selection List: {0}", listCol.SelectionList.CustomId)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Builds a label from the mapping. When the label names a cell that resolves, its
        ''' unformatted value is either returned as is or placed into Text as {0}; for example, Text
        ''' "Item {0}" with a cell value "Rent" gives "Item Rent". Otherwise Text is returned, which
        ''' may be Nothing.
        ''' </summary>
        Private Function GetLabelText(mc As Mapping.Cell) As String

            Dim label = Me.Mapping.GetLabel(mc)
            If label Is Nothing Then Return Nothing

            If label.Cell IsNot Nothing Then
                ' Passes True here, where the cell helpers pass False.
                Dim labelCell = Me.Reader.GetCell(mc.Worksheet.Name, label.Cell, True)
                If labelCell IsNot Nothing Then
                    If label.Text Is Nothing Then
                        Return labelCell.StringValueWithoutFormat
                    Else
                        Return String.Format(label.Text, labelCell.StringValueWithoutFormat)
                    End If
                End If
            End If

            Return label.Text

        End Function

#End Region

    End Class

End Namespace
