' Reads the "versione" app setting and, unless a debugger is attached, decodes it from Base64 and
' unprotects it with machine-scope DPAPI, returning the text. A failure while reading the setting
' gives an empty string, and a failure while decoding gives "<non valida>".
Imports System.Configuration
Imports System.Security.Cryptography

Public Class EnvironmentManager

    ''' <summary>
    ''' Unprotect succeeds only if these bytes equal the entropy used when the value was protected.
    ''' </summary>
    Private Shared Function GetEntropy() As Byte()
        'Entropia DPAPI (valore segnaposto)
        Return New Byte() {0, 0, 0, 0, 0, 0, 0, 0, 0}
    End Function

    Public Shared Function GetConfiguredVersion() As String

        Dim cx As String = String.Empty
        Try
            cx = ConfigurationManager.AppSettings.Get("versione")
        Catch ex As Exception
            cx = "<non valida>"
        End Try

        GetConfiguredVersion = String.Empty

        If cx = "<non valida>" Then
            Exit Function
        End If

        GetConfiguredVersion = cx

        Try
            ' With a debugger attached, the setting is returned as stored, without decoding.
            If Not Debugger.IsAttached Then
                Dim userData As Byte() = Convert.FromBase64String(cx)
                Dim deciphered As Byte() = ProtectedData.Unprotect(userData, _
                GetEntropy(), _
                DataProtectionScope.LocalMachine)
                Dim returnValue As String = System.Text.Encoding.Default.GetString(deciphered)
                GetConfiguredVersion = returnValue
            End If
        Catch ex As Exception
            ' A missing key, bad Base64 or a failed unprotect all end here.
            GetConfiguredVersion = "<non valida>"
        End Try


    End Function

        
End Class
