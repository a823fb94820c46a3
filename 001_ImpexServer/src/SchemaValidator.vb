' Checks mapping and override XML documents against XSD schemas read from embedded resources. The
' file-path overloads load with line information and pass DefaultHandler, so problems are logged
' with their line numbers instead of being thrown. The Friend overloads take any handler, which
' lets callers such as MappingOverrides.Validate decide how to react.
Imports System.Xml.Linq
Imports System.Xml.Schema

Public NotInheritable Class SchemaValidator
    Private Shared ReadOnly Log As Jade.Logging.ILog = Jade.Logging.LogManager.GetLogger(GetType(SchemaValidator))

    Private Sub New()
    End Sub

    Public Shared Sub ValidateMapping(ByVal file As String)
        ValidateMapping(XDocument.Load(file, LoadOptions.SetLineInfo), AddressOf DefaultHandler)
    End Sub

    Public Shared Sub ValidateOverrides(ByVal file As String)
        ValidateOverrides(XDocument.Load(file, LoadOptions.SetLineInfo), AddressOf DefaultHandler)
    End Sub

    Friend Shared Sub ValidateMapping(ByVal doc As XDocument, ByVal handler As ValidationEventHandler)
        Dim schemas = GetSchemas("Mapping.xsd")
        ' With a handler supplied, XDocument.Validate reports errors and warnings to it rather
        ' than throwing, and False means no schema information is added to the document.
        doc.Validate(schemas, handler, False)
    End Sub

    Friend Shared Sub ValidateOverrides(ByVal doc As XDocument, ByVal handler As ValidationEventHandler)
        Dim schemas = GetSchemas("Overrides.xsd")
        doc.Validate(schemas, handler, False)
    End Sub

    Private Shared Function GetSchemas(ByVal xsd As String) As XmlSchemaSet
        Dim schemas = New XmlSchemaSet()
        ' A fresh schema set is built on each call, and the resource stream is disposed once the
        ' schema has been read.
        Using s = Jade.Core.Internals.ResourceLoader.GetStream(GetType(SchemaValidator), xsd)
            schemas.Add(XmlSchema.Read(s, Nothing))
        End Using
        Return schemas
    End Function

    Private Shared Sub DefaultHandler(ByVal obj As Object, ByVal e As ValidationEventArgs)
        ' Severities other than error and warning are ignored.
        Select Case e.Severity
            Case XmlSeverityType.[Error]
                Log.ErrorFormat("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
            Case XmlSeverityType.Warning
                Log.WarnFormat("Line {0}, {1}", e.Exception.LineNumber, e.Exception.Message)
        End Select
    End Sub

End Class
