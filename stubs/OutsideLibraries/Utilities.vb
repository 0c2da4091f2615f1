' Stand-in for the outside library Utilities: zip (System.IO.Compression), encryption (AES),
' signature and XML serialization helpers. SignHelper stands in for the signing device: it signs
' with an RSA key generated for the process.
Namespace Utilities
    ''' <summary>A named stream, one entry of ZipHelper.Zip.</summary>
    Public Class StreamFile
        Public Property FileName As String
        Public Property Stream As System.IO.Stream
    End Class

    Public Class CryptoHelper
        ''' <summary>AES-encrypts the stream with a new key, given back in key. The result (IV then cipher text) is at position 0.</summary>
        Public Function Encrypt(input As System.IO.Stream, ByRef key As Byte()) As MemoryStream
            Using aes = System.Security.Cryptography.Aes.Create()
                key = aes.Key
                Dim buffer As New MemoryStream()
                buffer.Write(aes.IV, 0, aes.IV.Length)
                Using cs As New System.Security.Cryptography.CryptoStream(buffer, aes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
                    input.CopyTo(cs)
                End Using
                Return New MemoryStream(buffer.ToArray())
            End Using
        End Function
    End Class

    Public Class SignHelper
        Private Shared _rsa As System.Security.Cryptography.RSACryptoServiceProvider

        ''' <summary>RSA/SHA-256 signature of the whole stream (read from its start), at position 0.</summary>
        Public Shared Function ExecuteSign(data As System.IO.Stream) As MemoryStream
            If _rsa Is Nothing Then
                _rsa = New System.Security.Cryptography.RSACryptoServiceProvider(2048) With {.PersistKeyInCsp = False}
            End If
            If data.CanSeek Then data.Position = 0
            Dim content As New MemoryStream()
            data.CopyTo(content)
            Return New MemoryStream(_rsa.SignData(content.ToArray(), System.Security.Cryptography.HashAlgorithmName.SHA256, System.Security.Cryptography.RSASignaturePadding.Pkcs1))
        End Function
    End Class

    Public Class ZipHelper
        ''' <summary>Zips the streams (each from its current position) under their names; the zip is at position 0.</summary>
        Public Shared Function Zip(files As List(Of StreamFile)) As MemoryStream
            Dim result As New MemoryStream()
            Using archive As New System.IO.Compression.ZipArchive(result, System.IO.Compression.ZipArchiveMode.Create, True)
                For Each f In files
                    Using entry = archive.CreateEntry(f.FileName).Open()
                        f.Stream.CopyTo(entry)
                    End Using
                Next
            End Using
            result.Position = 0
            Return result
        End Function

        ''' <summary>
        ''' Writes zipPath (replacing it) with the source file as its one entry. System.IO.Compression
        ''' cannot protect a zip with a password, so password is not used.
        ''' </summary>
        Public Shared Sub ZipFile(source As String, zipPath As String, password As String)
            Using fs As New FileStream(zipPath, FileMode.Create)
                Using archive As New System.IO.Compression.ZipArchive(fs, System.IO.Compression.ZipArchiveMode.Create)
                    Using entry = archive.CreateEntry(Path.GetFileName(source)).Open(), input = File.OpenRead(source)
                        input.CopyTo(entry)
                    End Using
                End Using
            End Using
        End Sub
    End Class

    Public Class SerializationHelper
        ''' <summary>XmlSerializer text of obj as type T, with a UTF-8 declaration.</summary>
        Public Shared Function XmlSerialize(Of T)(obj As T) As String
            Dim settings As New System.Xml.XmlWriterSettings With {.Indent = True, .Encoding = New System.Text.UTF8Encoding(False)}
            Using ms As New MemoryStream()
                Using w = System.Xml.XmlWriter.Create(ms, settings)
                    Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T))
                    serializer.Serialize(w, obj)
                End Using
                Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Function

        Public Shared Function XmlDeserialize(Of T)(content As String) As T
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T))
            Using reader As New StringReader(content)
                Return CType(serializer.Deserialize(reader), T)
            End Using
        End Function
    End Class
End Namespace
