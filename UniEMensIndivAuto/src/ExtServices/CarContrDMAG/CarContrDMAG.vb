Imports UniEMensIndivAuto.XmlInterface
Imports System.Xml.XPath
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Data.SqlClient
Imports PlainLogger.PlainLogger

Namespace ExtServices.CarContrDMAG
    ''' <summary>
    ''' Implementazione concreta dei metodi previsti per gestire la richiesta delle posizioni DMAG
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class CarContrDMAG
        Inherits CarContrDMAGBase

        ''' <summary>
        ''' Shared by DeleteServiceResponseFile and the request methods. CaricaFileDMAG clears it on
        ''' entry, so earlier entries are dropped, and it throws if the list is non-empty on exit.
        ''' </summary>
        Private _ccErrMsg As New List(Of String)
        ''' <summary>
        ''' Lista dei messaggi di errore durante la richiesta a CarContrPosDMAG (dopo la terminazione del metodo se count>0 allora vuole dire che si sono verificati problemi e bTerminaSyncronously = True 
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CCErrMsg() As List(Of String)
            Get
                Return _ccErrMsg
            End Get
        End Property

        ''' <summary>
        ''' Restituisce l'esito della verifica della presenza dell'assenza all'interno dell'xml del file di input
        ''' </summary>
        ''' <param name="inputFilePath">Il percorso del file di input da analizzare.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function HasDMAG(ByVal inputFilePath As String) As Boolean

            ' The path is rooted: only PosAgri elements directly under Azienda, under a
            ' DenunceMensili root, count.
            Return Me.HasNode(inputFilePath, "/DenunceMensili/Azienda/PosAgri")

        End Function

        ''' <summary>
        ''' cancella il file di Risposta del servizio di Carattertistiche contributive preventivamente alla chiamata dello stesso
        ''' </summary>
        ''' <param name="xi"> oggetto inteface con le info sulla specifica istanza del servizio</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function DeleteServiceResponseFile(ByVal xi As UniEMensIndivAutoInterface) As Boolean
            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, "Inizio metodo")

            Dim bCancellazioneRiuscita As Boolean = False
            ' File.Delete does not throw when the file is absent, so a missing file yields True.
            ' It does throw when the folder itself is missing, and that lands in the Catch.
            Dim sFileToDelete As String = xi.Ambiente.File_CarContrDMAGPath

            Try
                IO.File.Delete(sFileToDelete)
                ' Success is judged by the file being gone afterwards, not merely by Delete
                ' returning.
                bCancellazioneRiuscita = Not IO.File.Exists(sFileToDelete)
            Catch ex As Exception
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ERR, ex)

                ' Failures are recorded and reported through the return value; nothing is
                ' rethrown.
                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
                xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                ' Entry format is yyyyMMdd-HHmmss.fff, a slash, the current method name, then the
                ' text.
                CCErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- Si è verificato un errore durante il tentativo di cancellazione preventiva del file " & sFileToDelete & " (" & ex.Message & ")")

            End Try

            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, "Fine metodo")

            Return bCancellazioneRiuscita

        End Function

        ''' <summary>
        ''' Carica il file relativo alle Caratteristiche contributive chiamando il servizio CarContrPosDMAG
        ''' In modo paginato per ora
        ''' </summary>
        ''' <param name="xi">oggetto inteface con le info sulla specifica istanza del servizio</param>
        ''' <param name="TimeStampRichiesta"></param>
        ''' <param name="inputFilePath">file xml contenente le assenze per le quali occorre richiedere le caratteristiche contributive</param>
        ''' <param name="serviceResponsePath">file xml di cui viene restituito solo il path</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CaricaFileDMAG(ByVal xi As UniEMensIndivAutoInterface, ByRef TimeStampRichiesta As DateTime, ByVal inputFilePath As String, ByRef serviceResponsePath As String) As Boolean
            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (inputFilePath={0}, serviceResponsePath={1})", inputFilePath, serviceResponsePath))

            Dim bEsito As Boolean
            Dim cRetry As Integer
            Dim xpnf As XPathNodeIterator
            Dim result As Object = Nothing
            ' bEsito first only flags that there is something to request. It is reset before the
            ' paging, so True is returned only after the results file is written.
            bEsito = False
            Dim dsResponse As DataSet = Nothing
            ' Drops messages left from earlier calls, so the final check sees only this run's
            ' errors.
            _ccErrMsg.Clear()
            ' cRetry goes by reference to every page call, which resets it, so the attempt limit
            ' and the count in the error message cover the current page.
            cRetry = 0
            Dim nPagGroup, nPagItem As Integer

            Try
                xi.Ambiente.EnsureFolder(xi.Ambiente.Folder_CarContrDMAGPath, True)

                xpnf = GetNodesAssentiCCDMAG(inputFilePath)
                If Not xpnf Is Nothing Then
                    ' With no missing PosAgri, or a null iterator, bEsito stays False. No call is
                    ' made and False is returned without error, which DMAGServiceOK treats as
                    ' nothing to request.
                    If xpnf.Count > 0 Then
                        PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("{0} CC da richiedere", xpnf.Count))
                        xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("{0} CC da richiedere", xpnf.Count))
                        bEsito = True
                    End If
                End If

                If bEsito = True Then
                    bEsito = False

                    ' The rows of table 0 of the transformed file are the request items sent to
                    ' the service.
                    Dim totDs As DataSet = GetDataSetCC(xi, inputFilePath, xi.Ambiente.File_XsltTrasformaDMAG, xi.Ambiente.File_CarContrDMAGPathDS)
                    'MODIIFCA 23/03/2016 - gestione delle chiamate in scaglioni                
                    Dim elementiPerPagina As Integer = System.Convert.ToInt32(Configuration.ConfigurationManager.AppSettings("PosAgriCC_Paginazione"))
                    Dim numeroElemento As Integer = 0
                    nPagGroup = 1
                    Dim bStopError As Boolean = False
                    ' Clone copies the schema without rows, so ImportRow below keeps the same
                    ' columns.
                    Dim tmpDS As DataSet = totDs.Clone

                    ' The full-page check runs before importing, so a page is sent only when the
                    ' next row arrives, and the last page is sent after the loop. Example: a page
                    ' size of 100 and 250 rows give pages of 100, 100 and 50.
                    For nEl As Integer = 0 To totDs.Tables(0).Rows.Count - 1
                        ' calcola il numero di blocchi con cui chiamare il WS
                        If numeroElemento = elementiPerPagina Then
                            ' chiama il WS e ripreparo il nuovo tmpDS vuoto
                            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Paginazione: gruppo chiamate #{0} ({1} elementi) a CarContrPosDMAG (WCF)", nPagGroup, numeroElemento))
                            xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("Paginazione: gruppo chiamate #{0} ({1} elementi) a CarContrPosDMAG (WCF)", nPagGroup, numeroElemento))
                            Dim dsResPaging As DataSet = Nothing
                            ' dsResPaging starts as Nothing and is filled by reference. It stays
                            ' Nothing when every attempt failed or returned null.
                            Call CaricaFileDMAG_Paginato(xi, cRetry, dsResPaging, TimeStampRichiesta, tmpDS)
                            If Not dsResPaging Is Nothing Then
                                If dsResponse Is Nothing Then
                                    dsResponse = New DataSet
                                    ' The first page's table is copied so the result set owns it,
                                    ' and later pages are merged in. Merge appends rows, or
                                    ' overwrites rows with a matching primary key if the table has
                                    ' one.
                                    dsResponse.Tables.Add(dsResPaging.Tables(0).Copy)
                                Else
                                    dsResponse.Tables(0).Merge(dsResPaging.Tables(0))
                                End If
                            Else
                                ' ritornata una chiamata nulla -> errore
                                bStopError = True
                                ' A null page stops the remaining pages, and no results file is
                                ' written.
                                Exit For
                            End If

                            ' REINIZIALIZZA PER ANDARE AVANTI
                            tmpDS = Nothing
                            tmpDS = totDs.Clone
                            numeroElemento = 0
                            nPagGroup += 1
                        End If
                        ' copia rows in tmpDS
                        tmpDS.Tables(0).ImportRow(totDs.Tables(0).Rows(nEl))
                        numeroElemento += 1

                    Next

                    ' se liste vuote
                    If Not bStopError And numeroElemento > 0 Then
                        ' chiama WS
                        PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Paginazione: gruppo chiamate #{0} ({1} elementi) a CarContrPosDMAG (WCF)", nPagGroup, numeroElemento))
                        xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("Paginazione: gruppo chiamate #{0} ({1} elementi) a CarContrPosDMAG (WCF)", nPagGroup, numeroElemento))
                        Dim dsResPaging As DataSet = Nothing
                        Call CaricaFileDMAG_Paginato(xi, cRetry, dsResPaging, TimeStampRichiesta, tmpDS)
                        ' A null last page does not set bStopError, but CaricaFileDMAG_Paginato
                        ' has already added a message, so the method still throws below.
                        If Not dsResPaging Is Nothing Then
                            If dsResponse Is Nothing Then
                                dsResponse = New DataSet
                                dsResponse.Tables.Add(dsResPaging.Tables(0).Copy)
                            Else
                                dsResponse.Tables(0).Merge(dsResPaging.Tables(0))
                            End If
                        End If

                    End If

                    If Not bStopError And Not dsResponse Is Nothing Then
                        ' Written only when every page succeeded; partial results are never saved.
                        dsResponse.WriteXml(xi.Ambiente.File_CarContrDMAGPath)
                        bEsito = True
                        PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Dataset con i risultati scritto sul file {0}", xi.Ambiente.File_CarContrDMAGPath))
                        xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("Dataset con i risultati scritto sul file {0}", xi.Ambiente.File_CarContrDMAGPath))
                    End If

                    If bStopError Then
                        Me.CCErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- CarContrPosDMAG ha tornato dati nulli: probabilemnte si è verificato un errore SQL durante il recupero dei dati")
                    End If

                End If

            Catch ex As Exception
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ERR, ex)

                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
                xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori

                ' The message carries the number of attempts used so far in this run.
                CCErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- " & ex.Message & " (dopo " & cRetry.ToString & " tentativi)")

            End Try

            ' Any recorded message, from here or from the page calls, is copied to xi and then
            ' becomes an exception. It is thrown outside the Try, so it reaches the caller.
            If CCErrMsg.Count > 0 Then
                Dim strErr As String = "Si è verificato un problema nel recupero delle Caratteristiche Contributive. L'elaborazione non può continuare. Si prega di ripetere l'operazione."
                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, strErr)
                For Each estr In CCErrMsg
                    xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, estr)
                Next
                xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                Throw New Exception(strErr)
            End If

            Return bEsito
        End Function

        Private Sub CaricaFileDMAG_Paginato(ByVal xi As UniEMensIndivAutoInterface, _
                                             ByRef cRetry As Integer, _
                                             ByRef responseDataSet As DataSet, _
                                             ByRef TimeStampRichiesta As DateTime, _
                                             ByVal datasetWS As DataSet)

            ' The caller's cRetry is reset here, so each page gets its own attempts.
            Dim n As Integer = 3    'numero di tentativi da effettuare
            Dim riprova As Boolean = True   'variabile locale di controllo
            Dim regCert As New ResponseCert
            cRetry = 0

            While riprova And cRetry < n
                Try
                    ' Incremented before the call, so an exception anywhere in the attempt still
                    ' uses up one try.
                    cRetry += 1
                    ' ServicePointManager is process-wide: this callback applies to every HTTPS
                    ' connection in the AppDomain, not just to this client.
                    Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate

                    ' The endpoint configuration name is read from the appSettings key BindingWCF.
                    Using client As New UniEMensIndivAuto.WS_CC.CaratteristicheContributiveClient(Configuration.ConfigurationManager.AppSettings.Get("BindingWCF"))
                        client.ClientCredentials.ClientCertificate.Certificate = regCert.Response
                        PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Chiamata #{0} a CarContrPosDMAG (WCF)", cRetry))
                        xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("Chiamata #{0} a CarContrPosDMAG (WCF)", cRetry))
                        responseDataSet = client.CarContrPosDMAG(TimeStampRichiesta, datasetWS)
                        PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, "Chiamata a CarContrPosDMAG effettuata")
                        xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, "Chiamata a CarContrPosDMAG effettuata")

                    End Using

                    ' A non-null response ends the loop. A null one is retried, like an exception,
                    ' until the limit.
                    If Not (responseDataSet Is Nothing) Or (responseDataSet Is Nothing And cRetry = n) Then riprova = False

                Catch ex As Exception
                    PlainLogger.PlainLogger.Log(LOG_LEVEL.ERR, ex)

                    xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
                    ' RitornoProgramma stays ERR even if a later attempt succeeds; nothing here
                    ' resets it.
                    xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori

                    'alla fine dei tentativi riporta l'errore
                    If cRetry = n Then
                        ' Only the last attempt's exception goes into the list; earlier ones are
                        ' only logged.
                        _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- " & ex.Message)
                    End If

                End Try

                'Piccola pausa tra un tentativo ed un altro
                If riprova And cRetry < n Then
                    ' There is no wait after the last attempt, so a run of this loop pauses at
                    ' most twice, 3 seconds each.
                    PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, "Attesa di 3 secondi prima del prossimo tentativo")
                    xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, "Attesa di 3 secondi prima del prossimo tentativo")
                    System.Threading.Thread.Sleep(3000)

                End If


            End While

            ' After an exception on the final try, both this message and the exception's message
            ' are recorded.
            If responseDataSet Is Nothing Then
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ERR, String.Format("WS_CC.CarContrPosDMAG ha tornato dati nulli dopo {0} tentativi", cRetry))
                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, String.Format("WS_CC.CarContrPosDMAG ha tornato dati nulli dopo {0} tentativi", cRetry))
                _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- La chiamata al metodo WS_CC.CarContrPosDMAG ha tornato dati nulli (dopo " & cRetry.ToString & " tentativi).")

            End If

        End Sub

        Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As Security.Cryptography.X509Certificates.X509Certificate,
          ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
            ' Accepts the server certificate only when the platform reported no chain, name or
            ' availability errors.
            Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
        End Function

        ''' <summary>
        ''' Builds one PosizioniDMAG row for each PosAgri in nomefileCC whose CarContrPosAgri is
        ''' still missing or empty.
        ''' </summary>
        Private Function GetDataSetErrori(ByVal nomefileCC As String) As DataSet

            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Inizio metodo"))

            Dim dsRitorno As New DataSet
            Dim strCida As String
            Dim AnnoMese As String
            Dim CodiceFiscaleAziendaDich As String
            Dim dtC As New DataTable()
            dtC.TableName = "PosizioniDMAG"
            dtC.Columns.Add("CIDA", GetType(System.String))
            dtC.Columns.Add("AnnoMese", GetType(System.String))
            dtC.Columns.Add("CodiceFiscaleAziendaDich", GetType(System.String))

            Dim oNodeTestataDMAG_Ass As XPath.XPathNodeIterator = GetNodesAssentiCCDMAG(nomefileCC)

            While oNodeTestataDMAG_Ass.MoveNext
                ' ToString on a navigator gives the node's text. If the element is missing,
                ' SelectSingleNode returns Nothing and this line throws.
                strCida = oNodeTestataDMAG_Ass.Current.SelectSingleNode("CIDA").ToString
                ' AnnoMeseDenuncia and CFAzienda are siblings of PosAgri, reached through its
                ' parent.
                AnnoMese = oNodeTestataDMAG_Ass.Current.SelectSingleNode("../AnnoMeseDenuncia").ToString
                CodiceFiscaleAziendaDich = oNodeTestataDMAG_Ass.Current.SelectSingleNode("../CFAzienda").ToString

                dtC.Rows.Add(strCida, AnnoMese, CodiceFiscaleAziendaDich)
            End While

            dsRitorno.Tables.Add(dtC)

            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Fine metodo"))

            Return dsRitorno
        End Function

        ''' <summary>
        ''' Gestisce la verifica che siano state ricevute tutte le richieste di Caratteristiche contributive
        ''' </summary>
        ''' <param name="xi">oggetto inteface con le info sulla specifica istanza del servizio</param>
        ''' <param name="inputFilePath"></param>
        ''' <param name="nomefileCC">nome del file contenete le richieste delle Caratteristiche Contributive</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function DMAGServiceOK(ByVal xi As UniEMensIndivAutoInterface, ByRef TimeStampRichiesta As DateTime, ByVal inputFilePath As String, ByRef nomefileCC As String, ByVal nomefileXSLTCC_Local As String) As Boolean
            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (inputFilePath={0}, nomefileCC={1}, nomefileXSLTCC_Local = {2})", inputFilePath, nomefileCC, nomefileXSLTCC_Local))

            Dim bEsito As Boolean
            Dim b2A_Val_Positivo As Boolean = True
            Dim historyApplied As Boolean = False
            'PRELIEVO solo Caratteristiche Contributive
            Dim fileResponse As String = ""
            ' CaricaFileDMAG throws on any service error, so False here means only that nothing
            ' needed requesting.
            bEsito = CaricaFileDMAG(xi, TimeStampRichiesta, inputFilePath, fileResponse)

            If bEsito Then
                'GENERAZIONE file DOM xml su cui leggere le contrattualizzazioni
                bEsito = InserisciDMAG_Uni(xi, nomefileCC, nomefileXSLTCC_Local, inputFilePath)
            Else
                ' With nothing to request, the input file is used unchanged as the result, and the
                ' step counts as successful.
                nomefileCC = inputFilePath
                bEsito = True
            End If

            If Not bEsito Then
                ' The error list is built from the transformed output, so it lists the PosAgri
                ' still missing after the transform.
                Dim ds As DataSet = GetDataSetErrori(nomefileCC)
                SaveDataSet(ds, xi.Ambiente.File_CCDMAGErrorResponsePath)
            End If
            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (bEsito={0})", bEsito))

            Return bEsito
        End Function

        ''' <summary>
        ''' restituisce tutti i node "*//PosAgri[not(CarContrPosAgri)]" cioè le assenze che non hanno le Caratteristiche Contributive
        ''' </summary>
        ''' <returns>un insieme di nodi</returns>
        ''' <remarks>Metodo generico, non specifico di un servizio</remarks>
        Public Overrides Function GetNodesAssentiCCDMAG(ByVal inputFilePath As String) As XPathNodeIterator

            Dim xpd As XPathDocument
            Dim xpe As XPathExpression
            Dim xpnav As XPathNavigator

            ' A malformed file throws XmlException here.
            xpd = New XPathDocument(inputFilePath)
            xpnav = xpd.CreateNavigator()
            ' '*' is the document element and '//' means any depth under it. A PosAgri is selected
            ' when it has no CarContrPosAgri child, or one whose text is empty.
            xpe = xpnav.Compile("*//PosAgri[not(CarContrPosAgri) or ((CarContrPosAgri) = '')]")
            If xpe Is Nothing Then
                Throw New Exception(String.Format("Il file ""{0}"" presenta errori di sintassi e/o non sembra essere un file XML valido.", System.IO.Path.GetFileName(inputFilePath)))
            End If
            Return xpnav.Select(xpe)

        End Function

        ''' <summary>
        ''' Restituisce il dataset caricato dal file indicato
        ''' </summary>
        ''' <param name="dsPath">File da caricare</param>
        ''' <returns>Un oggetto DataSet</returns>
        Public Overrides Function GetDataSet(ByVal dsPath As String) As Object

            Dim ds As New DataSet
            ' With no inline schema, ReadXml infers one, so every column comes back as String.
            ds.ReadXml(dsPath)

            Return ds

        End Function

        ''' <summary>
        ''' Salva il DataSet in un file sul file system.
        ''' </summary>
        ''' <param name="ds">DataSet da salvare</param>
        ''' <param name="dsPath">Percorso File assoluto</param>
        ''' <remarks></remarks>
        Public Overrides Sub SaveDataSet(ByVal ds As DataSet, ByVal dsPath As String)
            ' Written without a schema, so GetDataSet reads it back with inferred, untyped
            ' columns.
            ds.WriteXml(dsPath)
        End Sub

        Public Overrides Function InserisciDMAG_Uni(ByVal xi As UniEMensIndivAutoInterface, ByVal nomefileCC As String, ByVal nomefileXSLTCC As String, ByVal inputFilePath As String) As Boolean
            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (nomefileCC={0}, nomefileXSLTCC={1}, inputFilePath={2})", nomefileCC, nomefileXSLTCC, inputFilePath))

            Dim bRet As Boolean
            Dim oWrite As XmlWriter
            Dim settings As New XmlWriterSettings
            Dim xtrCC As Validatore.New2005.Transform = Nothing
            Try
                settings.Indent = True
                settings.IndentChars = ControlChars.Tab
                settings.OmitXmlDeclaration = False
                settings.Encoding = System.Text.Encoding.UTF8
                ' XmlWriter.Create overwrites an existing file, so nomefileCC is truncated even
                ' when the transform then fails. Output is tab-indented UTF-8 with an XML
                ' declaration.
                oWrite = XmlWriter.Create(nomefileCC, settings)

                xtrCC = New Validatore.New2005.Transform(nomefileXSLTCC)

                If Not IsNothing(xtrCC) Then
                    If xtrCC.TransformXML(inputFilePath, oWrite) Then
                        bRet = True
                    Else
                        bRet = False
                    End If
                End If

                oWrite.Close()
                oWrite = Nothing

            Catch ex As Exception
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ERR, ex)

                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
                xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                bRet = False
                ErrorHandler.Handler.Raise(True, Err.Number, "InserisciDMAG_Uni-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
            Finally
                If Not oWrite Is Nothing Then oWrite.Close()
                If Not xtrCC Is Nothing Then
                    xtrCC.Dispose()
                End If
            End Try

            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Fine metodo (esito={0})", bRet))
            Return bRet

        End Function

        ''' <summary>
        ''' Crea il dataset pronto a fare richeinzie al Web Service delle Caratteristiche contributive
        ''' </summary>
        ''' <param name="xi">oggetto contentente le informazioni sulla specifica istanza del programma richiamane</param>
        ''' <param name="inputFile">File path relativo al file che  contiene le assenze</param>
        ''' <param name="nomefileXSLTCIDA">file path relativo aldocumento xslt utile alla trasformazione</param>
        ''' <param name="fileXMLCCDS">target file path che conterrà il file trasformato</param>
        ''' <returns> il dataset pronto a fare richeinzie al Web Service delle Caratteristiche contributive</returns>
        ''' <remarks>Dato che è implementazione concreta dei metodi della classe base che sono generici non specifici di un servizio</remarks>
        Public Overrides Function GetDataSetCC(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFile As String, ByVal nomefileXSLTCIDA As String, ByVal fileXMLCCDS As String) As DataSet

            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (inputFile={0}, nomefileXSLTCIDA={1}, fileXMLCCDS={2})", inputFile, nomefileXSLTCIDA, fileXMLCCDS))

            Dim bEsito As Boolean
            Dim oWrite As XmlWriter
            Dim settings As New XmlWriterSettings
            Dim ds As DataSet
            Dim xtrCC As Validatore.New2005.Transform = Nothing
            ds = New DataSet
            Try
                settings.Indent = True
                settings.IndentChars = ControlChars.Tab
                settings.OmitXmlDeclaration = False
                settings.Encoding = System.Text.Encoding.UTF8
                ' Overwrites fileXMLCCDS on each run; CaricaFileDMAG passes
                ' File_CarContrDMAGPathDS.
                oWrite = XmlWriter.Create(fileXMLCCDS, settings)

                'trasforma il documento 
                xtrCC = New Validatore.New2005.Transform(nomefileXSLTCIDA)

                If Not IsNothing(xtrCC) Then
                    If xtrCC.TransformXML(inputFile, oWrite) Then
                        bEsito = True
                    Else
                        bEsito = False
                    End If
                End If

                ' The writer is closed before the Finally reads the file back, so ReadXml sees the
                ' flushed output.
                oWrite.Close()
                oWrite = Nothing

            Catch ex As Exception
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ERR, ex)

                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
                xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                bEsito = False
                ErrorHandler.Handler.Raise(True, Err.Number, "GetDataSetCC-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
            Finally
                If Not oWrite Is Nothing Then oWrite.Close()
                If Not xtrCC Is Nothing Then
                    ' Read only after a successful transform; otherwise the DataSet stays empty.
                    If bEsito Then ds.ReadXml(fileXMLCCDS)
                    xtrCC.Dispose()
                End If
            End Try
            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Fine metodo (esito={0})", bEsito))

            Return ds
        End Function

        'METODO PROVVISORIO
        Private Function ImpostaTabella(ByVal xi As UniEMensIndivAutoInterface) As DataTable
            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Inizio metodo"))

            'creazione tabella versamento
            Dim column As DataColumn
            ' An upper bound of 2 gives three elements, one per key column.
            Dim primaryColumns(2) As DataColumn
            Dim tbl As New DataTable
            Try
                column = New DataColumn()
                column.DataType = System.Type.GetType("System.String")
                column.ColumnName = "CIDA"
                tbl.Columns.Add(column)
                primaryColumns(0) = column

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.String")
                column.ColumnName = "AnnoMese"
                tbl.Columns.Add(column)
                primaryColumns(1) = column

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.String")
                column.ColumnName = "CodiceFiscaleAziendaDich"
                tbl.Columns.Add(column)
                primaryColumns(2) = column

                ' The composite key is CIDA + AnnoMese + CodiceFiscaleAziendaDich. Adding a row
                ' that repeats all three throws ConstraintException.
                tbl.PrimaryKey = primaryColumns

            Catch ex As Exception
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ERR, ex)

                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
                xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                tbl = Nothing
                ErrorHandler.Handler.Raise(True, Err.Number, "ImpostaTabella-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
            End Try

            PlainLogger.PlainLogger.Log(LOG_LEVEL.INFO, String.Format("Fine metodo"))
            Return tbl
        End Function

    End Class

End Namespace
