' Stands in for the vendor's file server of the control collections: serves by GET the files of
' the collections folder (Controlli/Index.xml, Controlli/XML/..., ControlliEMens/...), 404 for
' anything missing or outside the folder.
Public Class ServerControlli

    Private ReadOnly _cartella As String
    Private ReadOnly _listener As New HttpListener()

    Public Sub New(ByVal cartella As String, ByVal porta As Integer)
        _cartella = cartella.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        _listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", porta))
        _listener.Start()
        Dim t As New Threading.Thread(AddressOf Servi)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Servi()
        Do
            Dim ctx As HttpListenerContext = _listener.GetContext()
            Try
                Dim percorso As String = Path.GetFullPath(Path.Combine(_cartella, Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath).TrimStart("/"c)))
                If ctx.Request.HttpMethod = "GET" AndAlso percorso.StartsWith(_cartella) AndAlso IO.File.Exists(percorso) Then
                    Dim dati As Byte() = IO.File.ReadAllBytes(percorso)
                    ctx.Response.ContentType = "application/octet-stream"
                    ctx.Response.ContentLength64 = dati.Length
                    ctx.Response.OutputStream.Write(dati, 0, dati.Length)
                Else
                    ctx.Response.StatusCode = 404
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            Finally
                ctx.Response.Close()
            End Try
        Loop
    End Sub

End Class
