''' <summary>
''' A declaration is checked end to end with the collections downloaded from the vendor's
''' server and the contribution data of the agency's service; the run stops when the software
''' version or the integrity of the collections is not confirmed.
''' </summary>
Public Class ControlliTests

    ''' <summary>
    ''' This is the Ambiente content that every test of this class puts in its job file: only the
    ''' protocol version, so each test adds its own settings after it.
    ''' </summary>
    Private Const Ambiente As String = "<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia>"
    ''' <summary>
    ''' Prova mode checks the declaration without building the file to transmit.
    ''' </summary>
    Private Const Prova As String = "<FileDaElaborare Modalita=""Prova""/>"

    <Fact>
    Public Sub CaratteristicheMancantiRecuperateEFileDiUscitaScritti()
        Dim temporanei As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(temporanei)
        ' With SeparaPercorsiOutput set to SI, the outputs go in a subfolder named after the
        ' declaration, which is the uscita folder below.
        Dim job As String = NuovoLavoro(Ambiente & "<PercorsoFileTemporanei>" & temporanei & "</PercorsoFileTemporanei><SeparaPercorsiOutput>SI</SeparaPercorsiOutput>", Prova, "CaratteristicheMancanti.xml")
        Dim uscita As String = Path.Combine(Path.GetDirectoryName(job), "CaratteristicheMancanti")
        Dim output As String = Nothing

        Using New StandIn()
            Assert.Equal(0, Esegui("""" & job & """", output))
        End Using

        ' The run writes its outcomes back into the job file, so all later checks read that file
        ' rather than the console output.
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Dim esito As EsitoElaborazione = Assert.Single(xi.EsitiElaborazione)
        Assert.Equal(CodiciRitorno.OK, esito.RC)
        Assert.Equal("UE2024.01", esito.VersCtrl)
        Dim controllato As String = File.ReadAllText(Path.Combine(uscita, "CaratteristicheMancanti_CC.xml.txt"))
        ' Both CSC codes appear in the checked copy, showing that the missing contribution
        ' characteristics were filled in.
        Assert.Contains("<CSC>10101</CSC>", controllato)
        Assert.Contains("<CSC>11801</CSC>", controllato)
        For Each nome As String In {"CaratteristicheMancanti_CC_Distinta.html", "openf.gif", "closef.gif", "CaratteristicheMancanti_CCExport_PosContributiva.csv", "CaratteristicheMancanti_CCExport_PosContributiva.html"}
            Assert.True(File.Exists(Path.Combine(uscita, nome)), nome)
        Next
        ' The one declaration is counted once as to process, once as processed and once as
        ' correct.
        Assert.Equal(1, xi.Riepilogo.FlussiDaElaborare)
        Assert.Equal(1, xi.Riepilogo.FlussiElaborati)
        Assert.Equal(1, xi.Riepilogo.FlussiElaboratiCorrettamente)
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Testo.EndsWith("Applicazione terminata"))
        Assert.Equal(RitorniProgramma.OK, xi.Ambiente.RitornoProgramma)
        Assert.Empty(Directory.GetFileSystemEntries(temporanei))
        Directory.Delete(temporanei)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub VersioneSoftwareDiversaDaQuellaDelServerFermaLElaborazione()
        Dim collezioni As String = CopiaCollezioni()
        Dim indice As String = Path.Combine(collezioni, "Controlli", "Index.xml")
        File.WriteAllText(indice, File.ReadAllText(indice).Replace("<VersSFTW>1.0.0</VersSFTW>", "<VersSFTW>9.9.9</VersSFTW>"))
        Dim job As String = NuovoLavoro(Ambiente, Prova, "CaratteristicheMancanti.xml")
        Dim output As String = Nothing

        Using New StandIn(collezioni)
            ' Exit code 2 is the failure code that every test of this class except the first
            ' expects.
            Assert.Equal(2, Esegui("""" & job & """", output))
        End Using

        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Gravita = GravitaMessaggio.Errore AndAlso m.Testo.Contains("La versione del software in uso (1.0.0) non corrisponde all'ultima rilasciata da LANDERIO (9.9.9)"))
        Assert.Equal(RitorniProgramma.Errori, xi.Ambiente.RitornoProgramma)
        ' The run stops before any declaration is processed: there is no outcome, no processed
        ' count and no output folder.
        Assert.Empty(xi.EsitiElaborazione)
        Assert.Equal(0, xi.Riepilogo.FlussiElaborati)
        Assert.False(Directory.Exists(Path.Combine(Path.GetDirectoryName(job), "CaratteristicheMancanti")))
        Directory.Delete(collezioni, True)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub CollezioneAlterataDopoLaPubblicazioneRifiutata()
        Dim collezioni As String = CopiaCollezioni()
        Dim job As String = NuovoLavoro(Ambiente, Prova, "CaratteristicheMancanti.xml")
        Dim output As String = Nothing

        Using New StandIn(collezioni)
            File.AppendAllText(Path.Combine(collezioni, "Controlli", "XSLT", "ControlliEstesi.xslt"), "<!-- alterato -->")
            Assert.Equal(2, Esegui("""" & job & """", output))
        End Using

        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        ' Unlike the version case, here the declaration is processed and gets its own outcome,
        ' with ErroriApplicativi.
        Dim esito As EsitoElaborazione = Assert.Single(xi.EsitiElaborazione)
        Assert.Equal(CodiciRitorno.ErroriApplicativi, esito.RC)
        Dim messaggi As String() = xi.AreaMessaggi.Select(Function(m) m.Testo).ToArray()
        Assert.Contains(messaggi, Function(t) t.EndsWith("La verifica di integrità dei Controlli non è andata a buon fine: l'elaborazione del file non può continuare."))
        ' The integrity message names the altered file.
        Assert.Contains(messaggi, Function(t) t.Contains("NON verificata -- Integrità non verificata: hash del file") AndAlso t.Contains("ControlliEstesi.xslt"))
        Assert.Equal(RitorniProgramma.Errori, xi.Ambiente.RitornoProgramma)
        Directory.Delete(collezioni, True)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub ServizioDiIntegritaNonRaggiungibileErroreDiConnessione()
        ' a copy of the program whose integrity service has nobody listening: every call, direct and without proxy, fails
        Dim exe As String = ProgrammaConImpostazioni("LoggingEnabled", "0")
        File.WriteAllText(exe & ".config", File.ReadAllText(exe & ".config").Replace("_DC"" address=""http://127.0.0.1:8086/", "_DC"" address=""http://127.0.0.1:8087/"))
        Dim job As String = NuovoLavoro(Ambiente, Prova, "CaratteristicheMancanti.xml")
        Dim output As String = Nothing

        Using New StandIn()
            Assert.Equal(2, Esegui("""" & job & """", output, exe))
        End Using

        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        ' The failed connection is counted against the declaration as an application error.
        Assert.Equal(1, xi.Riepilogo.FlussiConErroriApplicativi)
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Gravita = GravitaMessaggio.Errore AndAlso m.Testo.Contains("/VerificaIntegritaControlliWCF -- "))
        Directory.Delete(Path.GetDirectoryName(exe), True)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

End Class
