''' <summary>
''' The job file tells, per declaration, how it ended (schema errors, warnings, forceable
''' and blocking errors of the extended controls, application errors) and which files of the folder
''' were taken.
''' </summary>
Public Class EsitiTests

    ''' <summary>
    ''' Every job in this class uses this Ambiente fragment: protocol version 1.0 with
    ''' SeparaPercorsiOutput set to SI. The checks below depend on it, because they look for each
    ''' declaration's outputs in a subfolder named after it, for example SoloAvvisi.xml gives
    ''' SoloAvvisi.
    ''' </summary>
    Private Const Ambiente As String = "<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia><SeparaPercorsiOutput>SI</SeparaPercorsiOutput>"

    ''' <summary>
    ''' Runs the job once inside a StandIn scope and requires exit code 0. It then returns the job
    ''' file read back, so the tests assert on what the run wrote into it. A run that ends with any
    ''' other code fails here, before any outcome is inspected.
    ''' </summary>
    Private Shared Function Lancia(ByVal job As String) As UniEMensIndivAutoInterface
        Dim output As String = Nothing
        Using New StandIn()
            Assert.Equal(0, Esegui("""" & job & """", output))
        End Using
        Return Rileggi(job)
    End Function

    <Fact>
    Public Sub DichiarazioniFuoriSchemaONonBenFormate()
        ' One trial job holds two declarations. FuoriSchema.xml parses but breaks the schema, and
        ' NonBenFormato.xml is not well-formed XML. Each one must get its own outcome and its own
        ' counter in Riepilogo.
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Prova""/>", "FuoriSchema.xml", "NonBenFormato.xml")
        Dim xi As UniEMensIndivAutoInterface = Lancia(job)
        ' The message texts are flattened once so that several Contains checks can scan them.
        Dim messaggi As String() = xi.AreaMessaggi.Select(Function(m) m.Testo).ToArray()

        Dim fuori As EsitoElaborazione = xi.EsitiElaborazione.Single(Function(e) e.NomeFile = "FuoriSchema.xml")
        Assert.Equal(CodiciRitorno.ErroriBloccanti, fuori.RC)
        Assert.Equal(2, fuori.ErroriValidazione.Errori.Count)
        ' The two schema errors are expected in this order: first the one quoting 'PP', then the
        ' one quoting '123456789'.
        Assert.Contains("'PP'", fuori.ErroriValidazione.Errori(0).ErroreValidazione)
        Assert.Contains("'123456789'", fuori.ErroriValidazione.Errori(1).ErroreValidazione)
        For Each e As LogValErrore In fuori.ErroriValidazione.Errori
            ' riga and pos are held as strings, so CInt turns them into numbers, and both must be
            ' at least 1.
            Assert.True(CInt(e.riga) > 0 AndAlso CInt(e.pos) > 0)
            ' Every schema error must also appear as a message in the form Riga=.. Colonna=..
            ' Errore="..". For example, an error recorded at riga 12, pos 5 must show up as
            ' Riga=12 Colonna=5 Errore="<its text>".
            Assert.Contains(messaggi, Function(t) t.Contains(String.Format("Riga={0} Colonna={1} Errore=""{2}""", e.riga, e.pos, e.ErroreValidazione)))
        Next
        ' The one invalid file is counted twice: once as not valid and once as a file with
        ' blocking errors.
        Assert.Equal(1, xi.Riepilogo.FlussiNonValidi)
        Assert.Equal(1, xi.Riepilogo.FlussiConErroriBloccanti)

        ' A file that is not well-formed ends as an application error rather than a blocking one,
        ' and it has its own counter.
        Assert.Equal(CodiciRitorno.ErroriApplicativi, xi.EsitiElaborazione.Single(Function(e) e.NomeFile = "NonBenFormato.xml").RC)
        Assert.Contains(messaggi, Function(t) t.Contains("NonBenFormato.xml non sembra essere in formato XML valido"))
        Assert.Equal(1, xi.Riepilogo.FlussiConErroriApplicativi)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub GravitaDeiControlliEstesi()
        ' An Esecuzione job with one declaration for each gravity of the extended controls: 1 for
        ' warnings, 2 for forceable errors, 3 for blocking errors.
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Esecuzione""/>", "SoloAvvisi.xml", "Forzatura.xml", "ErroreBloccante.xml")
        Dim cartella As String = Path.GetDirectoryName(job)
        Dim xi As UniEMensIndivAutoInterface = Lancia(job)

        ' Gravita 1: warnings, processed as an OK file (receipt, checked file, Distinta).
        Dim avvisi As EsitoElaborazione = xi.EsitiElaborazione.Single(Function(e) e.NomeFile = "SoloAvvisi.xml")
        ' Its code is Avvisi, not OK, yet the file still goes on to produce its .UniEM.
        Assert.Equal(CodiciRitorno.Avvisi, avvisi.RC)
        Assert.True(File.Exists(avvisi.FileUniEM))
        ' A file with only warnings gets the receipt copy, the checked file _CC.xml.txt and the
        ' Distinta html, all in its own subfolder.
        Assert.Single(Directory.GetFiles(Path.Combine(cartella, "SoloAvvisi"), "SoloAvvisi_RicevutaOK_*.xml.txt"))
        Assert.True(File.Exists(Path.Combine(cartella, "SoloAvvisi", "SoloAvvisi_CC.xml.txt")))
        Assert.True(File.Exists(Path.Combine(cartella, "SoloAvvisi", "SoloAvvisi_CC_Distinta.html")))
        Assert.Equal(1, xi.Riepilogo.FlussiElaboratiCorrettamente)

        ' Gravita 2: forceable, the error with its keys goes into the job file.
        Dim forzabile As EsitoElaborazione = xi.EsitiElaborazione.Single(Function(e) e.NomeFile = "Forzatura.xml")
        Assert.Equal(CodiciRitorno.ErroriForzabili, forzabile.RC)
        ' The forceable file carries exactly one extended-control error, and its gravita is kept
        ' as the string "2".
        Dim errore As LogValErrore = Assert.Single(forzabile.EsitoControlliEstesi.Errori)
        Assert.Equal("2", errore.gravita)
        ' Each key pairs a name, held in valore, with a value, held in Value, for example "Cod.
        ' Errore" with E002. Richiedi in ForzaturaTests copies these errors into the forcing
        ' request.
        Assert.Contains(errore.Chiavi, Function(c) c.valore = "Cod. Errore" AndAlso c.Value = "E002")
        Assert.Contains(errore.Chiavi, Function(c) c.valore = "CFLavoratore" AndAlso c.Value = "BNCLGU85M10F205Z")
        Assert.Equal(1, xi.Riepilogo.FlussiConErroriForzabili)

        ' Gravita 3: blocking.
        Dim bloccante As EsitoElaborazione = xi.EsitiElaborazione.Single(Function(e) e.NomeFile = "ErroreBloccante.xml")
        Assert.Equal(CodiciRitorno.ErroriBloccanti, bloccante.RC)
        ' The single blocking error is identified by its iderr, E001.
        Assert.Equal("E001", Assert.Single(bloccante.EsitoControlliEstesi.Errori).iderr)
        Assert.Equal(1, xi.Riepilogo.FlussiConErroriBloccanti)

        ' Neither the forceable nor the blocking outcome produces anything to transmit. FileUniEM
        ' is the empty string, and the subfolder holds no .UniEM, no receipt, no .xml.txt and no
        ' Distinta file.
        For Each esito As EsitoElaborazione In {forzabile, bloccante}
            Assert.Equal(String.Empty, esito.FileUniEM)
            ' Each subfolder is named after the declaration without its extension, for example
            ' Forzatura.xml gives Forzatura.
            Dim nomi As String() = Directory.GetFiles(Path.Combine(cartella, Path.GetFileNameWithoutExtension(esito.NomeFile))).Select(Function(f) Path.GetFileName(f)).ToArray()
            Assert.DoesNotContain(nomi, Function(n) n.EndsWith(".UniEM") OrElse n.Contains("Ricevuta") OrElse n.EndsWith(".xml.txt") OrElse n.EndsWith("_Distinta.html"))
        Next
        Directory.Delete(cartella, True)
    End Sub

    <Fact>
    Public Sub SelezioneDeiFileDellaCartellaDelFileDiLavoro()
        ' The empty Percorso makes the run read the job file's own folder. The mask *.xml* also
        ' matches names such as Nota.xml.bak, and Eccezioni lists a.xml and B.XML separated by
        ' "|".
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Prova""><Percorso></Percorso><MascheraFile>*.xml*</MascheraFile><Eccezioni>a.xml|B.XML</Eccezioni></FileDaElaborare>", "CaratteristicheMancanti.xml")
        Dim cartella As String = Path.GetDirectoryName(job)
        ' A.xml and b.xml differ only in case from the two exceptions. Nota.xml.bak matches the
        ' mask but not the .xml extension, and Altro.txt matches nothing.
        For Each nome As String In {"A.xml", "b.xml", "Nota.xml.bak", "Altro.txt"}
            File.WriteAllText(Path.Combine(cartella, nome), "x")
        Next
        Dim xi As UniEMensIndivAutoInterface = Lancia(job)
        Dim messaggi As String() = xi.AreaMessaggi.Select(Function(m) m.Testo).ToArray()

        Assert.Equal("CaratteristicheMancanti.xml", Assert.Single(xi.EsitiElaborazione).NomeFile)
        Assert.Equal(4, xi.Riepilogo.FlussiDaElaborare)
        Assert.Equal(1, xi.Riepilogo.FlussiElaborati)
        ' FlussiEsclusi equals the two files rejected as exceptions.
        Assert.Equal(2, xi.Riepilogo.FlussiEsclusi)
        For Each nome As String In {"A.xml", "b.xml"}
            ' Exceptions match regardless of case: a.xml rejects A.xml and B.XML rejects b.xml.
            ' The message quotes the full path and the folder.
            Assert.Contains(messaggi, Function(t) t.Contains(Path.Combine(cartella, nome) & ", presente nel percorso di elaborazione " & cartella & ", è stato scartato in quanto specificato nelle Eccezioni"))
        Next
        ' The extension check is stricter than the mask, so Nota.xml.bak passes *.xml* but is
        ' rejected for not ending in ".xml".
        Assert.Contains(messaggi, Function(t) t.Contains("Nota.xml.bak, presente nel percorso di elaborazione " & cartella & ", è stato scartato in quanto la sua estensione non è "".xml"""))
        ' A file that fails the mask is skipped silently.
        Assert.DoesNotContain(messaggi, Function(t) t.Contains("Altro.txt"))
        ' The empty Percorso element is not written back into the job file.
        Assert.DoesNotContain("<Percorso>", File.ReadAllText(job))

        ' a folder that does not exist: errors, and the outcome is still written back
        Dim assente As String = Path.Combine(cartella, "assente")
        job = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Prova""><Percorso>" & assente & "</Percorso></FileDaElaborare>")
        Dim output As String = Nothing
        Using New StandIn()
            ' This run must end with exit code 2, which is why Lancia, requiring 0, is not used
            ' here.
            Assert.Equal(2, Esegui("""" & job & """", output))
        End Using
        ' Even on this failure the job file is written back, with an Errore message that quotes
        ' the <Percorso> node and the missing path.
        Assert.Contains(Rileggi(job).AreaMessaggi, Function(m) m.Gravita = GravitaMessaggio.Errore AndAlso m.Testo.Contains("nodo <Percorso> (" & assente & ")"))
        Directory.Delete(Path.GetDirectoryName(job), True)
        ' The second job lives in a folder of its own, so the first job's folder must be removed
        ' separately.
        Directory.Delete(cartella, True)
    End Sub

End Class
