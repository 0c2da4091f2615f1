' Stand-in for the outside library Validatore: XSLT transform of a file (New2005.Transform) and
' XSD validation of a file with a report in the validation log format (New2005.Validatore).
Namespace Validatore
    ''' <summary>One stylesheet parameter.</summary>
    Public Structure XSLTArgument
        Public Name As String
        Public Value As String
    End Structure

    Namespace New2005
        ''' <summary>Compiles the stylesheet once (document() and scripts enabled) and applies it to files.</summary>
        Public Class Transform
            Implements IDisposable

            Private _xslt As System.Xml.Xsl.XslCompiledTransform

            Public Sub New(xsltPath As String)
                _xslt = New System.Xml.Xsl.XslCompiledTransform()
                _xslt.Load(xsltPath, New System.Xml.Xsl.XsltSettings(True, True), New System.Xml.XmlUrlResolver())
            End Sub

            ''' <summary>Transforms the file at inputPath into writer; the caller closes the writer. Errors are thrown.</summary>
            Public Function TransformXML(inputPath As String, writer As System.Xml.XmlWriter, Optional args As System.Xml.Xsl.XsltArgumentList = Nothing) As Boolean
                Using reader = System.Xml.XmlReader.Create(inputPath)
                    _xslt.Transform(reader, args, writer, New System.Xml.XmlUrlResolver())
                End Using
                writer.Flush()
                Return True
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                _xslt = Nothing
            End Sub
        End Class

        ''' <summary>
        ''' Validates files against one schema and writes the report: root Elaborazione with Inizio,
        ''' one Errore per error (attributes riga, pos, gravita; the message as text) and Fine.
        ''' </summary>
        Public Class Validatore
            Implements IDisposable

            Private _schemas As New System.Xml.Schema.XmlSchemaSet()

            Public Sub New(xsdPath As String)
                _schemas.Add(Nothing, xsdPath)
            End Sub

            ''' <summary>True when the file is well formed and valid; the report goes to writer either way.</summary>
            Public Function Validate(filePath As String, writer As System.Xml.XmlWriter) As Boolean
                Dim inizio = DateTime.Now
                Dim errors As New List(Of System.Xml.Schema.XmlSchemaException)
                Dim settings As New System.Xml.XmlReaderSettings With {.ValidationType = System.Xml.ValidationType.Schema, .Schemas = _schemas}
                AddHandler settings.ValidationEventHandler,
                    Sub(s, e)
                        If e.Severity = System.Xml.Schema.XmlSeverityType.Error Then errors.Add(e.Exception)
                    End Sub
                Try
                    Using r = System.Xml.XmlReader.Create(filePath, settings)
                        While r.Read()
                        End While
                    End Using
                Catch ex As System.Xml.XmlException
                    errors.Add(New System.Xml.Schema.XmlSchemaException(ex.Message, ex, ex.LineNumber, ex.LinePosition))
                End Try

                writer.WriteStartDocument()
                writer.WriteStartElement("Elaborazione")
                writer.WriteElementString("Inizio", inizio.ToString("yyyy-MM-ddTHH:mm:ss"))
                For Each e In errors
                    writer.WriteStartElement("Errore")
                    writer.WriteAttributeString("riga", e.LineNumber.ToString())
                    writer.WriteAttributeString("pos", e.LinePosition.ToString())
                    writer.WriteAttributeString("gravita", "3")
                    writer.WriteString(e.Message)
                    writer.WriteEndElement()
                Next
                writer.WriteElementString("Fine", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"))
                writer.WriteEndElement()
                writer.WriteEndDocument()
                Return errors.Count = 0
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                _schemas = Nothing
            End Sub
        End Class
    End Namespace
End Namespace
