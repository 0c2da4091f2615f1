''' <summary>
''' The program starts from the command line, shows its help, rejects wrong arguments and
''' checks the job file against the interface schema and the protocol version before any work.
''' </summary>
Public Class AvvioTests

    <Fact>
    Public Sub SenzaArgomentiMostraLHelpConLeVersioni()
        Dim output As String = Nothing
        Assert.Equal(0, Esegui("", output))
        Assert.Contains("Versione protocollo: 1.0" & Environment.NewLine, output)
        ' The prefix "Versione software: " is 19 characters long, so Substring(19) keeps only the
        ' version text. Single fails the test if the help prints that line zero times or more than
        ' once.
        Dim versione As String = output.Split({Environment.NewLine}, StringSplitOptions.None).Single(Function(r) r.StartsWith("Versione software: ")).Substring(19)
        Assert.NotEqual("", versione)
        Assert.NotEqual("<non valida>", versione)
    End Sub

    <Fact>
    Public Sub ArgomentiErratiOFileAssenteDanno4()
        Dim output As String = Nothing
        ' Two arguments are rejected before any file is looked at.
        Assert.Equal(4, Esegui("a.xml b.xml", output))
        Assert.Contains("il programma accetta un unico parametro", output)
        ' A fresh GUID under the temp folder names a file that cannot exist. The quotes keep the
        ' path a single argument even when the temp path has spaces.
        Assert.Equal(4, Esegui("""" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml") & """", output))
        Assert.Contains("il file specificato non è stato trovato", output)
    End Sub

    <Fact>
    Public Sub FileDiLavoroFuoriSchemaDa3ESostituisceIlLog()
        ' The element Sconosciuto is not in the interface schema, so validation of the job file
        ' fails. The empty second argument leaves out the FileDaElaborare element.
        Dim percorso As String = NuovoLavoro("<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia><Sconosciuto>x</Sconosciuto>", "")
        Dim contenuto As String = File.ReadAllText(percorso)
        Dim log As String = Path.Combine(Path.GetDirectoryName(percorso), "job_ErroriValidazioneInterfaccia.log")
        ' Seeding the log with text from an earlier run lets the check on "precedente" prove that
        ' the log is overwritten rather than appended to.
        File.WriteAllText(log, "errori di una esecuzione precedente")
        Dim output As String = Nothing

        Assert.Equal(3, Esegui("""" & percorso & """", output))
        Dim errori As String = File.ReadAllText(log)
        Assert.Contains(" - ERR - ", errori)
        Assert.Contains("Sconosciuto", errori)
        Assert.DoesNotContain("precedente", errori)
        ' On a schema failure the job file must be left byte for byte as written, so the run
        ' writes no results back into it.
        Assert.Equal(contenuto, File.ReadAllText(percorso))
        Directory.Delete(Path.GetDirectoryName(percorso), True)
    End Sub

    <Fact>
    Public Sub VersioneProtocolloDiversaDa3SenzaToccareIlFile()
        ' 9.9 passes the schema but differs from the protocol version 1.0 that the help prints.
        Dim percorso As String = NuovoLavoro("<VersioneProtocolloInterfaccia>9.9</VersioneProtocolloInterfaccia>", "")
        Dim contenuto As String = File.ReadAllText(percorso)
        Dim output As String = Nothing

        Assert.Equal(3, Esegui("""" & percorso & """", output))
        Assert.Contains("(9.9) differisce da quella corrente (1.0)", output)
        Assert.Equal(contenuto, File.ReadAllText(percorso))
        Directory.Delete(Path.GetDirectoryName(percorso), True)
    End Sub

End Class
