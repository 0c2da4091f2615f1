''' <summary>
''' A declaration whose root is DenunceRetributiveMensili takes the EMens branch in every
''' phase: the ControlliEMens collection's schema, stylesheets and receipts, the EMens merge of the
''' contribution data and the export under the _CCExport_EMens names.
''' </summary>
Public Class EMensTests

    ''' <summary>
    ''' MessaggiVerbosi is needed because StadioRicevuta finds the receipt stages among the verbose
    ''' messages. SeparaPercorsiOutput gives each declaration its own output folder.
    ''' </summary>
    Private Const Ambiente As String = "<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia><SeparaPercorsiOutput>SI</SeparaPercorsiOutput><MessaggiVerbosi>SI</MessaggiVerbosi>"

    Private Shared Function Esito(ByVal xi As UniEMensIndivAutoInterface, ByVal nomeFile As String) As EsitoElaborazione
        ' Single fails the test when no outcome, or more than one outcome, carries that file name.
        Return xi.EsitiElaborazione.Single(Function(e) e.NomeFile = nomeFile)
    End Function

    ''' <summary>The verbose message of a receipt stage, by the collection and stylesheet it ran.</summary>
    Private Shared Function StadioRicevuta(ByVal xi As UniEMensIndivAutoInterface, ByVal collezione As String, ByVal foglio As String) As String
        ' On Linux, collection "ControlliEMens" and stylesheet "RicevutaOK.xslt" give the text
        ' "/ControlliEMens/XSLT/RicevutaOK.xslt OUT=". The leading separator matches the
        ' collection only as a whole folder name, and Single requires that the stage ran exactly
        ' once.
        Return xi.AreaMessaggi.Select(Function(m) m.Testo).Single(Function(t) t.Contains(Path.DirectorySeparatorChar & Path.Combine(collezione, "XSLT", foglio) & " OUT="))
    End Function

    <Fact>
    Public Sub EMensSenzaCaratteristicheInProvaUsaIFogliEMens()
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Prova""/>", "EMensCaratteristicheMancanti.xml")
        Dim uscita As String = Path.Combine(Path.GetDirectoryName(job), "EMensCaratteristicheMancanti")
        Dim output As String = Nothing

        Using New StandIn()
            Assert.Equal(0, Esegui("""" & job & """", output))
        End Using

        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Equal(CodiciRitorno.OK, Assert.Single(xi.EsitiElaborazione).RC)
        Dim controllato As String = File.ReadAllText(Path.Combine(uscita, "EMensCaratteristicheMancanti_CC.xml.txt"))
        ' The EMens root is kept in the checked output.
        Assert.Contains("<DenunceRetributiveMensili>", controllato)
        ' CSC 40201 shows that the missing characteristics were filled in through the EMens
        ' branch.
        Assert.Contains("<CSC>40201</CSC>", controllato)
        Assert.Contains("Distinta EMens del file EMensCaratteristicheMancanti_CC.xml", File.ReadAllText(Path.Combine(uscita, "EMensCaratteristicheMancanti_CC_Distinta.html")))
        ' The CSV row holds the quoted values of the filled-in position.
        Assert.Contains("""5555555550"",""20240301"",""40201""", File.ReadAllText(Path.Combine(uscita, "EMensCaratteristicheMancanti_CCExport_EMens.csv")))
        Assert.Contains("<td>5555555550</td>", File.ReadAllText(Path.Combine(uscita, "EMensCaratteristicheMancanti_CCExport_EMens.html")))
        ' The UniEMens export is not produced for an EMens declaration.
        Assert.False(File.Exists(Path.Combine(uscita, "EMensCaratteristicheMancanti_CCExport_PosContributiva.csv")))
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Testo.Contains("Chiamata a CarContrEMensOK con inputFilePath="))
        ' The first receipt stage reads the checked file and writes the EMens receipt, the second
        ' turns that receipt into the OK receipt.
        Assert.EndsWith("_RicevutaEMens.xml", StadioRicevuta(xi, "ControlliEMens", "RicevutaOK.xslt"))
        Assert.EndsWith("_RicevutaOKEMens.xml", StadioRicevuta(xi, "ControlliEMens", "Ricevuta.xslt"))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub EMensInEsecuzioneCostruisceLUniEMDallaRicevutaEMens()
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Esecuzione""/>", "EMensCaratteristicheMancanti.xml")
        Dim uscita As String = Path.Combine(Path.GetDirectoryName(job), "EMensCaratteristicheMancanti")
        Dim output As String = Nothing

        Using New StandIn()
            Assert.Equal(0, Esegui("""" & job & """", output))
        End Using

        Dim esitoEMens As EsitoElaborazione = Assert.Single(Rileggi(job).EsitiElaborazione)
        Assert.Equal(CodiciRitorno.OK, esitoEMens.RC)
        ' The transmission file is written in the declaration's own output folder.
        Assert.Equal(uscita, Path.GetDirectoryName(esitoEMens.FileUniEM))
        Using uniem As New Compression.ZipArchive(File.OpenRead(esitoEMens.FileUniEM))
            ' The extensions are sorted before they are compared, so the check does not depend on
            ' the order of the zip entries. The archive must hold exactly one .cry entry and one
            ' .sgn entry.
            Assert.Equal({".cry", ".sgn"}, uniem.Entries.Select(Function(e) Path.GetExtension(e.Name)).OrderBy(Function(e) e).ToArray())
        End Using
        ' The wildcard covers the suffix that follows the name of the OK receipt, and Single
        ' requires exactly one such receipt.
        Dim ricevuta As XElement = XDocument.Load(Assert.Single(Directory.GetFiles(uscita, "EMensCaratteristicheMancanti_RicevutaOKEMens_*.xml.txt"))).Root
        Assert.Equal("EM2024.01", ricevuta.@VersCtrl)
        ' The receipt carries the transmitted declaration as Base64 text of a zip archive, so it
        ' is decoded and opened in memory.
        Using corpo As New Compression.ZipArchive(New MemoryStream(Convert.FromBase64String(ricevuta.Element("DenunceRetributiveMensili").Value)))
            ' The archive must hold exactly one entry, the declaration that was sent.
            Dim trasmesso As XElement = XDocument.Load(Assert.Single(corpo.Entries).Open()).Root
            Assert.Equal("DenunceRetributiveMensili", trasmesso.Name.LocalName)
            ' The transmitted declaration is stamped with the same controls version as the
            ' receipt.
            Assert.Equal("EM2024.01", trasmesso.@VersCtrl)
            Assert.Equal("40201", trasmesso...<CSC>.Single().Value)
        End Using
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub UniEMensEdEMensNellaStessaCartellaOgnunoPerIlSuoRamo()
        ' Both declarations sit in one job folder, so a single run has to pick the branch file by
        ' file.
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""Prova""/>", "CaratteristicheMancanti.xml", "EMensCaratteristicheMancanti.xml")
        Dim cartella As String = Path.GetDirectoryName(job)
        Dim output As String = Nothing

        Using New StandIn()
            Assert.Equal(0, Esegui("""" & job & """", output))
        End Using

        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Assert.Equal(CodiciRitorno.OK, Esito(xi, "CaratteristicheMancanti.xml").RC)
        Assert.Equal(CodiciRitorno.OK, Esito(xi, "EMensCaratteristicheMancanti.xml").RC)
        ' Both declarations count as correct, so neither branch disturbed the other.
        Assert.Equal(2, xi.Riepilogo.FlussiElaboratiCorrettamente)
        Assert.True(File.Exists(Path.Combine(cartella, "CaratteristicheMancanti", "CaratteristicheMancanti_CCExport_PosContributiva.csv")))
        Assert.True(File.Exists(Path.Combine(cartella, "EMensCaratteristicheMancanti", "EMensCaratteristicheMancanti_CCExport_EMens.csv")))
        ' The UniEMens summary must carry no EMens text, showing it used the Controlli
        ' stylesheets.
        Assert.DoesNotContain("EMens", File.ReadAllText(Path.Combine(cartella, "CaratteristicheMancanti", "CaratteristicheMancanti_CC_Distinta.html")))
        Assert.Contains("Distinta EMens", File.ReadAllText(Path.Combine(cartella, "EMensCaratteristicheMancanti", "EMensCaratteristicheMancanti_CC_Distinta.html")))
        ' Each declaration's first receipt stage runs in its own collection and writes its own
        ' receipt name.
        Assert.EndsWith(Path.DirectorySeparatorChar & "CaratteristicheMancanti_Ricevuta.xml", StadioRicevuta(xi, "Controlli", "RicevutaOK.xslt"))
        Assert.EndsWith(Path.DirectorySeparatorChar & "EMensCaratteristicheMancanti_RicevutaEMens.xml", StadioRicevuta(xi, "ControlliEMens", "RicevutaOK.xslt"))
        Directory.Delete(cartella, True)
    End Sub

End Class
