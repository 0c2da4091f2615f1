' Stands in for the agency's web service WS_CC.ICaratteristicheContributive. IntegritaControlli
' compares the request with the hashes of the collections as published at start (SHA-512 of each
' file listed in Index.xml, keyed "xml/name" as the program keys them); GetCaratteristicheContributiveList
' answers from Dati\CaratteristicheContributive.xml; CarContrPosSportSpett from Dati\PosSportSpet.xml,
' CarContrPosDMAG from Dati\PosAgri.xml, GetCaratteristicheContributivePosPA and
' VerificaAnagraficaExINPDAP2 from Dati\PosPA.xml. The other operations refuse.
Public Class ServizioCC
    Implements WS_CC.ICaratteristicheContributive

    ' Collezione -> (VersCtrl, file -> hash), fixed when the stand-in starts.
    Private Shared _versioni As New Dictionary(Of String, String)
    Private Shared _hash As New Dictionary(Of String, Dictionary(Of String, String))

    Public Shared Sub Pubblica(ByVal cartella As String)
        For Each collezione As String In {"Controlli", "ControlliEMens"}
            Dim indice As New XPathDocument(Path.Combine(cartella, collezione, "Index.xml"))
            Dim nav As XPathNavigator = indice.CreateNavigator()
            _versioni(collezione) = nav.SelectSingleNode("*//Versione/VersCtrl").Value
            Dim files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each tipo As String In {"XML", "XSD", "XSLT"}
                For Each nome As XPathNavigator In nav.Select(String.Format("*//Files{0}/Nome", tipo))
                    Dim dati As Byte() = File.ReadAllBytes(Path.Combine(cartella, collezione, tipo, nome.Value))
                    Using sha As Security.Cryptography.SHA512 = Security.Cryptography.SHA512.Create()
                        files.Add(tipo & "/" & nome.Value, BitConverter.ToString(sha.ComputeHash(dati)).Replace("-", String.Empty))
                    End Using
                Next
            Next
            _hash(collezione) = files
        Next
    End Sub

    Public Function IntegritaControlli(ByVal request As WS_CC.IntegritaControlliRequest) As WS_CC.IntegritaControlliResponse Implements WS_CC.ICaratteristicheContributive.IntegritaControlli
        Dim risposta As New WS_CC.IntegritaControlliResponse()
        Dim errore As String = Nothing
        If request.Collezione Is Nothing OrElse Not _hash.ContainsKey(request.Collezione) Then
            risposta.ErrorCode = WS_CC.ReturnType.ValidationError
            errore = String.Format("collezione ""{0}"" sconosciuta", request.Collezione)
        ElseIf request.Versione <> _versioni(request.Collezione) Then
            risposta.ErrorCode = WS_CC.ReturnType.BusinessError
            errore = String.Format("versione ""{0}"" della collezione {1} diversa da quella pubblicata ""{2}""", request.Versione, request.Collezione, _versioni(request.Collezione))
        Else
            Dim pubblicati As Dictionary(Of String, String) = _hash(request.Collezione)
            Dim ricevuti As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each h As WS_CC.HashInfo In If(request.HashList, New WS_CC.HashInfo() {})
                ricevuti(h.FileName) = h.FileHash
            Next
            For Each f As String In pubblicati.Keys.Union(ricevuti.Keys, StringComparer.OrdinalIgnoreCase)
                If Not ricevuti.ContainsKey(f) Then
                    errore = String.Format("file ""{0}"" della collezione {1} assente dalla richiesta", f, request.Collezione)
                ElseIf Not pubblicati.ContainsKey(f) Then
                    errore = String.Format("file ""{0}"" non appartiene alla collezione {1}", f, request.Collezione)
                ElseIf String.Compare(ricevuti(f), pubblicati(f), True) <> 0 Then
                    errore = String.Format("hash del file ""{0}"" della collezione {1} diverso da quello pubblicato", f, request.Collezione)
                End If
                If errore IsNot Nothing Then Exit For
            Next
            If errore IsNot Nothing Then risposta.ErrorCode = WS_CC.ReturnType.SecurityError
        End If
        If errore Is Nothing Then
            Dim checkpoints As String = ConfigurationManager.AppSettings("Checkpoints")
            risposta.Checkpoints = If(String.IsNullOrEmpty(checkpoints), Nothing, checkpoints)
        Else
            risposta.ErrorDescription = "Integrità non verificata: " & errore
        End If
        Return risposta
    End Function

    ' Each requested (Matricola, AnnoMeseGiorno) is answered by the data file's row with that
    ' Matricola and AnnoMese = year and month of AnnoMeseGiorno; unknown ones are left out. A row
    ' with DB2NonDisponibile="true" makes a request from the DB2 source for its Matricola fail.
    Public Function GetCaratteristicheContributiveList(ByVal request As WS_CC.GetCaratteristicheContributiveRequest) As WS_CC.GetCaratteristicheContributiveResponse Implements WS_CC.ICaratteristicheContributive.GetCaratteristicheContributiveList
        Dim righe As List(Of XElement) = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati", "CaratteristicheContributive.xml")).Root.Elements("PosContributiva").ToList()
        Dim lista As New List(Of WS_CC.CarContrUniEmens)
        For Each d As WS_CC.CaratteristicheContributiveData In If(request.caratteristicheContributiveDataList, New WS_CC.CaratteristicheContributiveData() {})
            If d.Source = WS_CC.Source.DB2 AndAlso righe.Any(Function(r) r.@Matricola = d.Matricola AndAlso r.@DB2NonDisponibile = "true") Then
                Throw Rifiuto(String.Format("Fonte DB2 non disponibile per la matricola {0}", d.Matricola))
            End If
            Dim riga As XElement = righe.FirstOrDefault(Function(r) r.@Matricola = d.Matricola AndAlso r.@AnnoMese = (d.AnnoMeseGiorno \ 100).ToString())
            If riga IsNot Nothing Then
                Dim cc As New WS_CC.CarContrUniEmens()
                cc.Matricola = d.Matricola
                cc.AnnoMese = d.AnnoMeseGiorno.ToString()
                cc.CSC = riga.@CSC
                cc.StringaCA = riga.@StringaCA
                cc.ISTAT = riga.@ISTAT
                cc.SedeZonale = riga.@SedeZonale
                cc.SedeCompetente = riga.@SedeCompetente
                cc.TipoAccentramento = riga.@TipoAccentramento
                If riga.@Decorrenza <> "" Then cc.Decorrenza = Xml.XmlConvert.ToDateTime(riga.@Decorrenza, Xml.XmlDateTimeSerializationMode.Unspecified)
                If riga.@TipoCessazione <> "" Then cc.TipoCessazione = riga.@TipoCessazione
                cc.DataCessazione = riga.@DataCessazione
                cc.RaccUL = riga.@RaccUL
                cc.CodiceFiscaleAzienda = riga.@CodiceFiscaleAzienda
                cc.DataRichiesta = Date.Today
                lista.Add(cc)
            End If
        Next
        Dim risposta As New WS_CC.GetCaratteristicheContributiveResponse()
        risposta.carContrUniEmensList = lista.ToArray()
        Return risposta
    End Function

    Private Shared Function Rifiuto(ByVal testo As String) As FaultException
        Return New FaultException(Of WS_CC.CaratteristicheContributiveFaultException)(New WS_CC.CaratteristicheContributiveFaultException(), testo)
    End Function

    Private Shared Function NonDisponibile(ByVal operazione As String) As FaultException
        Return Rifiuto(String.Format("Operazione {0} non disponibile nel servizio sostitutivo", operazione))
    End Function

    Private Shared Function Dati(ByVal nome As String) As List(Of XElement)
        Return XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati", nome)).Root.Elements().ToList()
    End Function

    Private Shared Function Tabella(ByVal nome As String, ByVal ParamArray colonne() As String) As Data.DataTable
        Dim t As New Data.DataTable(nome)
        For Each c As String In colonne
            t.Columns.Add(c)
        Next
        Return t
    End Function

    ' The registry row of the position's PRGAZIENDA; motivo tells why the position is refused, and
    ' stays Nothing when it belongs to CFAzienda and is active in AnnoMese (YYYY-MM).
    Private Shared Function PosizionePA(ByVal a As WS_CC.Azienda1, ByRef motivo As String) As XElement
        Dim riga As XElement = Dati("PosPA.xml").FirstOrDefault(Function(r) r.@PRGAZIENDA = a.PRGAZIENDA)
        If riga Is Nothing Then
            motivo = "Posizione non censita"
        ElseIf riga.@CFAzienda <> a.CFAzienda Then
            motivo = "Posizione di altra azienda"
        ElseIf String.CompareOrdinal(a.AnnoMese, riga.@Dal) < 0 OrElse (riga.@Al <> "" AndAlso String.CompareOrdinal(a.AnnoMese, riga.@Al) > 0) Then
            motivo = "Posizione non attiva nel periodo"
        End If
        Return riga
    End Function

    ' All positions known: one PosPA row each with the registry's Denominazione and Comparto.
    ' Otherwise a BusinessError naming the first refused position.
    Public Function GetCaratteristicheContributivePosPA(ByVal input As WS_CC.CCPubblicoRequest) As WS_CC.CCPubblicoResponse Implements WS_CC.ICaratteristicheContributive.GetCaratteristicheContributivePosPA
        Dim risposta As New WS_CC.CCPubblicoResponse()
        Dim righe As Data.DataTable = Tabella("PosPA", "IdRiga", "CFAzienda", "PRGAZIENDA", "AnnoMese", "Denominazione", "Comparto")
        For Each a As WS_CC.Azienda1 In If(input.Aziende, New WS_CC.Azienda1() {})
            Dim motivo As String = Nothing
            Dim riga As XElement = PosizionePA(a, motivo)
            If motivo IsNot Nothing Then
                risposta.ErrorCode = WS_CC.ReturnType.BusinessError
                risposta.ErrorDescription = String.Format("{0}: PRGAZIENDA {1} dell'azienda {2} nel mese {3}", motivo, a.PRGAZIENDA, a.CFAzienda, a.AnnoMese)
                Return risposta
            End If
            righe.Rows.Add(a.IdRiga, a.CFAzienda, a.PRGAZIENDA, a.AnnoMese, riga.@Denominazione, riga.@Comparto)
        Next
        risposta.CarContrPosPA = New Data.DataSet()
        risposta.CarContrPosPA.Tables.Add(righe)
        Return risposta
    End Function

    Public Function GetCaratteristicheContributiveSingle(ByVal Matricola As String, ByVal AnnoMeseGiorno As Integer, ByVal source As WS_CC.Source) As WS_CC.GetCaratteristicheContributiveResponse Implements WS_CC.ICaratteristicheContributive.GetCaratteristicheContributiveSingle
        Throw NonDisponibile("GetCaratteristicheContributiveSingle")
    End Function

    Public Function GetUnitaOperative(ByVal Matricola As String, ByVal AnnoMeseGiorno As Integer, ByVal source As WS_CC.Source) As WS_CC.GetUnitaOperativeResponse Implements WS_CC.ICaratteristicheContributive.GetUnitaOperative
        Throw NonDisponibile("GetUnitaOperative")
    End Function

    ' Each requested row (CodiceGruppo, NumeroAttivita, Periodo) found in the registry comes back
    ' with its Denominazione and CodiceFiscale; unknown ones are left out.
    Public Function CarContrPosSportSpett(ByVal ds As Data.DataSet) As Data.DataSet Implements WS_CC.ICaratteristicheContributive.CarContrPosSportSpett
        Dim registro As List(Of XElement) = Dati("PosSportSpet.xml")
        Dim righe As Data.DataTable = Tabella("PosSportSpet", "CodiceGruppo", "NumeroAttivita", "Periodo", "Denominazione", "CodiceFiscale")
        For Each r As Data.DataRow In ds.Tables(0).Rows
            Dim riga As XElement = registro.FirstOrDefault(Function(x) x.@CodiceGruppo = r("CodiceGruppo").ToString() AndAlso x.@NumeroAttivita = r("NumeroAttivita").ToString())
            If riga IsNot Nothing Then righe.Rows.Add(r("CodiceGruppo"), r("NumeroAttivita"), r("Periodo"), riga.@Denominazione, riga.@CodiceFiscale)
        Next
        Dim risposta As New Data.DataSet()
        risposta.Tables.Add(righe)
        Return risposta
    End Function

    Public Function VerificaAnagraficaExINPDAP(ByVal aziende() As WS_CC.Azienda, ByVal descrizioneErroreValidazione As String) As XmlInterface.VerificaAnagraficaExINPDAPResult Implements WS_CC.ICaratteristicheContributive.VerificaAnagraficaExINPDAP
        Throw NonDisponibile("VerificaAnagraficaExINPDAP")
    End Function

    ' One RigaErrore per refused position (none: all accepted).
    Public Function VerificaAnagraficaExINPDAP2(ByVal ricostruzioneCarriera As String, ByVal aziende() As WS_CC.Azienda1, ByVal descrizioneErroreValidazione As String) As XmlInterface.VerificaAnagraficaExINPDAPResult Implements WS_CC.ICaratteristicheContributive.VerificaAnagraficaExINPDAP2
        Dim risultato As New XmlInterface.VerificaAnagraficaExINPDAPResult()
        For Each a As WS_CC.Azienda1 In If(aziende, New WS_CC.Azienda1() {})
            Dim motivo As String = Nothing
            Dim registrata As XElement = If(PosizionePA(a, motivo), New XElement("PosPA"))
            If motivo IsNot Nothing Then
                risultato.Add(New XmlInterface.RigaErrore With {.IdRiga = a.IdRiga, .Anno = Left(a.AnnoMese, 4), .Mese = Mid(a.AnnoMese, 6, 2),
                    .CFAzienda_DICH = a.CFAzienda, .PRGAZIENDA_DICH = a.PRGAZIENDA, .CFAzienda_APP = registrata.@CFAzienda, .PRGAZIENDA_APP = registrata.@PRGAZIENDA,
                    .DataInizio = registrata.@Dal, .DataFine = registrata.@Al, .MotivoErrore = motivo})
            End If
        Next
        Return risultato
    End Function

    ' One PosDMAGCC row per requested CIDA: Esito OK with the registry's data when the CIDA belongs
    ' to the declaring company, else KO with the reason. No DataSet back when a requested CIDA is
    ' NonDisponibile. TimeStampRichiesta is the time of the answer.
    Public Function CarContrPosDMAG(ByRef TimeStampRichiesta As Date, ByVal ds As Data.DataSet) As Data.DataSet Implements WS_CC.ICaratteristicheContributive.CarContrPosDMAG
        TimeStampRichiesta = Date.Now
        Dim registro As List(Of XElement) = Dati("PosAgri.xml")
        Dim righe As Data.DataTable = Tabella("PosDMAGCC", "CIDA", "AnnoMeseDenuncia", "CodiceISTATAzienda", "CodiceProgressivoAzienda", "TipoDitta1", "TipoDitta2", "CodiceFiscale", "Esito", "MotivoErrore")
        For Each r As Data.DataRow In ds.Tables(0).Rows
            Dim cida As String = r("CIDA").ToString()
            Dim riga As XElement = registro.FirstOrDefault(Function(x) cida.Length = x.@CIDA.Length AndAlso String.CompareOrdinal(cida, x.@CIDA) >= 0 AndAlso String.CompareOrdinal(cida, If(x.@CIDAFino, x.@CIDA)) <= 0)
            If riga IsNot Nothing AndAlso riga.@NonDisponibile = "true" Then Return Nothing
            If riga Is Nothing OrElse riga.@CodiceFiscale <> r("CodiceFiscaleAziendaDich").ToString() Then
                righe.Rows.Add(cida, r("AnnoMese"), Nothing, Nothing, Nothing, Nothing, Nothing, "KO", If(riga Is Nothing, "CIDA non censito", "CIDA di altra azienda"))
            Else
                righe.Rows.Add(cida, r("AnnoMese"), riga.@CodiceISTATAzienda, riga.@CodiceProgressivoAzienda, riga.@TipoDitta1, riga.@TipoDitta2, riga.@CodiceFiscale, "OK", "")
            End If
        Next
        Dim risposta As New Data.DataSet()
        risposta.Tables.Add(righe)
        Return risposta
    End Function

    Public Function GetCaratteristicheContributive2(ByVal request As WS_CC.GetCaratteristicheContributiveRequest2) As WS_CC.GetCaratteristicheContributiveResponse2 Implements WS_CC.ICaratteristicheContributive.GetCaratteristicheContributive2
        Throw NonDisponibile("GetCaratteristicheContributive2")
    End Function

    Public Function GetComponents(ByRef request As WS_CC.ComponentRequest) As WS_CC.ComponentResponse Implements WS_CC.ICaratteristicheContributive.GetComponents
        Throw NonDisponibile("GetComponents")
    End Function

    Public Function GetControlli(ByVal collezione As String, ByVal existingFileCheckSum As String) As WS_CC.DownloadResponse Implements WS_CC.ICaratteristicheContributive.GetControlli
        Throw NonDisponibile("GetControlli")
    End Function

    Public Function GetNewsAvvisi(ByVal request As WS_CC.NewsAvvisiRequest) As WS_CC.NewsAvvisiResponse Implements WS_CC.ICaratteristicheContributive.GetNewsAvvisi
        Throw NonDisponibile("GetNewsAvvisi")
    End Function

End Class
