' Gives the external-service classes shared helpers for streams and XML files: converting between
' strings and streams, testing whether an XPath matches in a file, and round-tripping an object
' through XML serialization to a file. SaveContent and GetContent work as a pair, each reading
' back what the other writes.
Imports System.IO
Imports System.Xml.XPath
Imports ErrorHandler
Imports UniEMensIndivAuto.XmlInterface

Namespace ExtServices
Public MustInherit Class ExtServiceBase

#Region "Interface helper functions"

    Protected Function StreamToString(s As Stream) As String

        If s Is Nothing Then Return ""
        If Not s.CanRead Then Return ""

        Dim reader As New StreamReader(s)

        Return reader.ReadToEnd
    End Function

    ''' <summary>
    ''' Returns Nothing for null or empty text. The returned MemoryStream is left positioned after
    ''' the written text, so a reader has to seek to the start first.
    ''' </summary>
    Protected Function StringToStream(layoutString As String) As Stream
        
        If String.IsNullOrEmpty(layoutString) Then Return Nothing

        Dim oMemoryStream As New MemoryStream
        Dim oStreamWriter As StreamWriter = New StreamWriter(oMemoryStream)

        oStreamWriter.Write(layoutString)
        oStreamWriter.Flush()

        Return oStreamWriter.BaseStream

    End Function

    ''' <summary>
    ''' Loads the whole file and tests one XPath. Errors go to Handler.Raise, and if that call
    ''' returns, the function yields False, the Boolean default.
    ''' </summary>
    Protected Function HasNode(inputFilePath As String, nodePath As String) As Boolean

        Try

            Dim doc As New XPathDocument(inputFilePath)
            Dim navigator As XPathNavigator = doc.CreateNavigator()
            Dim node = navigator.SelectSingleNode(nodePath)
            Return Not node Is Nothing

        Catch
            Handler.Raise(True, Err.Number, "SchemaOK-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

    End Function

    ''' <summary>
    ''' Replaces any existing file with the XML-serialized form of response.
    ''' </summary>
    Public Sub SaveContent(Of T)(response As T, responsePath As String)

        If File.Exists(responsePath) Then

            File.Delete(responsePath)

        End If

        Dim responseContent As String = Utilities.SerializationHelper.XmlSerialize(response)

        Using sw As New StreamWriter(responsePath)

            sw.Write(responseContent)

        End Using

    End Sub

    Public Function GetContent(Of T)(responsePath As String) As T

        Dim res As T = Nothing
        Using fs As New FileStream(responsePath, FileMode.Open)

            res = Utilities.SerializationHelper.XmlDeserialize(Of T)(StreamToString(fs))

        End Using

        Return res

    End Function

#End Region


End Class
End Namespace
