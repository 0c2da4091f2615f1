''' <summary>
''' In Esecuzione mode the run checks the Zippatura checkpoint and builds the file to
''' transmit: the receipt with the zipped output body embedded, encrypted, signed and zipped (.UniEM).
''' </summary>
Public Class EsecuzioneRealeTests

    Private Const Ambiente As String = "<VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia><SeparaPercorsiOutput>SI</SeparaPercorsiOutput>"

    ''' <summary>Runs CaratteristicheMancanti.xml (and a copy of it under the name given) in the mode given against the stand-in; returns the job file's path.</summary>
    Private Shared Function Lancia(ByVal modalita As String, Optional ByVal checkpoints As String = Nothing, Optional ByVal copia As String = Nothing) As String
        Dim job As String = NuovoLavoro(Ambiente, "<FileDaElaborare Modalita=""" & modalita & """/>", "CaratteristicheMancanti.xml")
        If copia IsNot Nothing Then File.Copy(Path.Combine(Path.GetDirectoryName(job), "CaratteristicheMancanti.xml"), Path.Combine(Path.GetDirectoryName(job), copia))
        Dim output As String = Nothing
        Using New StandIn(, checkpoints)
            Assert.Equal(0, Esegui("""" & job & """", output))
        End Using
        Return job
    End Function

    <Fact>
    Public Sub DichiarazioneCorrettaDaIlFileUniEMCifratoEFirmato()
        Dim job As String = Lancia("Esecuzione")
        Dim uscita As String = Path.Combine(Path.GetDirectoryName(job), "CaratteristicheMancanti")
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Dim esito As EsitoElaborazione = Assert.Single(xi.EsitiElaborazione)
        Assert.Equal(CodiciRitorno.OK, esito.RC)
        Assert.Equal(Assert.Single(Directory.GetFiles(uscita, "*.UniEM")), esito.FileUniEM)
        Assert.DoesNotContain(xi.AreaMessaggi, Function(m) m.Testo.Contains("Checkpoint Zippatura"))

        ' the receipt copy: its DenunceMensili holds the Base64 of a zip of the output body
        Dim ricevuta As String = Assert.Single(Directory.GetFiles(uscita, "CaratteristicheMancanti_RicevutaOK_*.xml.txt"))
        Dim corpo As String = Xml.Linq.XDocument.Load(ricevuta).Root.Element("DenunceMensili").Value
        Using zip As New Compression.ZipArchive(New MemoryStream(Convert.FromBase64String(corpo)))
            Dim voce As Compression.ZipArchiveEntry = Assert.Single(zip.Entries)
            Assert.Equal(Path.GetFileNameWithoutExtension(esito.FileUniEM) & ".xml", voce.FullName)
            Dim uscitaCorpo As Xml.Linq.XDocument = Xml.Linq.XDocument.Load(voce.Open())
            Assert.Equal("DenunceMensili", uscitaCorpo.Root.Name.LocalName)
            Assert.Equal("UE2024.01", uscitaCorpo.Root.Attribute("VersCtrl").Value)
            Assert.Equal(3, uscitaCorpo.Descendants("DenunciaIndividuale").Count())
        End Using

        ' the .UniEM file: the encrypted receipt and its signature
        Dim nome As String = Path.GetFileName(ricevuta).Replace(".xml.txt", "")
        Using zip As New Compression.ZipArchive(File.OpenRead(esito.FileUniEM))
            Assert.Equal({nome & ".cry", nome & ".sgn"}, zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n))
            Assert.All(zip.Entries, Sub(e) Assert.True(e.Length > 0))
        End Using
        ' nothing after the zip's end-of-central-directory record
        Dim uniem As Byte() = File.ReadAllBytes(esito.FileUniEM)
        Assert.Equal(New Byte() {&H50, &H4B, 5, 6}, uniem.Skip(uniem.Length - 22).Take(4).ToArray())
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub DichiarazioniConGliStessiNomiDiUscitaNelloStessoMinuto()
        ' the blank is dropped from the names of the receipt copy, its backup and its output copy
        Dim job As String = Lancia("Esecuzione", , "Caratteristiche Mancanti.xml")
        Dim esiti As EsitiElaborazione = Rileggi(job).EsitiElaborazione
        Assert.Equal(2, esiti.Count)
        Assert.All(esiti, Sub(e) Assert.True(File.Exists(e.FileUniEM)))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub InProvaNessunFileUniEM()
        Dim job As String = Lancia("Prova")
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Dim esito As EsitoElaborazione = Assert.Single(xi.EsitiElaborazione)
        Assert.Equal(CodiciRitorno.OK, esito.RC)
        Assert.True(String.IsNullOrEmpty(esito.FileUniEM))
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(job), "*.UniEM", SearchOption.AllDirectories))
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Testo.EndsWith("Il file di output per ""CaratteristicheMancanti.xml"" non è stato creato perché la modalità di esecuzione richiesta era quella di prova."))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

    <Fact>
    Public Sub ZippaturaDisattivataIlFileEComunqueProdotto()
        Dim job As String = Lancia("Esecuzione", "010")
        Dim xi As UniEMensIndivAutoInterface = Rileggi(job)
        Dim esito As EsitoElaborazione = Assert.Single(xi.EsitiElaborazione)
        Assert.Equal(CodiciRitorno.OK, esito.RC)
        Assert.True(File.Exists(esito.FileUniEM))
        Assert.Contains(xi.AreaMessaggi, Function(m) m.Testo.EndsWith("Checkpoint Zippatura (flusso UniEMens) disabilitato: verifica integrità controlli non effettuata."))
        Directory.Delete(Path.GetDirectoryName(job), True)
    End Sub

End Class
