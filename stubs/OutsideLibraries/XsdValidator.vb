' Stand-in for the outside library StbModuloLibreria001SOStep01 (XSD validation of a file).
Namespace StbModuloLibreria001SOStep01.XSDValidation
    Public Class XsdValidator
        Private ReadOnly _schemas As New System.Xml.Schema.XmlSchemaSet()
        Public ReadOnly Property Warnings As New List(Of String)
        Public ReadOnly Property Errors As New List(Of String)

        Public Sub AddSchema(path As String)
            _schemas.Add(Nothing, path)
        End Sub

        Public Function IsValid(fileName As String) As Boolean
            Warnings.Clear()
            Errors.Clear()
            Dim settings As New System.Xml.XmlReaderSettings With {.ValidationType = System.Xml.ValidationType.Schema, .Schemas = _schemas}
            settings.ValidationFlags = settings.ValidationFlags Or System.Xml.Schema.XmlSchemaValidationFlags.ReportValidationWarnings
            AddHandler settings.ValidationEventHandler,
                Sub(s, e)
                    Dim text = String.Format("Riga {0}, posizione {1}: {2}", e.Exception.LineNumber, e.Exception.LinePosition, e.Message)
                    If e.Severity = System.Xml.Schema.XmlSeverityType.Warning Then Warnings.Add(text) Else Errors.Add(text)
                End Sub
            Try
                Using r = System.Xml.XmlReader.Create(fileName, settings)
                    While r.Read()
                    End While
                End Using
            Catch ex As System.Xml.XmlException
                Errors.Add(ex.Message)
            End Try
            Return Errors.Count = 0
        End Function
    End Class
End Namespace
