''' <summary>
''' The client certificate the service calls present: the one of the current user's personal store
''' whose thumbprint is in the setting CertificatoClient_Thumbprint. Nothing when the setting is
''' empty or the certificate is not there: the call then goes without a certificate.
''' </summary>
Public Class ResponseCert

    Public Function Response() As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim thumbprint As String = System.Configuration.ConfigurationManager.AppSettings.Get("CertificatoClient_Thumbprint")
        If String.IsNullOrEmpty(thumbprint) Then Return Nothing

        Dim store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
        Try
            Dim trovati As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = store.Certificates.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint, thumbprint, False)
            Return If(trovati.Count > 0, trovati(0), Nothing)
        Finally
            store.Close()
        End Try
    End Function

End Class
