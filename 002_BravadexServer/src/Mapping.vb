Imports Jade.Logging
Imports Jade.Core.Extensions


''' <summary>
''' Parses an XML format mapping which represents a mapping of an Excel worksheet hierarchy into entities.
''' </summary>
Friend NotInheritable Class Mapping
	''' <summary>
	''' At any time, the only supported format is '1'.
	''' It is tested against the format attribute of the document during parsing.
	''' </summary>
	Private Const MAPPING_FORMAT As Integer = 1

#Region "Nested Classes"

	Friend Enum ErrorMode As Integer
		Fail = 0
		Warn = 1
		Ignore = 2
	End Enum

	Friend MustInherit Class Element
           Private _Element As XElement
           Friend ReadOnly Property Source() As XElement
               Get
                   Return _Element
               End Get
           End Property

           Protected Sub New(e As XElement)
               _Element = e
           End Sub
	End Class

	Friend NotInheritable Class Worksheet
		Inherits Element

           Private _Name As String
           Friend ReadOnly Property Name() As String
               Get
                   Return _Name
               End Get
           End Property

           Private _Extensions As New List(Of Extension)
           Friend ReadOnly Property Extensions() As List(Of Extension)
               Get
                   Return _Extensions
               End Get
           End Property

           Friend Sub New(e As XElement)
               MyBase.New(e)
               _Name = e.@name
           End Sub
	End Class

	Friend NotInheritable Class Extension
		Inherits Element

           Private _ID As String
           Friend ReadOnly Property ID() As String
               Get
                   Return _ID
               End Get
           End Property

           Private _MaxRows As Integer?
           Friend ReadOnly Property MaxRows() As Integer?
               Get
                   Return _MaxRows
               End Get
           End Property

           Private _MaxCols As Integer?
           Friend ReadOnly Property MaxCols() As Integer?
               Get
                   Return _MaxCols
               End Get
           End Property

           Private _Worksheet As Worksheet
           Friend ReadOnly Property Worksheet() As Worksheet
               Get
                   Return _Worksheet
               End Get
           End Property

           Private _Cells As New List(Of Cell)
           Friend ReadOnly Property Cells() As List(Of Cell)
               Get
                   Return _Cells
               End Get
           End Property

           Friend Sub New(e As XElement, worksheet As Worksheet)
               MyBase.New(e)
               _Worksheet = worksheet

               _ID = e.@id
               ' A missing attribute leaves its limit Nothing, and a non-integer value throws
               ' FormatException from Integer.Parse.
               If e.@<max-rows> IsNot Nothing Then
                   _MaxRows = Integer.Parse(e.@<max-rows>)
               End If
               If e.@<max-cols> IsNot Nothing Then
                   _MaxCols = Integer.Parse(e.@<max-cols>)
               End If
           End Sub

           ''' <summary>
           ''' The copy shares the source XML element, but Cells starts as a new empty list, so no
           ''' cells of the source extension carry over.
           ''' </summary>
           Friend Sub New(that As Extension, id As String)
               MyBase.New(that.Source)

               _ID = id
               _MaxCols = that.MaxCols
               _MaxRows = that.MaxRows
               _Worksheet = that.Worksheet
           End Sub

           Friend Sub AddCellsImported(col As Column)
               For Each cell In GetCells(col)
                   If cell.Import Then
                       Me.Cells.Add(cell)
                   End If
               Next
           End Sub

           Friend Sub AddCellsExported(col As Column)
               For Each cell In GetCells(col)
                   If cell.Export Then
                       Me.Cells.Add(cell)
                   End If
               Next
           End Sub
       End Class

	Friend NotInheritable Class Column
		Inherits Element

           Private _ID As String
           Friend ReadOnly Property ID() As String
               Get
                   Return _ID
               End Get
           End Property

           Private _Depth As Integer?
           Friend ReadOnly Property Depth() As Integer?
               Get
                   Return _Depth
               End Get
           End Property

           Private _AdapterID As String
           Friend ReadOnly Property AdapterID() As String
               Get
                   Return _AdapterID
               End Get
           End Property

           Private _EntityType As String
           Friend ReadOnly Property EntityType() As String
               Get
                   Return _EntityType
               End Get
           End Property

           ''' <summary>
           ''' Warn applies when on-error is absent or blank.
           ''' </summary>
           Private _ErrorMode As Mapping.ErrorMode = Mapping.ErrorMode.Warn
           Friend ReadOnly Property ErrorMode() As Mapping.ErrorMode
               Get
                   Return _ErrorMode
               End Get
           End Property

           Private _Extension As Extension
           Friend ReadOnly Property Extension() As Extension
               Get
                   Return _Extension
               End Get
           End Property

           Friend ReadOnly Property Worksheet() As Worksheet
               Get
                   Return Me.Extension.Worksheet
               End Get
           End Property

           Friend Sub New(e As XElement, extension As Extension)
               MyBase.New(e)
               _Extension = extension

               _ID = e.@id
               _AdapterID = e.@adapter
               _EntityType = e.@<ent-type>

               Dim err As String = e.@<on-error>
               If Not String.IsNullOrWhiteSpace(err) Then
                   _ErrorMode = err.ToEnum(Of Mapping.ErrorMode)(True)
               End If
           End Sub

           ''' <summary>
           ''' The copy shares the source element, so GetCells reads the original cell and range
           ''' elements. ID and Depth come only from the override, and ErrorMode comes from the
           ''' override when it has a value, otherwise from the column.
           ''' </summary>
           Friend Sub New(that As Column, ext As Extension, ovr As MappingOverrides.Override)
               MyBase.New(that.Source)
               _Extension = ext

               _ID = ovr.ColID
               _Depth = ovr.Depth
               _AdapterID = that.AdapterID
               _EntityType = that.EntityType
               _ErrorMode = If(ovr.ErrorMode, that.ErrorMode)
           End Sub
	End Class

	Friend NotInheritable Class Cell
		Inherits Element

           Private _IsRange As Boolean
           Friend ReadOnly Property IsRange() As Boolean
               Get
                   Return _IsRange
               End Get
           End Property

           Private _Name As String
           Friend ReadOnly Property Name() As String
               Get
                   Return _Name
               End Get
           End Property

           Private _Import As Boolean
           Friend ReadOnly Property Import() As Boolean
               Get
                   Return _Import
               End Get
           End Property

           Private _Export As Boolean
           Friend ReadOnly Property Export() As Boolean
               Get
                   Return _Export
               End Get
           End Property

           Private _DefaultValue As String
           Friend ReadOnly Property DefaultValue() As String
               Get
                   Return _DefaultValue
               End Get
           End Property

           Private _NullValue As String
           Friend ReadOnly Property NullValue() As String
               Get
                   Return _NullValue
               End Get
           End Property

           Private _NullValues As HashSet(Of String)
           Friend ReadOnly Property NullValues() As HashSet(Of String)
               Get
                   Return _NullValues
               End Get
           End Property

           Private _Column As Column
           Friend ReadOnly Property Column() As Column
               Get
                   Return _Column
               End Get
           End Property

           Friend ReadOnly Property Extension() As Extension
               Get
                   Return Me.Column.Extension
               End Get
           End Property

           Friend ReadOnly Property Worksheet() As Worksheet
               Get
                   Return Me.Column.Extension.Worksheet
               End Get
           End Property

           Friend Sub New(e As XElement, column As Column, isRange As Boolean)
               MyBase.New(e)
               _Column = column
               _IsRange = isRange
               _Name = e.@name

               ' A missing attribute means true. Boolean.Parse accepts "true" or "false" in any
               ' case with surrounding whitespace, and throws FormatException for other text such
               ' as "1" or "yes".
               _Import = Boolean.Parse(If(e.@import, Boolean.TrueString))
               _Export = Boolean.Parse(If(e.@export, Boolean.TrueString))

               _DefaultValue = e.@<default>

               If e.@<null> IsNot Nothing Then
                   Dim values As String() = e.@<null>.Split({","c}, StringSplitOptions.RemoveEmptyEntries)

                   Dim list As New List(Of String)
                   For Each value As String In values
                       If String.IsNullOrWhiteSpace(value) = False Then
                           list.Add(value.Trim())
                       End If
                   Next
                   _NullValue = list.First()
                   ' Lookups ignore case, so listing "N/A" also matches "n/a". NullValue is the
                   ' first listed entry after trimming.
                   _NullValues = New HashSet(Of String)(list, StringComparer.OrdinalIgnoreCase)
               End If
           End Sub

           ''' <summary>
           ''' The copy is always a single cell with the given name. NullValues refers to the same
           ''' HashSet as the source cell, so both cells share one set.
           ''' </summary>
           Friend Sub New(that As Cell, name As String)
               MyBase.New(that.Source)
               _Column = that.Column
               _IsRange = False
               _Name = name
               _Import = that.Import
               _Export = that.Export
               _DefaultValue = that.DefaultValue
               _NullValue = that.NullValue
               _NullValues = that.NullValues
           End Sub

       End Class

	Friend NotInheritable Class Label
           Private _Text As String
           Friend ReadOnly Property Text() As String
               Get
                   Return _Text
               End Get
           End Property

           Private _Cell As String
           Friend ReadOnly Property Cell() As String
               Get
                   Return _Cell
               End Get
           End Property

           Private _Cells As String
           Friend ReadOnly Property Cells() As String
               Get
                   Return _Cells
               End Get
           End Property

           Friend Sub New(e As XElement)
               _Text = GetValue(e)
               _Cell = e.@cell
               _Cells = e.@cells
           End Sub
       End Class

	''' <summary>
	''' Map of all extensions indexed by their identifier.
	''' Supports transparent lookup by id or adding of extensions via id.
	''' </summary>
	Private NotInheritable Class ExtensionMap
		Inherits Dictionary(Of String, Mapping.Extension)

		''' <summary>
		''' List keeps extensions in the order they were added, which is the order InitMapping
		''' hands them to the worksheet.
		''' </summary>
		Friend ReadOnly List As New List(Of Mapping.Extension)

		Friend Sub New()
			' Ids are compared ordinally and ignoring case, so "Ext1" and "EXT1" name the same
			' extension.
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub

           Friend Overloads Sub Add(ext As Extension)
               ' The indexer assignment replaces the dictionary entry for a repeated id without
               ' throwing, while List keeps every instance added.
               MyBase.Item(ext.ID) = ext
               Me.List.Add(ext)
           End Sub

		''' <summary>
		''' Gets the <see cref="Extension"/> with the specified id.
		''' If such <see cref="Extension"/> is not found, a new one is created
		''' using the specified source.
		''' </summary>
		Friend Function GetExtension(id As String, src As Extension) As Extension
			Dim e As Extension = Nothing

			' The lookup sees only extensions added so far in this worksheet. A new copy takes
			' MaxRows, MaxCols and Worksheet from the source extension but starts with no
			' cells.
			If MyBase.TryGetValue(id, e) = False Then
				' This is the first time an extension with the
				' specified id is requested from the ExtensionMap.
				' Extension e is created as a copy of the specified
				' source.
				e = New Extension(src, id)
				' and added to the extension map.
				Me.Add(e)
			End If

			' Extension e which corresponds to the
			' specified id is returned.
			Return e
		End Function

	End Class

#End Region

	Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(Mapping))

	' Recompiled extensions are created during InitMapping
	' if and only if one or more override definitions exist.
	Private [Overrides] As MappingOverrides

	Private ReadOnly Document As XDocument

	Friend ReadOnly Property Name() As String

	Friend ReadOnly Property Type() As String

       Friend ReadOnly Property Schema() As String

	Friend ReadOnly Property Worksheets() As New List(Of Worksheet)

       Friend Sub New(doc As XDocument, name As String)
           ' The format is checked before any field is set, so a document with an unsupported
           ' format never produces a Mapping.
           ValidateFormat(doc)
           Document = doc
           _Name = name

           ' First throws InvalidOperationException when the root has no workbook element. Type
           ' and Schema are Nothing when their attributes are absent.
           Dim e As XElement = doc.Root.Elements("workbook").First()
           _Type = e.@type
           _Schema = e.@schema
       End Sub

       ''' <summary>
       ''' Only extensions kept by InitMapping are counted, so the result is zero before InitImport
       ''' or InitExport runs.
       ''' </summary>
       Friend Function CountExtensions() As Integer
           Dim count As Integer = 0
           For Each worksheet In Me.Worksheets
               count += worksheet.Extensions.Count
           Next
           Return count
       End Function

       Friend Sub InitImport()
           InitMapping(True)
       End Sub

       Friend Sub InitExport()
           InitMapping(False)
       End Sub

	Private Sub InitMapping(import As Boolean)
		' Worksheet, Extension and Column objects are rebuilt from Document on each call, so
		' InitOverrides has to run before InitImport or InitExport for overrides to take
		' effect.
		For Each worksheet As Worksheet In GetWorksheets(Document)

			Dim exts As New ExtensionMap
			' Each extension is added to the map before its columns are read, so an override
			' whose ExtID equals this extension's own ID resolves through GetExtension to this
			' same instance.
			For Each ext As Extension In GetExtensions(worksheet)

				' Generate class Extension based on the extension
				'    definition found in the XML (mapping file).
				' Generate the Columns which belong to this extension.
				exts.Add(ext)

				' Generate the Cells which pertain to each column.
				For Each col As Column In GetColumns(ext)
					' If the column is covered by one or many overrides,
					' we generate extension recompiled and cells it depending
					' on if the cell is imported or exported.

					Dim ovr As MappingOverrides.Override = [Overrides]?.GetOverride(ext.ID, col.ID)

					' ovr is Nothing when InitOverrides was never called or when no override
					' covers this extension and column pair; the column's cells then stay in
					' their own extension.
					If ovr Is Nothing Then
						' Column is not recompiled so Extension is added
						' (if import) the import cells
						' (if export) the export cells.
						If import Then
							ext.AddCellsImported(col)
						Else
							ext.AddCellsExported(col)
						End If
						' all cells are added to the extension.
					Else
						' Get the existing extension from the map which corresponds
						' to the specified extension identifier contained in the override.
						' If the specified extension does not exist yet a new one is
						' created as a copy of the source extension.
						Dim rextension As Extension = exts.GetExtension(ovr.ExtID, ext)

						' Column is recompiled so a new column entry will be added to
						' the newly created extension. The column with be based on the
						' the one from the original extension.
						Dim rc As New Column(col, rextension, ovr)
						' Cells are filtered by the same import or export flag as unmoved
						' columns. They still come from the original column element, but each
						' Cell's Column is rc, so its Extension and Worksheet resolve to
						' rextension.
						If import Then
							rextension.AddCellsImported(rc)
						Else
							rextension.AddCellsExported(rc)
						End If
					End If
				Next
			Next

			' Generate the recompiled `ExtensionMap` for the previously
			' parsed mapping. Only non-empty extensions are imported or
			' exported.
			For Each iext As Extension In exts.List
				' Filtering waits until every column of the worksheet has been processed,
				' because a later override can still add cells to an earlier or copied
				' extension. For example, an extension whose columns are all moved elsewhere
				' ends with no cells and is dropped.
				If iext.Cells.Any() Then
					worksheet.Extensions.Add(iext)
				End If
			Next

			' A worksheet with no kept extension is left out of Worksheets and
			' CountExtensions.
			If worksheet.Extensions.Any() Then
				Me.Worksheets.Add(worksheet)
			End If
		Next
	End Sub

       Friend Sub InitOverrides(doc As XDocument)
           [Overrides] = New MappingOverrides(doc)
           [Overrides].Init()
       End Sub

       Friend Function GetLabel(cell As Cell) As Label
           ' Only the first label child is used, and Nothing is returned when the cell has none.
           Dim e As XElement = cell.Source.Elements("label").FirstOrDefault()
           Return If(e Is Nothing, Nothing, New Label(e))
       End Function

       Friend Function GetContent() As String
           Return Document.ToString(SaveOptions.None)
       End Function

	Friend Function GetMetadata() As XElement
		Return Document.Root.Elements("workbook").First()
	End Function

	Friend Sub Validate(handler As System.Xml.Schema.ValidationEventHandler)
           SchemaValidator.ValidateMapping(Document, handler)
       End Sub

	Private Shared Sub ValidateFormat(doc As XDocument)
		Dim format As String = doc.Root.@format
		' A missing or blank format is accepted as the supported one. TryParse allows
		' surrounding whitespace, so " 1 " passes, "2" throws with the parsed value and "v1"
		' throws with the raw text.
		If String.IsNullOrWhiteSpace(format) = False Then
			Dim value As Integer = 0
			If Integer.TryParse(format, value) = False Then
				Throw New MappingException(My.Resources.MAPPING_INVALID_FORMAT, format)
			ElseIf value <> MAPPING_FORMAT Then
				Throw New MappingException(My.Resources.MAPPING_INVALID_FORMAT, value)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the trimmed string value of the specified element and null
	''' if its value is null or empty.
	''' </summary>
	Private Shared Function GetValue(e As XElement) As String
           ' Empty or whitespace-only content returns Nothing, so callers only need to test for
           ' Nothing.
           Dim value As String = e.Value?.Trim()
           Return If(String.IsNullOrWhiteSpace(value), Nothing, value)
       End Function

	''' <summary>
	''' Returns all the version elements contained in this Mapping.
	''' </summary>
	Friend Iterator Function GetVersions() As IEnumerable(Of String)
		For Each element As XElement In Me.Document.Root.Elements("workbook").Elements("version")
			' Value joins the text of all descendant nodes, and an empty version element
			' yields an empty string rather than Nothing.
			Yield element.Value.Trim()
		Next
	End Function

	Private Shared Iterator Function GetWorksheets(doc As XDocument) As IEnumerable(Of Worksheet)
		For Each element As XElement In doc.Root.Elements("worksheet")
			Yield New Worksheet(element)
		Next
	End Function

	Private Shared Iterator Function GetExtensions(ws As Worksheet) As IEnumerable(Of Extension)
		For Each element As XElement In ws.Source.Elements("extension")
			Yield New Extension(element, ws)
		Next
	End Function

	Private Shared Iterator Function GetColumns(ext As Extension) As IEnumerable(Of Column)
		For Each element As XElement In ext.Source.Elements("column")
			Yield New Column(element, ext)
		Next
	End Function

	''' <summary>
	''' All cell elements of a column are yielded before all its range elements, whatever their
	''' order in the document.
	''' </summary>
	Private Shared Iterator Function GetCells(col As Column) As IEnumerable(Of Cell)
		For Each cell As XElement In col.Source.Elements("cell")
			Yield New Cell(cell, col, False)
		Next

		For Each range As XElement In col.Source.Elements("range")
			Yield New Cell(range, col, True)
		Next
	End Function

End Class
