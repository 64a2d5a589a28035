' Stand-in replacement for Aspose.Cells built on ClosedXML. The vendor's product needs a paid
' licence, so this library keeps only the members the project calls and hands the work to ClosedXML.

Imports System.IO
Imports ClosedXML.Excel

Namespace Aspose.Cells

    ''' <summary>
    ''' An .xlsx/.xlsm workbook opened from a file or a stream. Formats ClosedXML can't read
    ''' (.xls, .xlsb) fail to load with the exception ClosedXML throws.
    ''' </summary>
    Public Class Workbook

        Friend Const EvaluationSheetName As String = "Evaluation Warning"

        Private Const EvaluationText As String =
            "This workbook was made by the unlicensed Aspose.Cells replacement built on ClosedXML."

        ' ClosedXML goes back to the stream it last loaded from or saved to when it saves again,
        ' so the workbook keeps its own in-memory copy of that stream for as long as it lives.
        Private _source As MemoryStream
        Private ReadOnly _book As XLWorkbook
        Private ReadOnly _worksheets As WorksheetCollection

        ''' <summary>Opens the workbook at filePath; a missing file throws FileNotFoundException.</summary>
        Public Sub New(filePath As String)
            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
                Throw New FileNotFoundException("The workbook file was not found.", filePath)
            End If

            _source = New MemoryStream(File.ReadAllBytes(filePath))
            _book = New XLWorkbook(_source)
            _worksheets = New WorksheetCollection(_book)
        End Sub

        ''' <summary>Opens the workbook from the stream's current position to its end.</summary>
        Public Sub New(stream As Stream)
            If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))

            _source = New MemoryStream()
            stream.CopyTo(_source)
            _source.Position = 0
            _book = New XLWorkbook(_source)
            _worksheets = New WorksheetCollection(_book)
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection
            Get
                Return _worksheets
            End Get
        End Property

        ''' <summary>
        ''' Saves as .xlsx whatever the path's extension (or none). Being unlicensed, the workbook
        ''' first gets the "Evaluation Warning" worksheet if it hasn't one. The content is made in
        ''' memory first, so a failed save leaves no file behind.
        ''' </summary>
        Public Sub Save(filePath As String)
            If String.IsNullOrEmpty(filePath) Then Throw New ArgumentNullException(NameOf(filePath))

            If Not License.IsLicensed Then AddEvaluationWarning()

            Dim saved As New MemoryStream()
            _book.SaveAs(saved)
            _source = saved

            Try
                Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                    saved.WriteTo(fs)
                End Using
            Catch
                If File.Exists(filePath) Then File.Delete(filePath)
                Throw
            End Try
        End Sub

        Private Sub AddEvaluationWarning()
            Dim ws As IXLWorksheet = Nothing
            If _book.Worksheets.TryGetWorksheet(EvaluationSheetName, ws) Then Return

            ws = _book.Worksheets.Add(EvaluationSheetName)
            ws.Cell(1, 1).Value = EvaluationText
        End Sub

    End Class

    ''' <summary>The worksheets and defined names of a workbook.</summary>
    Public Class WorksheetCollection

        Private ReadOnly _book As XLWorkbook
        Private ReadOnly _sheets As New Dictionary(Of IXLWorksheet, Worksheet)

        Friend Sub New(book As XLWorkbook)
            _book = book
        End Sub

        ''' <summary>The worksheet with this name (case-insensitive), or Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As Worksheet
            Get
                Dim ws As IXLWorksheet = Nothing
                If name Is Nothing OrElse Not _book.Worksheets.TryGetWorksheet(name, ws) Then
                    Return Nothing
                End If
                Return Wrap(ws)
            End Get
        End Property

        ''' <summary>
        ''' The first range of a defined name, or Nothing. The name is either workbook-scoped
        ''' ("Version_Text") or sheet-scoped written as "Sheet!Name"; for the latter ClosedXML
        ''' falls back to a workbook-scoped name of the same name.
        ''' </summary>
        Public Function GetRangeByName(name As String) As Range
            If String.IsNullOrEmpty(name) Then Return Nothing

            Dim dn = _book.DefinedName(name)
            If dn Is Nothing Then Return Nothing

            Dim rng = dn.Ranges.FirstOrDefault()
            If rng Is Nothing Then Return Nothing
            Return New Range(rng, Wrap(rng.Worksheet))
        End Function

        ''' <summary>One Worksheet object per ClosedXML sheet, so Cell.Worksheet is stable.</summary>
        Friend Function Wrap(ws As IXLWorksheet) As Worksheet
            Dim result As Worksheet = Nothing
            If Not _sheets.TryGetValue(ws, result) Then
                result = New Worksheet(ws)
                _sheets.Add(ws, result)
            End If
            Return result
        End Function

    End Class

End Namespace
