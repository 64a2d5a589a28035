' Stand-in replacement for Aspose.Cells built on ClosedXML. The vendor's product needs a paid
' licence, so this library keeps only the members the project calls and hands the work to ClosedXML.

Imports ClosedXML.Excel

Namespace Aspose.Cells

    Public Class Worksheet

        Private ReadOnly _sheet As IXLWorksheet
        Private ReadOnly _cells As Cells

        Friend Sub New(sheet As IXLWorksheet)
            _sheet = sheet
            _cells = New Cells(Me, sheet)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _sheet.Name
            End Get
        End Property

        Public ReadOnly Property Cells As Cells
            Get
                Return _cells
            End Get
        End Property

    End Class

    ''' <summary>The cells of a worksheet, by A1 name or by 0-based row and column.</summary>
    Public Class Cells

        Private ReadOnly _owner As Worksheet
        Private ReadOnly _sheet As IXLWorksheet

        Friend Sub New(owner As Worksheet, sheet As IXLWorksheet)
            _owner = owner
            _sheet = sheet
        End Sub

        ''' <summary>The cell at an A1 address such as "B5"; an invalid address gives Nothing or throws.</summary>
        Default Public ReadOnly Property Item(cellName As String) As Cell
            Get
                Dim c = _sheet.Cell(cellName)
                If c Is Nothing Then Return Nothing
                Return New Cell(c, _owner)
            End Get
        End Property

        ''' <summary>The cell at 0-based row and column.</summary>
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                Return New Cell(_sheet.Cell(row + 1, column + 1), _owner)
            End Get
        End Property

    End Class

    ''' <summary>A block of cells, such as the target of a defined name.</summary>
    Public Class Range

        Private ReadOnly _range As IXLRange
        Private ReadOnly _owner As Worksheet

        Friend Sub New(range As IXLRange, owner As Worksheet)
            _range = range
            _owner = owner
        End Sub

        ''' <summary>The cell at 0-based row and column counted from the range's first cell.</summary>
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                Dim first = _range.RangeAddress.FirstAddress
                Dim sheet = _range.Worksheet
                Return New Cell(sheet.Cell(first.RowNumber + row, first.ColumnNumber + column), _owner)
            End Get
        End Property

    End Class

End Namespace
