Imports System.IO
Imports System.Text.RegularExpressions
Imports Aspose.Cells
Imports Jade.Logging
Imports Bravadex.Services

''' <summary>
''' Reads an Excel workbook and determines its type, version and schema
''' </summary>
Public NotInheritable Class WorkbookReader

  Private _name As String
  Private _type As WorkbookType
  Private _schema As String
  Private _version As String
  Private _workbook As Aspose.Cells.Workbook

  ''' <summary>
  ''' Matches ".xls", ".xlsb", ".xlsm" or ".xlsx" at the end in any case; Path.GetExtension returns
  ''' the extension with its dot, which the pattern requires.
  ''' </summary>
  Private Shared ReadOnly Extensions As New Regex("\.xls[bmx]?$", RegexOptions.IgnoreCase)
  Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(WorkbookReader))

  Public Property Name As String
    Get
      Return _name
    End Get
    Private Set(value As String)
      _name = value
    End Set
  End Property

  Public Property [Type] As WorkbookType
    Get
      Return _type
    End Get
    Private Set(value As WorkbookType)
      _type = value
    End Set
  End Property

  Public Property Schema As String
    Get
      Return _schema
    End Get
    Private Set(value As String)
      _schema = value
    End Set
  End Property

  Public Property Version As String
    Get
      Return _version
    End Get
    Private Set(value As String)
      _version = value
    End Set
  End Property

  Public Property Workbook As Aspose.Cells.Workbook
    Get
      Return _workbook
    End Get
    Private Set(value As Aspose.Cells.Workbook)
      _workbook = value
    End Set
  End Property

  Friend ReadOnly Property Worksheets As WorksheetCollection
    Get
      ' Each constructor either sets Workbook or throws, so this never sees an unloaded reader.
      Return Workbook.Worksheets
    End Get
  End Property

  ''' <summary>
  ''' Runs once before the first use of the class, so the license is applied before any Workbook is
  ''' created.
  ''' </summary>
  Shared Sub New()
    Dim lic As New License()
    lic.SetLicense("Aspose.Cells.lic")
  End Sub

  ''' <summary>
  ''' The extension is checked before loading; a missing file gets its own message, while other load
  ''' failures are logged and then rethrown as MappingException.
  ''' </summary>
  Public Sub New(filePath As String)
    Dim ext = Path.GetExtension(filePath)
    If Not IsValidExtension(ext) Then
      Throw New MappingException(My.Resources.WORKBOOK_INVALID_EXTENSION, ext)
    End If

    Try
      Workbook = New Aspose.Cells.Workbook(filePath)
    Catch ex As FileNotFoundException
      Throw New MappingException(ex, My.Resources.WORKBOOK_NOT_FOUND)
    Catch ex As Exception
      Log.Error(My.Resources.WORKBOOK_LOAD_FAILED, ex)
      Throw New MappingException(ex, My.Resources.WORKBOOK_LOAD_FAILED)
    End Try

    Name = Path.GetFileName(filePath)
    Validate()
  End Sub

  ''' <summary>
  ''' Unlike the path constructor, no extension check is made here; TemplateTask filters entries
  ''' with HasValidExtension beforehand. The stream is opened read-only over the caller's bytes.
  ''' </summary>
  Friend Sub New(name As String, content As Byte())
    Me.Name = name

    Using ms As New MemoryStream(content, False)
      Try
        Workbook = New Aspose.Cells.Workbook(ms)
      Catch ex As Exception
        Log.Error(My.Resources.WORKBOOK_LOAD_FAILED, ex)
        Throw New MappingException(ex, My.Resources.WORKBOOK_LOAD_FAILED)
      End Try
    End Using

    Validate()
  End Sub

  ''' <summary>
  ''' With safe set, a missing sheet, a failed lookup or a null cell all return Nothing instead of
  ''' throwing.
  ''' </summary>
  Public Function GetCell(wsName As String, cellName As String, Optional safe As Boolean = False) As Cell
    Dim ws = Worksheets(wsName)
    If ws Is Nothing Then
      If safe Then Return Nothing
      Throw New MappingException(My.Resources.WORKSHEET_NOT_FOUND, wsName)
    End If

    Dim c As Cell = Nothing
    Try
      c = ws.Cells(cellName)
    Catch ex As Exception
      If safe Then Return Nothing
      Throw New MappingException(ex, "Failed to get cell: {0}", cellName)
    End Try

    If c Is Nothing Then
      If safe Then Return Nothing
      Throw New MappingException(My.Resources.WORKSHEET_CELL_NOT_FOUND, cellName)
    End If

    Return c
  End Function

  Public Function GetRange(wsName As String, rangeName As String, Optional safe As Boolean = False) As Cell
    ' A workbook-level name is tried first, then "Sheet!Name" when a sheet is given; with a
    ' Nothing sheet name only the workbook-level lookup is made.
    Dim rng = Worksheets.GetRangeByName(rangeName)
    If rng Is Nothing AndAlso wsName IsNot Nothing Then
      rng = Worksheets.GetRangeByName(String.Format("{0}!{1}", wsName, rangeName))
    End If

    If rng Is Nothing Then
      If safe Then Return Nothing
      Throw New MappingException(My.Resources.WORKSHEET_RANGE_NOT_FOUND, rangeName)
    End If

    ' Only the top-left cell of the range is returned.
    Dim c = rng(0, 0)
    If c Is Nothing Then
      If safe Then Return Nothing
      Throw New MappingException("Cell not found in range: {0}", rangeName)
    End If

    Return c
  End Function

  Friend Shared Function HasValidExtension(filePath As String) As Boolean
    Return IsValidExtension(Path.GetExtension(filePath))
  End Function

  Friend Shared Function IsValidExtension(ext As String) As Boolean
    Return Extensions.IsMatch(ext)
  End Function

  Private Sub Validate()
    Dim versionText = GetVersionText()
    ' For version text such as "Word 4.0 draft", the parts are "Word", "4.0" and "draft"; the
    ' first word must parse as a WorkbookType, Version becomes "Word 4.0" with the word kept as
    ' typed, and the third part is ignored.
    Dim parts = versionText.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
    If parts.Length < 2 Then
      Throw New MappingException(My.Resources.WORKBOOK_INVALID_VERSION, versionText)
    End If

    Dim typeName = parts(0).Trim
    Dim versionNumber = parts(1).Trim

    ' The parse ignores case, and Enum.TryParse also accepts numeric text.
    If Not [Enum].TryParse(Of WorkbookType)(typeName, True, [Type]) Then
      Throw New MappingException(My.Resources.WORKBOOK_INVALID_TYPE, typeName)
    End If

    Version = String.Format("{0} {1}", typeName, versionNumber)
    ' The schema is optional and stays Nothing when the named range is absent or blank.
    Schema = GetSchemaText()
  End Sub

  Private Function GetSchemaText() As String
    Dim c = GetRange(Nothing, "Bravadex_Translation_Schema_Number", True)
    Dim text = c?.StringValue?.Trim
    If String.IsNullOrWhiteSpace(text) Then Return Nothing
    Return text
  End Function

  Private Function GetVersionText() As String
    ' Unlike the schema, the version range is required, so a missing or blank value throws.
    Dim c = GetRange(Nothing, "Version_Text", True)
    If c Is Nothing Then
      Throw New MappingException(My.Resources.WORKBOOK_VERSION_NOT_FOUND)
    End If

    Dim text = c.StringValue?.Trim
    If String.IsNullOrWhiteSpace(text) Then
      Throw New MappingException(My.Resources.WORKBOOK_VERSION_IS_NULL)
    End If

    Return text
  End Function

End Class
