' Stand-in for the outside library PlainLogger (plain file logging). Callers import the type
' PlainLogger.PlainLogger and use its Shared members unqualified.
Namespace PlainLogger
    Public Class PlainLogger
        Public Enum LOG_LEVEL
            DEBUG
            Info
            WARNING
            [Error]
            ERR
            ln_Info
            ln_Error
        End Enum

        Private Shared ReadOnly _lock As New Object()

        ''' <summary>Nothing is written while this is False.</summary>
        Public Shared Property Enabled As Boolean

        ''' <summary>The log file: next to the program (its name with .log), or in the temp folder.</summary>
        Public Shared Property FileName As String = DefaultFileName()

        Private Shared Function DefaultFileName() As String
            Dim entry = System.Reflection.Assembly.GetEntryAssembly()
            If entry Is Nothing Then Return Path.Combine(Path.GetTempPath(), "PlainLogger.log")
            Return Path.ChangeExtension(entry.Location, ".log")
        End Function

        Public Shared Sub Log(level As LOG_LEVEL, text As String)
            If Not Enabled Then Return
            SyncLock _lock
                File.AppendAllText(FileName, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}{3}", DateTime.Now, level, text, Environment.NewLine))
            End SyncLock
        End Sub

        Public Shared Sub Log(level As LOG_LEVEL, ex As Exception)
            Log(level, If(ex Is Nothing, String.Empty, ex.ToString()))
        End Sub
    End Class
End Namespace
