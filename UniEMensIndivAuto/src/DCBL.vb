' Checks that the local "Controlli" and "ControlliEMens" collections stay unchanged through a run,
' at a series of checkpoints. At the Start checkpoint it clears the shared cache and hashes every
' file listed in each collection's index. It then sends those hashes, with the index's version
' signature and the sender CF read from the input flow, to a remote WCF service, and stores them
' in the cache when the reply is OK. At later checkpoints that the cache flags enable, it reads
' the CF again from that checkpoint's file and rehashes the files locally. It then compares both
' against what Start saved. Start must therefore come first, and all callers in the process share
' the one static cache.
Imports System.Security.Cryptography
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Xml.XPath
Imports System.Security
Imports System.Xml
Imports System.Collections.Specialized
Imports System.ServiceModel
Imports System.Xml.Serialization

Public Class DCBL

#Region "Variables"

    'Memorizza le informazioni di integrità, oltre al Gruppo Controlli, devono essere memorizzati l'elenco dei checkpoint e il CF della Persona per la quale l'elaborazione è in esame.

    Private Shared _cache As New HashData

#End Region

#Region "Metodi internal/friend di scambio con la BL"

    ''' <summary>
    ''' Returns True only when "Controlli" and then "ControlliEMens" both pass, or when the
    ''' checkpoint is disabled. "ControlliEMens" is checked only if "Controlli" passed, so the first
    ''' failure ends the check.
    ''' </summary>
    Friend Shared Function VerificaIntegritaControlli(ByRef xi As XmlInterface.UniEMensIndivAutoInterface, _
                                               ByVal isEmens As Boolean, _
                                               ByVal checkPointID As DC_Checkpoints) As Boolean

        ' Clearing first keeps data from an earlier run in the same process from satisfying the
        ' comparisons of this one.
        If checkPointID = DC_Checkpoints.Start Then
            _cache.Clear()

            ' Both collections are verified online whatever isEmens is; isEmens only selects which
            ' XPath setting reads the CF and how messages name the flow.
            VerificaIntegritaControlli = VerificaIntegritaControlliWCF(xi, _
                                                                       isEmens, _
                                                                       checkPointID, _
                                                                       "Controlli", _
                                                                       xi.Ambiente.Folder_ControlliPath, _
                                                                       xi.Ambiente.File_IndexPath)

            If VerificaIntegritaControlli Then
                VerificaIntegritaControlli = VerificaIntegritaControlliWCF(xi, _
                                                                           isEmens, _
                                                                           checkPointID, _
                                                                           "ControlliEMens", _
                                                                           xi.Ambiente.Folder_ControlliEMensPath, _
                                                                           xi.Ambiente.File_IndexEMensPath)

            End If
        Else

            ' If the cache holds no checkpoint flags, for example because Start never stored a
            ' reply, CheckPointEnabled gives False and the check is skipped.
            If CheckPointEnabled(xi, checkPointID) Then
                VerificaIntegritaControlli = VerificaIntegritaControlliCache(xi, _
                                                                             isEmens, _
                                                                             checkPointID, _
                                                                             "Controlli", _
                                                                             xi.Ambiente.Folder_ControlliPath, _
                                                                             xi.Ambiente.File_IndexPath)

                If VerificaIntegritaControlli Then
                    VerificaIntegritaControlli = VerificaIntegritaControlliCache(xi, _
                                                                                 isEmens, _
                                                                                 checkPointID, _
                                                                                 "ControlliEMens", _
                                                                                 xi.Ambiente.Folder_ControlliEMensPath, _
                                                                                 xi.Ambiente.File_IndexEMensPath)
                End If
            Else
                ' The same text goes both to the log file and to the interface messages with a
                ' timestamp.
                PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                            String.Format("Checkpoint {0} (flusso {1}) disabilitato: verifica integrità controlli non effettuata.",
                                            checkPointID, _
                                            IIf(isEmens, "EMens", "UniEMens")))
                xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, _
                                            False, _
                                            String.Format("Checkpoint {0} (flusso {1}) disabilitato: verifica integrità controlli non effettuata.",
                                            checkPointID, _
                                            IIf(isEmens, "EMens", "UniEMens")))
                ' A disabled checkpoint counts as passed, so processing goes on without any local
                ' rehash.
                VerificaIntegritaControlli = True
            End If
        End If

    End Function

#End Region

#Region "Metodi private"

    ''' <summary>
    ''' Loads the whole XML file and returns the inner text of the first node matched by the XPath
    ''' in the app setting for the flow type. It never returns empty on failure: every error is
    ''' thrown to the caller.
    ''' </summary>
    Private Shared Function EstraiCFPersonaMittente(ByRef xi As XmlInterface.UniEMensIndivAutoInterface, _
                                                    ByVal isEmens As Boolean, _
                                                    ByVal xmlFilePath As String)

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Inizio metodo -- isEmens: {0} xmlFilePath: {1}", _
                                                  isEmens, _
                                                  xmlFilePath))

        ' Initial value; a successful read replaces it with the node text.
        EstraiCFPersonaMittente = String.Empty

        Dim xd As XmlDocument = New XmlDocument()

        Try
            xd.Load(xmlFilePath)

            ' The XPath comes from configuration, so a changed input schema needs only a new
            ' setting, not a code change.
            Dim cfPersonaMittente_XPath As String = _
            If(isEmens, _
                ConfigurationManager.AppSettings.Get("EMens_CFPersonaMittente_XPath"), _
                ConfigurationManager.AppSettings.Get("UniEMens_CFPersonaMittente_XPath"))

            ' If the XPath matches nothing, SelectSingleNode gives Nothing and reading InnerText
            ' throws; the general handler below turns that into an InvalidDataException.
            EstraiCFPersonaMittente = xd.SelectSingleNode(cfPersonaMittente_XPath).InnerText

        Catch ex As System.Xml.XmlException
            PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                        ex)

            xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore, _
                                        False, _
                                        String.Format("Errore di sintassi nel file {0}: {1}", _
                                                      xmlFilePath, _
                                                      ex.Message))
            xi.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori

            Throw ex

        Catch ex As Exception
            PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                        ex)

            ' The message names only the file name, not its folder, and adds " EMens" or "
            ' UniEMens" at the end.
            Throw New InvalidDataException(String.Concat("Il contenuto del file """ & Path.GetFileName(xmlFilePath), _
                                                          """ non sembra essere un flusso denunce valido secondo lo schema INPS") & IIf(isEmens, _
                                                                   " EMens", _
                                                                   " UniEMens"), _
                                           ex)
        Finally
            xd = Nothing

        End Try

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Fine metodo -- isEmens: {0} xmlFilePath: {1}", _
                                                  isEmens, _
                                                  xmlFilePath))
    End Function

    ''' <summary>
    ''' Online verification for one collection. It hashes the collection and builds the request,
    ''' then calls the service with retries and a fallback without proxy. On an OK reply it stores
    ''' the CF and the request/response in the cache. Failures in the hashing step are thrown
    ''' straight to the caller, because they happen before the Try below.
    ''' </summary>
    Private Shared Function VerificaIntegritaControlliWCF(ByRef xi As XmlInterface.UniEMensIndivAutoInterface, _
                                                  ByVal isEmens As Boolean, _
                                                  ByVal checkPointID As DC_Checkpoints, _
                                                  ByVal Collezione As String, _
                                                  ByVal collectionBasePath As String, _
                                                  ByVal indexFileLocalCompletePath As String) As Boolean

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Inizio metodo -- CheckPoint: {0} Collezione: {1} File indice: {2}", _
                                                  checkPointID, _
                                                  Collezione, _
                                                  indexFileLocalCompletePath))

        'NB: senza la valorizzazione del Gruppo Controlli non è possibile confrontare la versione e la firma con i dati memorizzati nell'INPS.DC

        VerificaIntegritaControlliWCF = True
        ' The request's HashList is filled in place by CalcolaHashCollezioneControlli through its
        ' ByRef array argument.
        Dim req = New WS_CC.IntegritaControlliRequest()
        Dim Versione As String = String.Empty

        'verifichiamo se è possibile calcolare l'HASH e, in caso positivo, quante / quali informazioni possiamo ottenere:
        '.GruppoControlli.Versione.PiattaformaMessaggioControlli - Valore di Enumerazione obbligatorio
        '.GruppoControlli.Versione.VersioneControlli - Valore di Enumerazione obbligatorio
        '.GruppoControlli.Versione.VersCtrl - Valore obbligatorio che rappresenta la firma (Hash di tipo SHA512 che codifica la sezione Versione+ChkLst+Files) che individua la versione di Controlli utilizzata

        VerificaIntegritaControlliWCF = CalcolaHashCollezioneControlli(Versione, collectionBasePath, indexFileLocalCompletePath, req.HashList)

        ' Hashing returns False, without throwing, when one of the XML, XSD or XSLT groups has no
        ' entries in the index. In that case the service is not called and the result is False,
        ' with no error message or return code set here.
        If VerificaIntegritaControlliWCF Then

            'Per ogni file presente nella sezione Files del file Versione deve essere popolata la struttura HashList in cui devono essere memorizzate le
            'informazioni Hash (nome file e firma) di ogni file controlli riferenziato nella sezione Files del file Versione.

            req.Collezione = Collezione
            ' Versione holds the VersCtrl text read from the index during hashing.
            req.Versione = Versione
            ' The CF is read from the UniEMens input file path for both flows; isEmens only
            ' changes the XPath. It reaches the cache only after an OK reply.
            Dim cfPersonaMittente As String = EstraiCFPersonaMittente(xi, isEmens, xi.Ambiente.File_UNIEMENSInputFilePath)
            req.CFPersonaMittente = cfPersonaMittente

            ' ResponseCert supplies the client certificate that is attached to every client
            ' created below.
            Dim certHelp As ResponseCert = New ResponseCert()

            Dim response As WS_CC.IntegritaControlliResponse = Nothing

            Try

                ' Budget: up to three direct calls. If the third direct call fails with a
                ' CommunicationException, up to three more follow with the proxy disabled, so at
                ' most six calls.
                Dim totcRetry As Integer = 3
                Dim chiamateEffettuate As Integer = 0
                ' Stays 0 unless the proxy-free fallback ran; the final call count is chosen from
                ' it.
                Dim icalldc As Integer = 0
                Dim icalldcLegacy As Integer = 0

                Dim retryDC As Boolean = True

                ' Repeats until a reply object arrives or the three direct attempts are used up.
                While (retryDC And icalldc < totcRetry)
                    Try
                        icalldc += 1

                        ' This callback is process-wide: from here on it judges every HTTPS server
                        ' certificate in the process, not only this client's.
                        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate

                        ' BindingWCFDC names the endpoint configuration; a new client is built and
                        ' disposed on every attempt.
                        Using client As New WS_CC.CaratteristicheContributiveClient(ConfigurationManager.AppSettings.Get("BindingWCFDC"))
                            client.ClientCredentials.ClientCertificate.Certificate = certHelp.Response

                            PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info,
                                                        String.Format("Chiamata #{0} a IntegritaControlli per Collezione ""{1}"", Versione ""{2}""",
                                                        icalldc,
                                                        Collezione, _
                                                        Versione))
                            xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, String.Format("Chiamata #{0} a IntegritaControlli per Collezione ""{1}"", Versione ""{2}""", icalldc, Collezione, Versione))

                            response = client.IntegritaControlli(req)

                            PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                                        "Chiamata a IntegritaControlli effettuata")
                            xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, "Chiamata a IntegritaControlli effettuata")

                        End Using

                        ' Any reply, OK or not, stops the retries, because its ErrorCode is judged
                        ' after the loop. A null reply on the third attempt also stops them.
                        If (response IsNot Nothing) Or (response Is Nothing And (icalldc = totcRetry)) Then
                            retryDC = False
                        End If
                    Catch commex As CommunicationException

                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                            commex)

                        ' Earlier communication failures only fall through to the wait and a new
                        ' direct attempt; only the third opens the proxy-free fallback.
                        If (icalldc = totcRetry) Then

                            'provo senza proxy
                            icalldcLegacy = 0
                            Dim retrylegacy As Boolean = True

                            ' Example: three direct failures, then a success on the second
                            ' fallback call, leave icalldc at 3 and icalldcLegacy at 2.
                            While ((retrylegacy) And (icalldcLegacy < totcRetry))

                                icalldcLegacy += 1

                                Using client As New WS_CC.CaratteristicheContributiveClient(ConfigurationManager.AppSettings.Get("BindingWCFDC"))

                                    ' The current default proxy is saved before it is replaced, so
                                    ' the Finally below can put it back even when the call throws.
                                    Dim proxy As System.Net.IWebProxy = System.Net.WebRequest.DefaultWebProxy

                                    Try
                                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                                                "Impostazione proxy di default")
                                        xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, "Impostazione proxy di default")

                                        ' A WebProxy with no address sends requests directly.
                                        ' While it is set, it is the default for the whole
                                        ' process.
                                        System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy()

                                        client.ClientCredentials.ClientCertificate.Certificate = certHelp.Response

                                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info,
                                                                    String.Format("Chiamata #{0} a IntegritaControlli per Collezione ""{1}"", Versione ""{2}""",
                                                                    icalldcLegacy,
                                                                    Collezione, _
                                                                    Versione))
                                        xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, String.Format("Chiamata #{0} a IntegritaControlli per Collezione ""{1}"", Versione ""{2}""", icalldcLegacy, Collezione, Versione))

                                        response = client.IntegritaControlli(req)

                                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                                                    "Chiamata a IntegritaControlli effettuata")
                                        xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, "Chiamata a IntegritaControlli effettuata")

                                        If (response IsNot Nothing) Or (response Is Nothing And (icalldcLegacy = totcRetry)) Then
                                            retrylegacy = False
                                        End If

                                    Catch ex As Exception

                                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                             ex)

                                    Finally
                                        'recupera il proxy di default
                                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                                                    "Ripristino proxy precedente")

                                        xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, "Ripristino proxy precedente")
                                        ' Restored after every fallback attempt, successful or
                                        ' not.
                                        System.Net.WebRequest.DefaultWebProxy = proxy

                                    End Try


                                End Using

                                ' The three-second wait comes only between fallback attempts,
                                ' never after the last one.
                                If ((retrylegacy) And (icalldcLegacy < totcRetry)) Then
                                    System.Threading.Thread.Sleep(3000)
                                End If

                            End While
                            ' With no answer from any attempt, the communication failure is raised.
                            If response Is Nothing Then Throw New Exception(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- " & commex.Message, commex)
                        End If

                    Catch ex As Exception

                        ' This handler covers failures other than communication ones. The thrown
                        ' exception at the end of the fallback is not caught here: it leaves the
                        ' Catch block and reaches the outer handler.
                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                                   ex)
                        ' On the third attempt the error is thrown again with a timestamp and the
                        ' method name added; on earlier attempts the loop retries.
                        If (icalldc = totcRetry) Then
                            'raise previous exception
                            Throw New Exception(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- " & ex.Message, ex)
                        End If

                    End Try

                    ' The wait happens only when another direct attempt will follow. After a
                    ' successful fallback, icalldc is already 3, so the loop ends without waiting.
                    If ((retryDC) And (icalldc < totcRetry)) Then
                        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    "Attesa di 3 secondi prima del prossimo tentativo")
                        xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, "Attesa di 3 secondi prima del prossimo tentativo")

                        System.Threading.Thread.Sleep(3000)
                    End If
                End While

                ' Reports the fallback count if the fallback ran, otherwise the direct count.
                ' Example: two failures and a success on the third direct call give 3.
                chiamateEffettuate = IIf(icalldcLegacy > 0, icalldcLegacy, icalldc)

                PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, String.Format("Fine metodo (totcRetry={0})", chiamateEffettuate))
                xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, String.Format("Fine metodo VerificaIntegritaControlliWCF (totcRetry={0})", chiamateEffettuate))

                ' Only the OK code fills the cache and passes. Any other code records the
                ' service's ErrorDescription as an error and returns False.
                If (response.ErrorCode = WS_CC.ReturnType.OK) Then
                    'conferma da KO del WCF di INPS
                    PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info,
                                                String.Format("Integrità Controlli ({0} versione {1}) verificata",
                                                Collezione, _
                                                Versione))

                    xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, True, String.Format("Integrità Controlli ({0} versione {1}) verificata", Collezione, Versione))

                    ' Kept so that later checkpoints can detect that the sender CF has changed
                    ' since Start.
                    _cache.CFPersonaMittente = cfPersonaMittente

                    ' Stored per collection name; VerificaIntegritaControlliCache later compares
                    ' fresh hashes against this entry through CompareTo.
                    _cache.SaveCollection(Collezione, _
                                          req, _
                                          response)

                    VerificaIntegritaControlliWCF = True

                Else

                    PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error,
                                                String.Format("Integrità Controlli ({0} versione {1}) NON verificata -- {2}",
                                                Collezione, _
                                                Versione, _
                                                response.ErrorDescription))

                    xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore, False, String.Format("Integrità Controlli ({0} versione {1}) NON verificata -- {2}", Collezione, Versione, response.ErrorDescription))
                    ' Errori marks the whole program run as failed, not just this check.
                    xi.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori

                    VerificaIntegritaControlliWCF = False
                End If

            Catch ex As Exception
                ' Any failure in the call phase is recorded on the interface and sets Errori. It
                ' is then raised again through the Err object with the same number, source and
                ' description, so the caller gets an exception.
                PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                            ex)

                xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore, False, ex.Message)
                xi.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori

                VerificaIntegritaControlliWCF = False

                Err.Raise(Err.Number, Err.Source, Err.Description)

            Finally

            End Try
        End If

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Fine metodo -- CheckPoint: {0} Collezione: {1}", _
                                                  checkPointID, _
                                                  Collezione))
    End Function

    ''' <summary>
    ''' Callback registered before each direct call: it accepts a server certificate only when the
    ''' platform reported no SSL policy errors.
    ''' </summary>
    Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        ValidateServerCertificate = (sslPolicyErrors = System.Net.Security.SslPolicyErrors.None)


    End Function


    ''' <summary>
    ''' Reads the index file and returns the first VersCtrl text under a Versione element through
    ''' collectionVersion. It hashes the XML, XSD and XSLT groups in that order into one dictionary
    ''' and copies it into hashCollection. It throws when the index or VersCtrl is missing. It
    ''' returns False when a group has no entries, and True only when all three groups yield files.
    ''' </summary>
    Private Shared Function CalcolaHashCollezioneControlli(ByRef collectionVersion As String, _
                                                           ByVal collectionBasePath As String, _
                                                           ByVal indexFileLocalCompletePath As String, _
                                                           ByRef hashCollection As WS_CC.HashInfo()) As Boolean

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Inizio metodo -- collectionVersion: {0} collectionBasePath: {1} indexFileLocalCompletePath: {2}", _
                                                  collectionVersion, _
                                                  collectionBasePath, _
                                                  indexFileLocalCompletePath))


        Try

            ' A missing index file is reported as an exception, not as False.
            If File.Exists(indexFileLocalCompletePath) Then

                Dim xpd As XPathDocument = New XPathDocument(indexFileLocalCompletePath)
                Dim xpn As XPathNavigator = xpd.CreateNavigator()
                Dim xpexPath As XPathExpression

                Dim xpni As XPathNavigator


                'la firma della versione viene dedotta dall'intero file di indice 
                xpexPath = xpn.Compile("*//Versione/VersCtrl")
                ' SelectSingleNode takes the first match in document order; any later VersCtrl
                ' nodes are ignored.
                xpni = xpn.SelectSingleNode(xpexPath)

                If (xpni IsNot Nothing) Then

                    collectionVersion = xpni.Value

                    'calcolo degli HASH
                    Dim fileCollection As StringDictionary = New StringDictionary()

                    'estrazione tipo = "XML"

                    If CalcolaHashGruppoControlli(xpn, collectionBasePath, "XML", fileCollection) Then

                        'estrazione tipo = "XSD"

                        If CalcolaHashGruppoControlli(xpn, collectionBasePath, "XSD", fileCollection) Then

                            'estrazione tipo = "XSLT"

                            If CalcolaHashGruppoControlli(xpn, collectionBasePath, "XSLT", fileCollection) Then

                                'restituzione della collezione
                                Dim i As Integer = 0

                                ' StringDictionary keeps keys in lower case and its enumeration
                                ' order is not the insertion order, so the file names sent are
                                ' lower-cased and their order in the array is not fixed.
                                For Each k As String In fileCollection.Keys
                                    ' The array grows by one slot per file, keeping earlier
                                    ' entries: with three files its length goes 1, 2, 3.
                                    ReDim Preserve hashCollection(i)

                                    hashCollection(i) = New WS_CC.HashInfo()
                                    hashCollection(i).FileName = k
                                    hashCollection(i).FileHash = fileCollection(k)
                                    i = i + 1
                                Next

                                CalcolaHashCollezioneControlli = True

                            End If
                        End If
                    Else
                        ' Leaves the Try with the result still at its default False; an empty XSD
                        ' or XSLT group reaches the same result by skipping the True assignment.
                        Exit Try
                    End If
                Else
                    Throw New Exception(String.Format("Il file indice ""{0}"" non contiene la sezione <Versione/> e/o il nodo <VersCtrl/>.", indexFileLocalCompletePath))
                End If
            Else
                Throw New Exception(String.Format("Il file indice ""{0}"" non è stato trovato.", indexFileLocalCompletePath))
            End If

        Catch ex As Exception
            ' The Finally logs the end, with the version if it was already read, whether the
            ' method succeeded or failed.
            Throw ex
        Finally
            PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                             String.Format("Fine metodo -- collectionVersion: {0} collectionBasePath: {1} indexFileLocalCompletePath: {2}", _
                                                           collectionVersion, _
                                                           collectionBasePath, _
                                                           indexFileLocalCompletePath))

        End Try

    End Function


    ''' <summary>
    ''' Selects every Nome under any element named Files plus the extension, for example FilesXSD.
    ''' For each one it builds the key "extension/name" and hashes the file at the base path joined
    ''' with that key. Example: base C:\Ctrl, extension XSD and Nome a.xsd give the key "XSD/a.xsd"
    ''' and the path C:\Ctrl\XSD/a.xsd. It returns True only when at least one node matched.
    ''' </summary>
    Private Shared Function CalcolaHashGruppoControlli(ByRef xpn As XPathNavigator, _
                                                      ByVal collectionBasePath As String, _
                                                      ByVal fileExtension As String, _
                                                      ByRef fileDictionary As StringDictionary) As Boolean
        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Inizio metodo -- collectionBasePath: {0} fileExtension: {1}", _
                                                  collectionBasePath, _
                                                  fileExtension))

        Try
            Dim strFileExtensionXPExp As String = String.Format("*//Files{0}/Nome", fileExtension)
            Dim xpexPath As XPathExpression = xpn.Compile(strFileExtensionXPExp)

            Dim xpni As XPathNodeIterator

            xpni = xpn.Select(xpexPath)

            ' With no matching node the result stays False, so an empty group stops the whole
            ' collection hash.
            If (xpni.Count > 0) Then

                While xpni.MoveNext()

                    Dim collFileName As String = String.Format("{0}/{1}", fileExtension, xpni.Current.Value)

                    Dim completeFileName As String = Path.Combine(collectionBasePath, collFileName)
                    Dim fileHash As String = String.Empty

                    ' CalcolaFileHash either returns True or throws, so in practice this Else
                    ' branch is not reached.
                    If CalcolaFileHash(completeFileName, fileHash) Then

                        ' The same name listed twice in a group, compared without regard to case,
                        ' makes Add throw, and that failure stops the hashing.
                        fileDictionary.Add(collFileName, fileHash)

                    Else
                        Throw New Exception(String.Format("Impossibile calcolare le informazioni di integrità per il file ""{0}""", completeFileName))
                    End If

                End While

                CalcolaHashGruppoControlli = True

            End If

        Catch ex As Exception
            Throw ex
        Finally
            PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                             String.Format("Fine metodo -- collectionBasePath: {0} fileExtension: {1}", _
                                                           collectionBasePath, _
                                                           fileExtension))

        End Try

    End Function

    ''' <summary>
    ''' Reads the whole file through WebClient, turning the path into a Uri so that a local absolute
    ''' path is read as a file URI. It returns the SHA-512 digest as uppercase hex without dashes:
    ''' 64 bytes give 128 characters, and bytes 0A FF would show as "0AFF". It returns True or
    ''' throws.
    ''' </summary>
    Friend Shared Function CalcolaFileHash(ByVal completeFileName As String, _
                                           ByRef fileHash As String) As Boolean

        Try
            Using client As WebClient = New WebClient()
                ' A relative path cannot be turned into an absolute Uri, so it throws here.
                Dim uriPath As Uri = New Uri(completeFileName)
                Dim dataBuffer As Byte() = client.DownloadData(uriPath)

                Using sha As SHA512 = SHA512.Create()

                    sha.ComputeHash(dataBuffer)
                    fileHash = BitConverter.ToString(sha.Hash).Replace("-", String.Empty).ToUpper()
                    sha.Clear()

                End Using

                CalcolaFileHash = True

            End Using

        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Reads the enable flags from the cached Checkpoints string: the first character is
    ''' CaratteristicheContributive, the second ControlliEstesi and the third Zippatura. Only "1"
    ''' enables a flag. Example: "101" enables the first and third and disables ControlliEstesi. If
    ''' the string is Nothing, every checkpoint, Start included, gives False.
    ''' </summary>
    Friend Shared Function CheckPointEnabled(ByRef xi As XmlInterface.UniEMensIndivAutoInterface, ByVal checkPointID As DC_Checkpoints)

        CheckPointEnabled = False

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                        String.Format("Inizio metodo -- checkPointID: {0}", _
                                                      checkPointID))


        If Not _cache.Checkpoints Is Nothing Then

            ' Any checkpoint value not listed here keeps the default False.
            Select Case checkPointID
                Case DC_Checkpoints.Start
                    CheckPointEnabled = True
                Case DC_Checkpoints.CaratteristicheContributive
                    ' A string shorter than the position read makes Substring throw, for example
                    ' "1" when checking Zippatura.
                    CheckPointEnabled = (0 = String.Compare("1", _cache.Checkpoints.Substring(0, 1)))
                Case DC_Checkpoints.ControlliEstesi
                    CheckPointEnabled = (0 = String.Compare("1", _cache.Checkpoints.Substring(1, 1)))
                Case DC_Checkpoints.Zippatura
                    CheckPointEnabled = (0 = String.Compare("1", _cache.Checkpoints.Substring(2, 1)))
            End Select

        Else
            ' Logged both to the log file and to the interface as information, not as an error,
            ' since the check is simply skipped.
            PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                                                        String.Format("La verifica integrità controlli appare disabilitata centralmente, nessun checkpoint è attivo."))

            xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info, False, "La verifica integrità controlli appare disabilitata centralmente, nessun checkpoint è attivo.")
        End If

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                        String.Format("Fine metodo -- checkPointID: {0}", _
                                                      checkPointID))

    End Function

    ''' <summary>
    ''' Local recheck at a later checkpoint. It picks the file for that checkpoint and verifies that
    ''' its sender CF equals the one cached at Start. It then rehashes the collection and lets the
    ''' cache compare the result with the hashes saved for that collection name. Start or an unknown
    ''' checkpoint is an error here.
    ''' </summary>
    Private Shared Function VerificaIntegritaControlliCache(ByRef xi As XmlInterface.UniEMensIndivAutoInterface, _
                                                       ByVal isEmens As Boolean, _
                                                       ByVal checkPointID As DC_Checkpoints, _
                                                       ByVal Collezione As String, _
                                                       ByVal collectionBasePath As String, _
                                                       ByVal indexFileLocalCompletePath As String) As Boolean

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Inizio metodo -- CheckPoint: {0} Collezione: {1} File indice: {2}", _
                                                  checkPointID, _
                                                  Collezione, _
                                                  indexFileLocalCompletePath))

        VerificaIntegritaControlliCache = True
        Dim inputFile As String = String.Empty

        Select Case checkPointID

            Case DC_Checkpoints.CaratteristicheContributive

                ' EMens and UniEMens flows read the CF from different receipt files at this
                ' checkpoint.
                inputFile = IIf(isEmens, _
                                 xi.Ambiente.File_RicevutaEMensPath, _
                                 xi.Ambiente.File_RicevutaPath)
            Case DC_Checkpoints.ControlliEstesi

                inputFile = xi.Ambiente.File_CheckControlliEstesiPath

            ' Zippatura reads the same file as ControlliEstesi.
            Case DC_Checkpoints.Zippatura

                inputFile = xi.Ambiente.File_CheckControlliEstesiPath

            Case Else

                PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                            String.Format("ATTENZIONE: si è cercato di chiamare VerificaIntegritaControlliCache in corrispondenza di un checkpoint non previsto {0}!", _
                                                          checkPointID))

                xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore, _
                                            False, _
                                            String.Format("ATTENZIONE: si è cercato di chiamare VerificaIntegritaControlliCache in corrispondenza di un checkpoint non previsto {0}!", _
                                                          checkPointID))

                ' Returning False also skips the CF and hash comparison below.
                xi.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
                VerificaIntegritaControlliCache = False
        End Select

        If VerificaIntegritaControlliCache Then

            Dim cfPersonaMittente As String = EstraiCFPersonaMittente(xi, isEmens, inputFile)

            ' This needs a CF stored by an OK reply at Start. The comparison is exact and
            ' case-sensitive.
            VerificaIntegritaControlliCache = _cache.CFPersonaMittente.Equals(cfPersonaMittente)

            If VerificaIntegritaControlliCache Then
                Dim Versione As String = String.Empty
                Dim hashList As WS_CC.HashInfo() = Nothing

                ' Hashing failures such as a missing index are thrown to the caller here, because
                ' this method has no Try.
                VerificaIntegritaControlliCache = CalcolaHashCollezioneControlli(Versione, collectionBasePath, indexFileLocalCompletePath, hashList)

                If VerificaIntegritaControlliCache Then
                    ' The result of the cache comparison is returned as is; a mismatch is not
                    ' logged or reported here.
                    VerificaIntegritaControlliCache = _cache.CompareTo(Collezione, hashList)

                End If
            Else
                PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Error, _
                                        String.Format("Il dato CFPersonaMittente risulta modificato durante il processo! Era ""{0}"" ed ora appare ""{1}"", l'elaborazione non può continuare.", _
                                                          _cache.CFPersonaMittente, cfPersonaMittente))

                xi.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore, False, String.Format("Il dato CFPersonaMittente risulta modificato durante il processo! Era ""{0}"" ed ora appare ""{1}"", l'elaborazione non può continuare.", _cache.CFPersonaMittente, cfPersonaMittente))
                xi.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
                VerificaIntegritaControlliCache = False
            End If
        End If

        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, _
                                    String.Format("Fine metodo -- CheckPoint: {0} Collezione: {1}", _
                                                  checkPointID, _
                                                  Collezione))

    End Function

#End Region

End Class
