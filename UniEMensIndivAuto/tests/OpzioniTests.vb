''' <summary>
''' The run options of the job file's Ambiente section and of the settings: working
''' folder, output folders, messages, file log, proxy, profiling of the extended controls.
''' </summary>
Public Class OpzioniTests

    ''' <summary>Runs a trial job on Dati/CaratteristicheMancanti.xml with the given Ambiente options (and the given exe); returns the exit code.</summary>
    Private Shared Function Lavora(ByVal ambiente As String, ByRef job As String, ByRef output As String, Optional ByVal exe As String = Nothing) As Integer
        ' Puts protocol version 1.0 in front of the given options and runs a trial job with the
        ' mask *.xml, passing exe through to Esegui. It opens no StandIn, so callers wrap it
        ' themselves. Unlike the other classes, it adds no SeparaPercorsiOutput unless the options
        ' do.
        job = NuovoLavoro("<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia>" & ambiente, "<FileDaElaborare Modalita=""Prova""><MascheraFile>*.xml</MascheraFile></FileDaElaborare>", "CaratteristicheMancanti.xml")
        Return Esegui("""" & job & """", output, exe)
    End Function

    ''' <summary>
    ''' Messages are joined with line feeds so that one Matches pattern can span several of them, as
    ''' the profile block check does.
    ''' </summary>
    Private Shared Function Messaggi(ByVal letto As UniEMensIndivAutoInterface) As String
        Return String.Join(vbLf, letto.AreaMessaggi.Select(Function(m) m.Testo))
    End Function

    <Fact>
    Public Sub PercorsoFileTemporaneiSottocartellaRimossaEValoreDelChiamante()
        ' A fresh folder with a GUID name, so no earlier content can make the emptiness check pass
        ' or fail.
        Dim tmp As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(tmp)
        Dim job As String = Nothing, output As String = Nothing
        Using New StandIn()
            Assert.Equal(0, Lavora("<PercorsoFileTemporanei>" & tmp & "</PercorsoFileTemporanei><MessaggiVerbosi>SI</MessaggiVerbosi>", job, output))
        End Using
        Dim letto As UniEMensIndivAutoInterface = Rileggi(job)
        ' Verbose messages show the work files inside a GUID subfolder of tmp, for example <tmp>,
        ' a separator, 36 hex-and-dash characters, a separator, then
        ' CaratteristicheMancanti_TCTL.xml. The dots in the pattern match either kind of
        ' separator.
        Assert.Matches(Text.RegularExpressions.Regex.Escape(tmp) & ".[0-9a-f-]{36}.CaratteristicheMancanti_TCTL\.xml", Messaggi(letto))
        ' When the run ends, tmp is empty, so the GUID subfolder has been removed.
        Assert.Empty(Directory.GetFileSystemEntries(tmp))
        Assert.Equal(tmp, letto.Ambiente.PercorsoFileTemporanei)

        ' a folder under a file cannot be made, not even by root
        Dim nonScrivibile As String = Path.Combine(job, "sotto")
        ' The folder cannot be created under a file, so the run ends with exit code 2 and
        ' RitorniProgramma.Errori.
        Assert.Equal(2, Lavora("<PercorsoFileTemporanei>" & nonScrivibile & "</PercorsoFileTemporanei>", job, output))
        letto = Rileggi(job)
        Assert.Contains("Non è stato possibile creare la cartella per il percorso di lavoro", Messaggi(letto))
        Assert.Equal(RitorniProgramma.Errori, letto.Ambiente.RitornoProgramma)
        ' Even the path that failed is written back exactly as the caller gave it.
        Assert.Equal(nonScrivibile, letto.Ambiente.PercorsoFileTemporanei)
    End Sub

    <Fact>
    Public Sub PercorsoOutputSeparatoUnicoOCartellaElaborata()
        Dim radice As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim job As String = Nothing, output As String = Nothing
        Using New StandIn()
            ' Two runs with explicit output roots. SI puts the outputs in a subfolder per
            ' declaration, while NO writes them straight into the root.
            Lavora("<PercorsoOutput>" & Path.Combine(radice, "SI") & "</PercorsoOutput><SeparaPercorsiOutput>SI</SeparaPercorsiOutput>", job, output)
            Lavora("<PercorsoOutput>" & Path.Combine(radice, "NO") & "</PercorsoOutput><SeparaPercorsiOutput>NO</SeparaPercorsiOutput>", job, output)
            ' Without PercorsoOutput, the outputs go next to the job file, here directly because
            ' separation is off.
            Assert.Equal(0, Lavora("<SeparaPercorsiOutput>NO</SeparaPercorsiOutput>", job, output))
        End Using
        ' The SI root holds nothing but the declaration's subfolder.
        Assert.Equal({Path.Combine(radice, "SI", "CaratteristicheMancanti")}, Directory.GetFileSystemEntries(Path.Combine(radice, "SI")))
        Assert.True(File.Exists(Path.Combine(radice, "SI", "CaratteristicheMancanti", "CaratteristicheMancanti_CC_Distinta.html")))
        Assert.True(File.Exists(Path.Combine(radice, "NO", "CaratteristicheMancanti_CC_Distinta.html")))
        Assert.Empty(Directory.GetDirectories(Path.Combine(radice, "NO")))
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(job), "CaratteristicheMancanti_CC_Distinta.html")))
    End Sub

    <Fact>
    Public Sub MessaggiVerbosiEdEcoSuConsole()
        Dim job As String = Nothing, output As String = Nothing
        Using New StandIn()
            Lavora("<MessaggiVerbosi>SI</MessaggiVerbosi><EchoMessaggiSuConsole>SI</EchoMessaggiSuConsole>", job, output)
            Dim m As String = Messaggi(Rileggi(job))
            Assert.Contains("Download OK file ""XSLT\TCTL.xslt""", m)
            Assert.Contains("Chiamata a IntegritaControlli effettuata", m)
            ' With echo on, each message is also printed to the console after a "| " separator.
            Assert.Contains("| Chiamata a IntegritaControlli effettuata", output)
            Assert.Contains("| Applicazione terminata", output)

            ' With both options off, only the verbose-only messages disappear: the closing message
            ' stays in the job file, and the console gets none of it.
            Lavora("<MessaggiVerbosi>NO</MessaggiVerbosi><EchoMessaggiSuConsole>NO</EchoMessaggiSuConsole>", job, output)
            m = Messaggi(Rileggi(job))
            Assert.DoesNotContain("Download OK", m)
            Assert.DoesNotContain("Chiamata a IntegritaControlli", m)
            Assert.Contains("Applicazione terminata", m)
            Assert.DoesNotContain("Applicazione", output)
        End Using
    End Sub

    <Fact>
    Public Sub LoggingEnabledScriveIlLogEDiceDove()
        ' A copy of the program with LoggingEnabled set to 1 in its settings; the log sits next to
        ' it, with the same name and a .log extension.
        Dim exe As String = ProgrammaConImpostazioni("LoggingEnabled", "1")
        Dim log As String = Path.ChangeExtension(exe, ".log")
        Dim job As String = Nothing, output As String = Nothing
        Using New StandIn()
            Assert.Equal(0, Lavora("", job, output, exe))
        End Using
        Assert.Contains(String.Format("Il sottosistema di log su file è attivo su ""{0}""", log), Messaggi(Rileggi(job)))
        Dim righe As String = File.ReadAllText(log)
        ' The log holds a DEBUG line for the start of the run and mentions the declaration's own
        ' log file, CaratteristicheMancanti_Log.xml.
        Assert.Contains("[DEBUG] Inizio esecuzione applicazione versione 1.0.0", righe)
        Assert.Contains("CaratteristicheMancanti_Log.xml", righe)
    End Sub

    <Fact>
    Public Sub ProxyReteInutilizzabileDaAvvisoEIlLavoroProsegue()
        Dim job As String = Nothing, output As String = Nothing
        Using New StandIn()
            ' A Personalizzato proxy given only a port leads to an Attenzione message and exit
            ' code 1, while the declaration itself still ends OK.
            Assert.Equal(1, Lavora("<ProxyRete Modalita=""Personalizzato""><NumeroPorta>8080</NumeroPorta></ProxyRete>", job, output))
        End Using
        Dim letto As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Contains(letto.AreaMessaggi, Function(m) m.Gravita = GravitaMessaggio.Attenzione AndAlso m.Testo.Contains("Non è stato possibile impostare correttamente il proxy di rete"))
        Assert.Equal(RitorniProgramma.Avvisi, letto.Ambiente.RitornoProgramma)
        Assert.Equal(CodiciRitorno.OK, letto.EsitiElaborazione.Single().RC)
    End Sub

    <Fact>
    Public Sub ProfilazioneControlliEstesiNeiMessaggi()
        ' A copy of the program with ProfilazioneControlliEstesi set to 1.
        Dim exe As String = ProgrammaConImpostazioni("ProfilazioneControlliEstesi", "1")
        Dim job As String = Nothing, output As String = Nothing
        Using New StandIn()
            Assert.Equal(0, Lavora("<MessaggiVerbosi>SI</MessaggiVerbosi>", job, output, exe))
        End Using
        Dim m As String = Messaggi(Rileggi(job))
        ' Each profiled call reports Inizio, Fine and a whole number of milliseconds, and the
        ' notice that profiling is disabled is absent.
        Assert.Matches("Profile data:\s+Inizio=.*\s+Fine=.*\s+Durata\(ms\)=\d+", m)
        Assert.DoesNotContain("profilazione Controlli Estesi e' disabilitata", m)
    End Sub

End Class
