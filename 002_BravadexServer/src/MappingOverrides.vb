Imports Jade.Core.Extensions


''' <summary>
''' Parses an XML format overrides document, which moves mapping columns into other extensions
''' and can give them a depth and an error mode of their own.
''' </summary>
Friend NotInheritable Class MappingOverrides

#Region "Nested Classes"

	''' <summary>
	''' Where one source column goes: extension ExtID as column ColID.
	''' </summary>
	Friend NotInheritable Class Override

           Private _ExtID As String
           Friend ReadOnly Property ExtID() As String
               Get
                   Return _ExtID
               End Get
           End Property

           Private _ColID As String
           Friend ReadOnly Property ColID() As String
               Get
                   Return _ColID
               End Get
           End Property

           Private _Depth As Integer?
           Friend ReadOnly Property Depth() As Integer?
               Get
                   Return _Depth
               End Get
           End Property

           ''' <summary>
           ''' Nothing when on-error is absent or blank, so the column keeps its own mode.
           ''' </summary>
           Private _ErrorMode As Mapping.ErrorMode?
           Friend ReadOnly Property ErrorMode() As Mapping.ErrorMode?
               Get
                   Return _ErrorMode
               End Get
           End Property

           Friend Sub New(e As XElement, extID As String)
               ' A missing or blank ext-id or col-id keeps the source extension or column id.
               _ExtID = If(String.IsNullOrWhiteSpace(e.@<ext-id>), extID, e.@<ext-id>)
               _ColID = If(String.IsNullOrWhiteSpace(e.@<col-id>), e.@id, e.@<col-id>)

               ' A non-integer depth throws FormatException from Integer.Parse.
               If e.@depth IsNot Nothing Then
                   _Depth = Integer.Parse(e.@depth)
               End If

               Dim err As String = e.@<on-error>
               If Not String.IsNullOrWhiteSpace(err) Then
                   _ErrorMode = err.ToEnum(Of Mapping.ErrorMode)(True)
               End If
           End Sub
	End Class

#End Region

	Private ReadOnly Document As XDocument

	''' <summary>
	''' Overrides by source extension id, then by source column id. Both ignore case, like the
	''' extension ids of a Mapping.
	''' </summary>
	Private ReadOnly Map As New Dictionary(Of String, Dictionary(Of String, Override))(StringComparer.OrdinalIgnoreCase)

	Friend Sub New(doc As XDocument)
		Document = doc
	End Sub

	Friend Sub Init()
		For Each ext As XElement In Document.Root.Elements("extension")
			' An element without an id can never match a source, so it is skipped.
			If ext.@id Is Nothing Then Continue For

			' Repeated extension elements with the same id share one column map.
			Dim cols As Dictionary(Of String, Override) = Nothing
			If Map.TryGetValue(ext.@id, cols) = False Then
				cols = New Dictionary(Of String, Override)(StringComparer.OrdinalIgnoreCase)
				Map(ext.@id) = cols
			End If

			For Each col As XElement In ext.Elements("column")
				' A repeated source column replaces the earlier override without throwing.
				If col.@id IsNot Nothing Then
					cols(col.@id) = New Override(col, ext.@id)
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Returns the override of the specified source extension and column, or Nothing when none
	''' covers them or Init has not run.
	''' </summary>
	Friend Function GetOverride(extID As String, colID As String) As Override
		Dim cols As Dictionary(Of String, Override) = Nothing
		Dim ovr As Override = Nothing

		If extID Is Nothing OrElse colID Is Nothing Then Return Nothing
		If Map.TryGetValue(extID, cols) AndAlso cols.TryGetValue(colID, ovr) Then Return ovr
		Return Nothing
	End Function

	Friend Sub Validate(handler As System.Xml.Schema.ValidationEventHandler)
		SchemaValidator.ValidateOverrides(Document, handler)
	End Sub

End Class
