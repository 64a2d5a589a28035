' Validates mapping and overrides XML documents against XSD schemas read from embedded resources.
' The public entry points load a file with line info and pass it, with the logging handler, to the
' Friend overloads. Callers that want their own handling of validation issues can call those
' overloads directly. Validation issues go to the handler instead of being thrown.
Imports System.Xml.Linq
Imports System.Xml.Schema

Imports Jade.Logging
Imports Jade.Core.Internals

''' <summary>
''' Used to validate the passed in object against the appropriate Xsd
''' </summary>
Public NotInheritable Class SchemaValidator

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(SchemaValidator))

    Private Sub New()
    End Sub

    Public Shared Sub ValidateMapping(ByVal file As String)

        ValidateMapping(XDocument.Load(file, LoadOptions.SetLineInfo), AddressOf DefaultHandler)
    End Sub

    Public Shared Sub ValidateOverrides(ByVal file As String)

        ValidateOverrides(XDocument.Load(file, LoadOptions.SetLineInfo), AddressOf DefaultHandler)
    End Sub

    Friend Shared Sub ValidateMapping(ByVal doc As XDocument,
        ByVal handler As ValidationEventHandler)

        Dim schemas = GetSchemas("Mapping.xsd")
        ' False means the document is not annotated with schema information. Each issue is
        ' reported to the handler.
        doc.Validate(schemas, handler, False)
    End Sub

    Friend Shared Sub ValidateOverrides(ByVal doc As XDocument,
        ByVal handler As ValidationEventHandler)

        Dim schemas = GetSchemas("Overrides.xsd")
        doc.Validate(schemas, handler, False)
    End Sub

    Private Shared Function GetSchemas(ByVal xsd As String) As XmlSchemaSet

        ' Each call reads the resource again and builds a new schema set.
        Dim xs = New XmlSchemaSet
        Using s = ResourceLoader.GetStream(GetType(SchemaValidator), xsd)
            ' With no handler passed to XmlSchema.Read, an invalid schema resource throws instead
            ' of being logged.
            xs.Add(XmlSchema.Read(s, Nothing))
        End Using

        Return xs
    End Function

    Private Shared Sub DefaultHandler(ByVal obj As Object, ByVal e As ValidationEventArgs)

        If e.Severity = XmlSeverityType.Error Then
            ' The line number is meaningful only when the document was loaded with SetLineInfo, as
            ' the file-based entry points do.
            Log.ErrorFormat("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
        ElseIf e.Severity = XmlSeverityType.Warning Then
            Log.WarnFormat("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
        End If
    End Sub

End Class
