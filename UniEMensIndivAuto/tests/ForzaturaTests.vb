''' <summary>
''' A declaration that ended ErroriForzabili is forced on a second run of the same job file,
''' whose ForzaturaElaborazioni the caller fills with the first run's outcome.
''' </summary>
Public Class ForzaturaTests

    ''' <summary>
    ''' Every job in this class uses this Ambiente fragment: protocol version 1.0 with separate
    ''' output folders, so outputs land in a subfolder named after the declaration.
    ''' </summary>
    Private Const Ambiente As String = "<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia><SeparaPercorsiOutput>SI</SeparaPercorsiOutput>"

    ''' <summary>
    ''' Unlike the Lancia of the other classes, this one returns the exit code instead of asserting
    ''' it. A run with a refused request ends with 1, so each test checks the code itself.
    ''' </summary>
    Private Shared Function Lancia(ByVal job As String) As Integer
        Dim output As String = Nothing
        Using New StandIn()
            Return Esegui("""" & job & """", output)
        End Using
    End Function

    ''' <summary>What the caller does: copies the written-back outcome (first errori errors) into a request for the file.</summary>
    Private Shared Sub Richiedi(ByVal job As String, Optional ByVal versCtrl As String = Nothing, Optional ByVal errori As Integer = Integer.MaxValue)
        ' Plays the caller between two runs. It reads the job back, takes the last outcome, which
        ' must be ErroriForzabili, and appends a Forzatura built from it: the file name, the
        ' controls version and the extended-control errors. It then stores the job file.
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        ' Last() is used so that the newest outcome is taken when the written-back list holds more
        ' than one.
        Dim esito As EsitoElaborazione = xi.EsitiElaborazione.Last()
        Assert.Equal(CodiciRitorno.ErroriForzabili, esito.RC)
        Dim esitoControlli As LogVal = esito.EsitoControlliEstesi
        ' Take(errori) trims the copied errors. The default, Integer.MaxValue, keeps them all,
        ' while 1 keeps only the first; for example, it drops the second of ForzaturaDoppia's
        ' errors.
        esitoControlli.Errori = esitoControlli.Errori.Take(errori).ToList()
        ' A versCtrl that is passed in replaces the version recorded by the first run, which is
        ' how a changed controls version is set up.
        xi.ForzaturaElaborazioni.Add(New Forzatura With {.NomeFile = esito.NomeFile, .VersCtrlPrimaEsecuzione = If(versCtrl, esito.VersCtrl), .EsitoControlliEstesi = esitoControlli})
        ' The request is stored in the job file so that the next run reads it.
        UniEMensIndivAutoInterface.Store(job, xi)
    End Sub

    Private Shared Function Messaggio(ByVal xi As UniEMensIndivAutoInterface, ByVal testo As String) As Boolean
        Return xi.AreaMessaggi.Any(Function(m) m.Testo.Contains(testo))
    End Function

    <Fact>
    Public Sub SecondaEsecuzioneConLEsitoForzaLaDenuncia()
        ' There is no Modalita attribute here, yet the forced run still yields a .UniEM file.
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare/>", "Forzatura.xml")
        Dim uscita As String = Path.Combine(Path.GetDirectoryName(job), "Forzatura")
        ' The first run's exit code is ignored; Richiedi checks instead that its outcome is
        ' ErroriForzabili.
        Lancia(job)
        Richiedi(job)

        Assert.Equal(0, Lancia(job))
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Dim esito As EsitoElaborazione = xi.EsitiElaborazione.Last()
        Assert.Equal(CodiciRitorno.OKConForzatura, esito.RC)
        Assert.Equal(1, xi.Riepilogo.FlussiForzati)
        Assert.Equal(EsitiForzatura.Eseguita, xi.ForzaturaElaborazioni.Single().Esito)
        ' The forced checked file _CC_Forz must contain exactly one DenunciaIndividuale that
        ' carries a Forzato attribute.
        Dim forzata As Xml.Linq.XElement = Xml.Linq.XDocument.Load(Path.Combine(uscita, "Forzatura_CC_Forz.xml.txt")).Descendants("DenunciaIndividuale").Single(Function(d) d.Attribute("Forzato") IsNot Nothing)
        Assert.Equal("1", forzata.Attribute("Forzato").Value)
        Assert.Equal("BNCLGU85M10F205Z", forzata.Element("CFLavoratore").Value)
        Assert.Equal("E002", forzata.Element("Forzature").Element("Forzatura").Value)
        ' The forced output is named with the base name, _FZ_ and exactly twelve digits.
        Assert.Matches("^Forzatura_FZ_\d{12}\.UniEM$", Path.GetFileName(esito.FileUniEM))
        Assert.True(File.Exists(esito.FileUniEM))
        Assert.Single(Directory.GetFiles(uscita, "Forzatura_RicevutaOK_FZ_*.xml.txt"))
        Dim errori As String = Nothing
        ' After the forced run has written back its outcomes and the Esito of the request, the job
        ' file must still validate; errori becomes the failure message.
        Assert.True(UniEMensIndivAutoInterface.IsValid(job, AppDomain.CurrentDomain.BaseDirectory, errori), errori)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub VersioneControlliCambiataNonForza()
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare/>", "Forzatura.xml")
        Lancia(job)
        Richiedi(job, "UE2023.12")

        ' The request carries UE2023.12 while the current run reports UE2024.01. Forcing is
        ' refused, the code stays ErroriForzabili and the run ends with 1 and Avvisi.
        Assert.Equal(1, Lancia(job))
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Equal(CodiciRitorno.ErroriForzabili, xi.EsitiElaborazione.Last().RC)
        Assert.Equal(RitorniProgramma.Avvisi, xi.Ambiente.RitornoProgramma)
        Assert.True(Messaggio(xi, "a causa della variazione della versione dei Controlli pubblicati da INPS (versione precedente: UE2023.12, versione attuale: UE2024.01)"))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub ErroreAssenteDallaRichiestaNonForzato()
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare/>", "ForzaturaDoppia.xml")
        Lancia(job)
        Richiedi(job, , 1)

        ' The request holds only the first of the two errors, so the second error has no match and
        ' nothing is forced. The message quotes the key of the missing error.
        Assert.Equal(1, Lancia(job))
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Equal(CodiciRitorno.ErroriForzabili, xi.EsitiElaborazione.Last().RC)
        Assert.True(Messaggio(xi, "non contiene le informazioni esatte relative ad uno degli errori di tipologia Individuale riscontrati durante l'elaborazione corrente (chiave errore: 2024-01,1234567890,VRDNNA90C45L219K)"))
        Assert.Equal(0, xi.Riepilogo.FlussiForzati)
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub RichiestaPerUnAltroFileEPrimaEsecuzione()
        ' A request is given from the start, but it names Altro.xml, so Forzatura.xml has none.
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare/><ForzaturaElaborazioni><Forzatura NomeFile=""Altro.xml""><VersCtrlPrimaEsecuzione>UE2024.01</VersCtrlPrimaEsecuzione></Forzatura></ForzaturaElaborazioni>", "Forzatura.xml")

        ' The run still exits with 0 even though the outcome is ErroriForzabili, because the file
        ' is treated as a first execution.
        Assert.Equal(0, Lancia(job))
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Equal(CodiciRitorno.ErroriForzabili, Assert.Single(xi.EsitiElaborazione).RC)
        Assert.Equal(1, xi.Riepilogo.FlussiConErroriForzabili)
        Assert.True(Messaggio(xi, "Nessuna richiesta di forzatura errori rilevata per il file ""Forzatura.xml"": si assume, per esso, la prima esecuzione."))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

End Class
