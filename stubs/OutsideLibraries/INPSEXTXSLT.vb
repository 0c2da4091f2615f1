' Stand-in for the outside library INPSEXTXSLT (the extended-controls engine): its set-up and
' tear-down calls and its profiler, as the program calls them around the extended-controls transform.
Namespace INPSEXTXSLT
    Public Class INPSextXSLT
        ''' <summary>Folder for the engine's own files (set by the program to its temporary folder).</summary>
        Public Shared Property PercorsoAlternativo As String

        Public Shared Sub ImpostaPercorsoAlternativo(path As String)
            PercorsoAlternativo = path
        End Sub
    End Class

    Public Class GestoreControlliNew
        ''' <summary>The working folder between Init and Term; Nothing outside them.</summary>
        Public Shared Property Cartella As String

        Public Shared Sub Init(path As String)
            Cartella = path
        End Sub

        Public Shared Sub Term()
            Cartella = Nothing
        End Sub
    End Class

    ''' <summary>Measures the time between Prof_Start and Prof_End.</summary>
    Public Class CodeProfiler
        Private Shared _start As DateTime
        Private Shared ReadOnly _watch As New Diagnostics.Stopwatch()

        Public Shared Sub Prof_Start()
            _start = DateTime.Now
            _watch.Restart()
        End Sub

        ''' <summary>Writes the measured time to a file (in the alternative folder, or the temp folder) and returns its path.</summary>
        Public Shared Function Prof_End() As String
            _watch.Stop()
            Dim folder = If(String.IsNullOrEmpty(INPSextXSLT.PercorsoAlternativo), Path.GetTempPath(), INPSextXSLT.PercorsoAlternativo)
            Dim profileFile = Path.Combine(folder, "CodeProfiler.txt")
            File.WriteAllText(profileFile, String.Format("Inizio={0:yyyy-MM-dd HH:mm:ss.fff}{1}Fine={2:yyyy-MM-dd HH:mm:ss.fff}{1}Durata(ms)={3}{1}",
                                                         _start, Environment.NewLine, DateTime.Now, _watch.ElapsedMilliseconds))
            Return profileFile
        End Function
    End Class
End Namespace
