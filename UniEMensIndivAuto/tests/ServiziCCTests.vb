''' <summary>
''' The contribution data of the other services (sport and entertainment positions,
''' agricultural positions asked in pages, public-administration positions through the Oracle
''' lookup or the registry check, the SQL source when DB2 is unavailable) are fetched, merged into
''' the declaration, exported, and their failures are reported.
''' </summary>
Public Class ServiziCCTests

    ''' <summary>
    ''' Same as the other classes, plus MessaggiVerbosi set to SI, so the job file also collects the
    ''' detailed messages checked below.
    ''' </summary>
    Private Const Ambiente As String = "<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia><SeparaPercorsiOutput>SI</SeparaPercorsiOutput><MessaggiVerbosi>SI</MessaggiVerbosi>"
    Private Const Prova As String = "<FileDaElaborare Modalita=""Prova""/>"

    ''' <summary>
    ''' Opens a StandIn, optionally on a given collection folder. It calls Esecuzione.Esegui with
    ''' the qualifier because an unqualified Esegui would resolve to this method and recurse.
    ''' </summary>
    Private Shared Function Esegui(ByVal job As String, Optional ByVal collezioni As String = Nothing) As Integer
        Dim output As String = Nothing
        Using New StandIn(collezioni)
            Return Esecuzione.Esegui("""" & job & """", output)
        End Using
    End Function

    ''' <summary>
    ''' Builds a path in the job's folder, which holds both the copied declaration and its output
    ''' subfolder.
    ''' </summary>
    Private Shared Function Uscita(ByVal job As String, ByVal nome As String) As String
        Return Path.Combine(Path.GetDirectoryName(job), nome)
    End Function

    <Fact>
    Public Sub PosSportSpetSenzaDenominazioneRecuperateUniteEdEsportate()
        Dim job As String = NuovoLavoro(Ambiente, Prova, "PosSportSpet.xml")

        Assert.Equal(0, Esegui(job))

        Assert.Equal(CodiciRitorno.OK, Assert.Single(Rileggi(job).EsitiElaborazione).RC)
        ' The Denominazione, absent from the input, is found in the CCEnpals checked file, in the
        ' CSV export and in the HTML table.
        Assert.Contains("<Denominazione>Teatro Stabile Esempio</Denominazione>", File.ReadAllText(Uscita(job, "PosSportSpet/PosSportSpet_CCEnpals.xml.txt")))
        Assert.Contains("Teatro Stabile Esempio", File.ReadAllText(Uscita(job, "PosSportSpet/PosSportSpet_CCExport_PosSportSpett.csv")))
        Assert.Contains("<td>Teatro Stabile Esempio</td>", File.ReadAllText(Uscita(job, "PosSportSpet/PosSportSpet_CCExport_PosSportSpett.html")))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub PosAgriChiestiAPagineEDataPrelievoNellaRicevuta()
        ' An Esecuzione job, so a receipt is written and its DataPrelievoCarContr can be checked.
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Esecuzione""/>", "PosAgri.xml")
        Dim dichiarazione As String = Uscita(job, "PosAgri.xml")
        Dim doc As XDocument = XDocument.Load(dichiarazione)
        ' Adds 304 positions, 40000002 through 40000305 inclusive. The count of 305 asserted below
        ' implies the input already held one.
        For cida As Integer = 40000002 To 40000305
            doc.Root.Element("Azienda").Add(<PosAgri><CIDA><%= cida %></CIDA></PosAgri>)
        Next
        doc.Save(dichiarazione)
        ' Subtracting one second leaves slack at the lower bound of the receipt-date check.
        Dim inizio As Date = Date.Now.AddSeconds(-1)

        Assert.Equal(0, Esegui(job))

        Dim fine As Date = Date.Now
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Equal(CodiciRitorno.OK, Assert.Single(xi.EsitiElaborazione).RC)
        ' With 100 positions per group, 305 positions give the groups 100, 100, 100 and 5, so
        ' group #4 holds 5 elements.
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Testo.EndsWith("Paginazione: gruppo chiamate #1 (100 elementi) a CarContrPosDMAG (WCF)"))
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Testo.EndsWith("Paginazione: gruppo chiamate #4 (5 elementi) a CarContrPosDMAG (WCF)"))
        Dim controllato As XDocument = XDocument.Load(Uscita(job, "PosAgri/PosAgri_CCDMAG.xml.txt"))
        ' Each of the 305 positions receives the same CodiceISTATAzienda, 058091.
        Assert.Equal(305, controllato...<PosAgri>.Count(Function(p) p.<CarContrPosAgri>.<CodiceISTATAzienda>.Value = "058091"))
        ' The CSV has 306 lines, one more than the 305 positions.
        Assert.Equal(306, File.ReadAllLines(Uscita(job, "PosAgri/PosAgri_CCExport_PosDMAG.csv")).Length)
        Assert.True(File.Exists(Uscita(job, "PosAgri/PosAgri_CCExport_PosDMAG.html")))
        Dim ricevuta As XElement = XDocument.Load(Assert.Single(Directory.GetFiles(Uscita(job, "PosAgri"), "PosAgri_RicevutaOK_*.xml.txt"))).Root
        ' The fetch date on the receipt must fall between the run's start and end.
        Assert.InRange(Date.Parse(ricevuta.@DataPrelievoCarContr), inizio, fine)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub ListaPosPAUnitaConOracleOVerificataSenza()
        ' A private copy of the collections, so the edit below touches only this test's runs and
        ' can be deleted afterwards.
        Dim collezioni As String = CopiaCollezioni()
        Dim interrogazione As String = Path.Combine(collezioni, "Controlli", "XML", "InterrogazioneCC.xml")
        ' Includes the trailing "<" so that only the exact element value False is turned into
        ' True.
        File.WriteAllText(interrogazione, File.ReadAllText(interrogazione).Replace("<WS_PosPA_Oracle>False<", "<WS_PosPA_Oracle>True<"))
        Dim oracle As String = NuovoLavoro(Ambiente, Prova, "ListaPosPA.xml")
        Dim verifica As String = NuovoLavoro(Ambiente, Prova, "ListaPosPANonAttiva.xml")

        ' Only the Oracle job uses the edited copy; the verifica job runs on the default
        ' collections.
        Assert.Equal(0, Esegui(oracle, collezioni))
        Assert.Equal(0, Esegui(verifica))

        Assert.Equal(CodiciRitorno.OK, Assert.Single(Rileggi(oracle).EsitiElaborazione).RC)
        Assert.Contains("<Denominazione>Comune di Esempio - Sede</Denominazione>", File.ReadAllText(Uscita(oracle, "ListaPosPA/ListaPosPA_CCPosPA.xml.txt")))
        Dim esito As EsitoElaborazione = Assert.Single(Rileggi(verifica).EsitiElaborazione)
        Assert.Equal(CodiciRitorno.ErroriBloccanti, esito.RC)
        ' The registry check rejects position 00002 as "Posizione non attiva nel periodo", which
        ' makes the declaration blocking.
        Dim riga As RigaErrore = Assert.Single(esito.ErroriVerificaAnagraficaExINPDAP)
        Assert.Equal("00002", riga.PRGAZIENDA_DICH)
        Assert.Equal("Posizione non attiva nel periodo", riga.MotivoErrore)
        Directory.Delete(collezioni, True)
        Directory.Delete(Path.GetDirectoryName(oracle), True)
        Directory.Delete(Path.GetDirectoryName(verifica), True)
    End Sub

    <Fact>
    Public Sub DB2NonDisponibileSiChiedeAllaFonteSQL()
        Dim job As String = NuovoLavoro(Ambiente, Prova, "DB2NonDisponibile.xml")

        Assert.Equal(0, Esegui(job))

        Assert.Equal(CodiciRitorno.OK, Assert.Single(Rileggi(job).EsitiElaborazione).RC)
        ' CSC 70501 reaches the checked file even though DB2 is unavailable, because the SQL
        ' source answers instead.
        Assert.Contains("<CSC>70501</CSC>", File.ReadAllText(Uscita(job, "DB2NonDisponibile/DB2NonDisponibile_CC.xml.txt")))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub PosAgriSenzaRispostaErroreApplicativoEPoiIlFileSeguente()
        Dim job As String = NuovoLavoro(Ambiente, Prova, "PosAgriNonDisponibile.xml", "PosAgri.xml")

        ' A service with no answer makes the whole run end with exit code 2.
        Assert.Equal(2, Esegui(job))

        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Equal(1, xi.Riepilogo.FlussiConErroriApplicativi)
        ' The Errore message is tied to the failing file's name and names the contribution-data
        ' fetch as the step that failed.
        Assert.Contains(xi.AreaMessaggi, Function(m) m.NomeFile = "PosAgriNonDisponibile.xml" AndAlso m.Gravita = GravitaMessaggio.Errore AndAlso
                            m.Testo.Contains("errore non previsto durante l'elaborazione del file") AndAlso m.Testo.Contains("recupero delle Caratteristiche Contributive"))
        ' The failed file leaves no EsitoElaborazione entry of its own and is only counted in
        ' Riepilogo, while the following file is still processed and ends OK.
        Dim seguente As EsitoElaborazione = Assert.Single(xi.EsitiElaborazione)
        Assert.Equal("PosAgri.xml", seguente.NomeFile)
        Assert.Equal(CodiciRitorno.OK, seguente.RC)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

End Class
