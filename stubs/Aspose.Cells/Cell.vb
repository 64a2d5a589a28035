' Stand-in replacement for Aspose.Cells built on ClosedXML. The vendor's product needs a paid
' licence, so this library keeps only the members the project calls and hands the work to ClosedXML.

Imports System.Globalization
Imports ClosedXML.Excel

Namespace Aspose.Cells

    Public Enum CellValueType
        IsBool
        IsDateTime
        IsError
        IsNull
        IsNumeric
        IsString
        IsUnknown
    End Enum

    ''' <summary>
    ''' One worksheet cell. Row and Column are 0-based. A number whose number format is a date
    ''' or time format counts as a date, as it does in Excel.
    ''' </summary>
    Public Class Cell

        Private ReadOnly _cell As IXLCell
        Private ReadOnly _owner As Worksheet

        Friend Sub New(cell As IXLCell, owner As Worksheet)
            _cell = cell
            _owner = owner
        End Sub

        ''' <summary>The A1 address, e.g. "C7".</summary>
        Public ReadOnly Property Name As String
            Get
                Return _cell.Address.ColumnLetter & _cell.Address.RowNumber.ToString(CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return _cell.Address.RowNumber - 1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return _cell.Address.ColumnNumber - 1
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return _owner
            End Get
        End Property

        Public ReadOnly Property IsFormula As Boolean
            Get
                Return _cell.HasFormula
            End Get
        End Property

        Public ReadOnly Property Type As CellValueType
            Get
                Dim v = Current()
                Select Case v.Type
                    Case XLDataType.Blank
                        Return CellValueType.IsNull
                    Case XLDataType.Boolean
                        Return CellValueType.IsBool
                    Case XLDataType.Number
                        Return If(HasDateFormat(), CellValueType.IsDateTime, CellValueType.IsNumeric)
                    Case XLDataType.DateTime, XLDataType.TimeSpan
                        Return CellValueType.IsDateTime
                    Case XLDataType.Text
                        Return CellValueType.IsString
                    Case XLDataType.Error
                        Return CellValueType.IsError
                    Case Else
                        Return CellValueType.IsUnknown
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Nothing for an empty cell, else a Boolean, Double, Date or String (an error gives its
        ''' text, e.g. "#DIV/0!"). Setting Nothing clears the cell but keeps its style.
        ''' </summary>
        Public Property Value As Object
            Get
                Dim v = Current()
                Select Case v.Type
                    Case XLDataType.Blank
                        Return Nothing
                    Case XLDataType.Boolean
                        Return v.GetBoolean()
                    Case XLDataType.Number
                        If HasDateFormat() Then Return ToDate(v)
                        Return v.GetNumber()
                    Case XLDataType.DateTime, XLDataType.TimeSpan
                        Return ToDate(v)
                    Case XLDataType.Text
                        Return v.GetText()
                    Case Else
                        Return v.ToString(CultureInfo.CurrentCulture)
                End Select
            End Get
            Set(value As Object)
                If value Is Nothing OrElse TypeOf value Is DBNull Then
                    _cell.Value = Blank.Value
                Else
                    _cell.Value = XLCellValue.FromObject(value, CultureInfo.CurrentCulture)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The text as displayed, formatted by ClosedXML with the cell's number format in the
        ''' current culture; a date cell gives its formatted date text. The built-in short date
        ''' format (id 14, which ClosedXML also gives a date put without a format) follows the
        ''' current culture's short date pattern, as Excel shows it.
        ''' </summary>
        Public ReadOnly Property StringValue As String
            Get
                If IsBuiltInShortDate() AndAlso Type = CellValueType.IsDateTime Then
                    Return ToDate(Current()).ToString("d", CultureInfo.CurrentCulture)
                End If
                Return _cell.GetFormattedString(CultureInfo.CurrentCulture)
            End Get
        End Property

        ''' <summary>
        ''' The value as text without the number format: numbers in the current culture's general
        ''' format, booleans "TRUE"/"FALSE", dates as Date.ToString in the current culture, empty "".
        ''' </summary>
        Public ReadOnly Property StringValueWithoutFormat As String
            Get
                Dim v = Value
                If v Is Nothing Then Return String.Empty
                If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
                If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.CurrentCulture)
                If TypeOf v Is Date Then Return CDate(v).ToString(CultureInfo.CurrentCulture)
                Return CStr(v)
            End Get
        End Property

        ''' <summary>The value as a Boolean: numbers are True when non-zero, text "TRUE"/"FALSE".</summary>
        Public ReadOnly Property BoolValue As Boolean
            Get
                Dim v = Current()
                If v.IsBlank Then Return False
                Dim result As Boolean
                If v.TryConvert(result) Then Return result
                Throw New InvalidCastException($"Cell {Name} does not hold a Boolean value.")
            End Get
        End Property

        ''' <summary>The value as a Date: numbers are taken as Excel serial dates.</summary>
        Public ReadOnly Property DateTimeValue As Date
            Get
                Dim v = Current()
                Select Case v.Type
                    Case XLDataType.Blank
                        Return Date.MinValue
                    Case XLDataType.Number, XLDataType.DateTime, XLDataType.TimeSpan
                        Return ToDate(v)
                    Case Else
                        Throw New InvalidCastException($"Cell {Name} does not hold a date value.")
                End Select
            End Get
        End Property

        Public Sub PutValue(value As Boolean)
            _cell.Value = value
        End Sub

        Public Sub PutValue(value As Date)
            _cell.Value = value
        End Sub

        Public Sub PutValue(value As Double)
            _cell.Value = value
        End Sub

        Public Sub PutValue(value As Integer)
            _cell.Value = value
        End Sub

        ''' <summary>Puts the text as it is (no conversion to a number); Nothing clears the cell.</summary>
        Public Sub PutValue(value As String)
            If value Is Nothing Then
                _cell.Value = Blank.Value
            Else
                _cell.Value = value
            End If
        End Sub

        ''' <summary>
        ''' The cell's value, with formulas evaluated by ClosedXML. Should evaluation fail, the
        ''' value last calculated and stored in the file is used, as Excel would show it.
        ''' </summary>
        Private Function Current() As XLCellValue
            If Not _cell.HasFormula Then Return _cell.Value
            Try
                Return _cell.Value
            Catch ex As Exception
                Return _cell.CachedValue
            End Try
        End Function

        Private Function ToDate(v As XLCellValue) As Date
            If v.IsDateTime Then Return v.GetDateTime()
            Return Date.FromOADate(v.GetUnifiedNumber())
        End Function

        Private Function IsBuiltInShortDate() As Boolean
            Dim nf = _cell.Style.NumberFormat
            Return String.IsNullOrEmpty(nf.Format) AndAlso nf.NumberFormatId = 14
        End Function

        Private Function HasDateFormat() As Boolean
            Dim nf = _cell.Style.NumberFormat
            If Not String.IsNullOrEmpty(nf.Format) Then Return IsDateFormat(nf.Format)
            Select Case nf.NumberFormatId
                Case 14 To 22, 27 To 36, 45 To 47, 50 To 58
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' True when the first section of a format code has a date or time part (d, m, y, h, s
        ''' or elapsed [h]/[m]/[s]) outside quoted text, escapes and other bracketed parts.
        ''' </summary>
        Friend Shared Function IsDateFormat(format As String) As Boolean
            Dim i = 0
            While i < format.Length
                Dim c = Char.ToLowerInvariant(format(i))
                Select Case c
                    Case """"c
                        Dim close = format.IndexOf(""""c, i + 1)
                        If close < 0 Then Return False
                        i = close
                    Case "\"c, "_"c, "*"c
                        i += 1
                    Case "["c
                        Dim close = format.IndexOf("]"c, i + 1)
                        If close < 0 Then Return False
                        Dim part = format.Substring(i + 1, close - i - 1).ToLowerInvariant()
                        If part.Length > 0 AndAlso part.Trim("h"c, "m"c, "s"c).Length = 0 AndAlso
                                part.Distinct().Count() = 1 Then
                            Return True
                        End If
                        i = close
                    Case ";"c
                        Return False
                    Case "d"c, "m"c, "y"c, "h"c, "s"c
                        Return True
                End Select
                i += 1
            End While
            Return False
        End Function

    End Class

End Namespace
