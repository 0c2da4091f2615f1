' Requests missing contribution characteristics for PosSportSpet entries from a WCF service and
' merges them into the monthly declaration by XSLT. EnpalsServiceOK drives the flow.
' CaricaFileCarContrEnpals first selects the PosSportSpet nodes whose Denominazione is absent or
' empty, turns them into a keyed request DataSet, calls the service with retries and saves the
' answer to File_CarContrEnpalsPath. InserisciCarContr_Uni then transforms the input into
' nomefileCC. When no such nodes exist, the input file is used as it stands. Failures are gathered
' in the shared CCErrMsg list, which is cleared at the start of each load and, if it is not empty
' at the end, turns into a thrown exception.
Imports UniEMensIndivAuto.XmlInterface
Imports PlainLogger.PlainLogger
Imports ErrorHandler
Imports System.Threading
Imports Validatore.New2005
Imports System.IO
Imports System.Data
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Reflection
Imports System.ServiceModel
Imports System.Configuration
Imports System.Security.Cryptography.X509Certificates
Imports System.Net

Namespace ExtServices.CarContrExEnpals
Friend Class CarContrExEnpals
    Inherits CarContrExEnpalsBase

    ''' <summary>
    ''' Timestamped error lines, each of the form yyyyMMdd-HHmmss.fff/method -- text.
    ''' DeleteServiceResponseFile and CaricaFileCarContrEnpals both add to it, and it is cleared at
    ''' the start of every CaricaFileCarContrEnpals call, so entries added before that call do not
    ''' survive it.
    ''' </summary>
    Private _ccErrMsg As New List(Of String)
    Public ReadOnly Property CCErrMsg As List(Of String)
        Get
            Return _ccErrMsg
        End Get
    End Property

#Region "Interfaccia pubblica"

    ''' <summary>
    ''' True when a PosSportSpet element sits directly under /DenunceMensili/Azienda, whatever its
    ''' Denominazione; unlike GetNodesAssentiCCEnpals it looks at no other depth.
    ''' </summary>
    Public Overrides Function HasPosSportSpet(inputFilePath As String) As Boolean

        Return HasNode(inputFilePath, "/DenunceMensili/Azienda/PosSportSpet")

    End Function

    ''' <summary>
    ''' Builds the service request with one row per selected node: its CodiceGruppo, its
    ''' NumeroAttivita and the parent's AnnoMeseDenuncia, in the column order set by ImpostaTabella.
    ''' Each node needs both children and a parent AnnoMeseDenuncia; otherwise SelectSingleNode
    ''' returns Nothing and ToString fails.
    ''' </summary>
    Private Function GetRequestDataSet(xi As UniEMensIndivAutoInterface, nodes As XPathNodeIterator) As DataSet

        Log(LOG_LEVEL.INFO, "Inizio metodo")

        'Creazione del DataSet
        Dim requestDataSet As New DataSet

        'Imposto la struttura della tabella
        requestDataSet.Tables.Add(Me.ImpostaTabella(xi))

        ' The three values form the table's primary key, so two nodes with the same group,
        ' activity and month make Rows.Add throw a ConstraintException.
        Do While nodes.MoveNext()

            'Costruisco i parametri della chiamata
            Dim codiceGruppo As String = nodes.Current.SelectSingleNode("CodiceGruppo").ToString
            Dim numeroAttivita As String = nodes.Current.SelectSingleNode("NumeroAttivita").ToString
            Dim annoMeseDenuncia As String = nodes.Current.SelectSingleNode("../AnnoMeseDenuncia").ToString

            requestDataSet.Tables(0).Rows.Add(codiceGruppo, numeroAttivita, annoMeseDenuncia)

        Loop

        Log(LOG_LEVEL.INFO, "Fine metodo")

        Return requestDataSet


    End Function

    ''' <summary>
    ''' Removes the previous service response so a stale file is not read as a new answer.
    ''' File.Delete does not fail on a missing file, so the result is True whenever the file is
    ''' absent afterwards. On an exception the result is False, and the error is logged, flagged and
    ''' queued in CCErrMsg.
    ''' </summary>
    Public Overrides Function DeleteServiceResponseFile(xi As UniEMensIndivAutoInterface) As Boolean

        Log(LOG_LEVEL.INFO, "Inizio metodo")

        Dim DeleteServiceResponseFileOK As Boolean = False
        Dim serviceResponsePath As String = xi.Ambiente.File_CarContrEnpalsPath

        Try

            File.Delete(serviceResponsePath)
            DeleteServiceResponseFileOK = Not File.Exists(serviceResponsePath)

        Catch ex As Exception

            Log(LOG_LEVEL.ERROR, ex)
            xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
            xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            CCErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- Si è verificato un errore durante il tentativo di cancellazione preventiva del file " & serviceResponsePath & " (" & ex.Message & ")")

        End Try

        Log(LOG_LEVEL.INFO, "Fine metodo")

        Return DeleteServiceResponseFileOK

    End Function

    ''' <summary>
    ''' Returns True only when at least one node needs characteristics and the service answered with
    ''' a non-null DataSet. When nothing is missing it returns False without calling the service.
    ''' Any error recorded in CCErrMsg during the run ends in a generic exception instead of a
    ''' return value. serviceResponsePath is passed ByRef but is only logged here.
    ''' </summary>
    Private Function CaricaFileCarContrEnpals(xi As UniEMensIndivAutoInterface, inputFilePath As String, ByRef serviceResponsePath As String) As Boolean

        Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (inputFilePath={0}, serviceResponsePath={1})", inputFilePath, serviceResponsePath))

        Dim PAUSE_BEFORE_RETRY As Integer = 300
        Dim _nodes As XPathNodeIterator = Nothing

        Dim bOK As Boolean = False
        Dim sMessage As String = ""
        _ccErrMsg.Clear()
        Dim respCert As New ResponseCert
        Dim attesaLanciata As Boolean

        ' Three attempts in total. esitoChiamataPositivo means keep trying: it starts True and
        ' turns False once an answer arrives or the third attempt returns nothing.
        Dim tentativi As Integer = 3 '1 + 2 RETRY
        Dim numTentativo As Integer = 0
        Dim esitoChiamataPositivo As Boolean = True

        Try

            xi.Ambiente.EnsureFolder(xi.Ambiente.Folder_CarContrEnpalsPath, True)

            'controllo se ci sono assensi alle CC
            _nodes = Me.GetNodesAssentiCCEnpals(inputFilePath)
            ' With nothing missing, bOK stays False, no service call is made and EnpalsServiceOK
            ' falls back to the input file.
            If Not _nodes Is Nothing AndAlso _nodes.Count > 0 Then

                Log(LOG_LEVEL.INFO, String.Format("{0} CC da richiedere", _nodes.Count))
                xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("{0} CC da richiedere", _nodes.Count))

                bOK = True

            End If

            If bOK Then

                'Chiamo il Web service
                Dim requestDataset As DataSet = GetRequestDataSet(xi, _nodes)
                Dim answerDataSet As DataSet = Nothing

                If bOK Then

                    bOK = False

                    Dim bChiamataACarcontr2 As Boolean = False
                    Dim bPresenti = True

                    If bPresenti Then

                        ' Only the WCF service is supported, and only when the interrogation file
                        ' contains RootCall/WS_PosSportSpet. Otherwise the NotImplementedException
                        ' below is caught by the outer Catch and becomes a CCErrMsg entry.
                        bChiamataACarcontr2 = HasNode(xi.Ambiente.File_InterrogazioneCCPath, "RootCall/WS_PosSportSpet")

                        If bChiamataACarcontr2 Then

                            Do While esitoChiamataPositivo And numTentativo < tentativi

                                Try
                                    numTentativo = numTentativo + 1

                                    ' ServicePointManager is process-wide, so this callback also
                                    ' governs every HTTPS connection the process opens afterwards.
                                    ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate

                                    ' The binding name comes from the BindingWCF app setting, and
                                    ' the client certificate comes from ResponseCert.Response.
                                    Using cc As New WS_CC.CaratteristicheContributiveClient(ConfigurationManager.AppSettings.Get("BindingWCF"))

                                        cc.ClientCredentials.ClientCertificate.Certificate = respCert.Response
                                        Log(LOG_LEVEL.INFO, String.Format("Chiamata #{0} a CarContrPosSportSpett (WCF)", numTentativo))
                                        xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("Chiamata #{0} a CarContrPosSportSpett (WCF)", numTentativo))

                                        answerDataSet = cc.CarContrPosSportSpett(requestDataset)

                                        Log(LOG_LEVEL.INFO, "Chiamata a CarContrPosSportSpett effettuata")
                                        xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, "Chiamata a CarContrPosSportSpett effettuata")
                                    End Using

                                    ' Ends the loop on any non-null answer, even one with no rows,
                                    ' or on a null answer at the last attempt; a null answer on
                                    ' attempt 1 or 2 leads to another try.
                                    If Not (answerDataSet Is Nothing) Or (answerDataSet Is Nothing And numTentativo = tentativi) Then
                                        esitoChiamataPositivo = False
                                    End If

                                Catch ex As Exception
                                    Log(LOG_LEVEL.ERROR, ex)
                                    xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
                                    xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori

                                    ' Exceptions on attempts 1 and 2 are logged and swallowed so
                                    ' the loop retries; the third is rethrown to the outer Catch,
                                    ' which records it with the attempt count.
                                    If numTentativo = tentativi Then
                                        Throw ex
                                    End If

                                End Try

                                ' Example: attempt 1 throws, attempt 2 returns Nothing and attempt
                                ' 3 returns data. That gives two 3-second pauses, 6 seconds of
                                ' waiting in all, and numTentativo ends at 3. No pause follows the
                                ' last attempt.
                                If esitoChiamataPositivo And numTentativo < tentativi Then
                                    Log(LOG_LEVEL.INFO, "Attesa di 3 secondi prima del prossimo tentativo")
                                    xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, "Attesa di 3 secondi prima del prossimo tentativo")
                                    Thread.Sleep(3000)
                                End If

                            Loop

                            If answerDataSet Is Nothing Then
                                Log(LOG_LEVEL.ERROR, String.Format("WS_CC.CarContrPosSportSpett ha tornato dati nulli dopo {0} tentativi", numTentativo))
                                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, String.Format("WS_CC.CarContrPosSportSpett ha tornato dati nulli dopo {0} tentativi", numTentativo))
                                xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                                CCErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- La chiamata al metodo WS_CC.CarContrPosSportSpett ha tornato dati nulli (dopo " & numTentativo.ToString & " tentativi).")
                            End If

                        Else
                            '15/02/2022 Il vecchio web service CC (Az090) non è più supportato e viene usato solo se la business rule dice di farlo
                            '           Se mai dovesse essere un giorno soddisfatta quella condizione occorre scrivere qua la nuova chiamata 
                            '           al web service CC (Az090)

                            Throw New NotImplementedException("Le chiamate al vecchio web service CC (AZ090) non sono più supportate!")

                        End If

                    End If

                    ' True even when the answer has no rows; the file below is written only when
                    ' Tables(0) has at least one row.
                    bOK = (Not (answerDataSet Is Nothing))

                End If

                If Not answerDataSet Is Nothing AndAlso answerDataSet.Tables(0).Rows.Count > 0 Then

                    SaveDataSet(answerDataSet, xi.Ambiente.File_CarContrEnpalsPath)

                    Log(LOG_LEVEL.INFO, String.Format("Dataset con i risultati scritto sul file {0}", xi.Ambiente.File_CarContrEnpalsPath))
                    xi.AddMessaggioConTimestamp(GravitaMessaggio.INFO, True, String.Format("Dataset con i risultati scritto sul file {0}", xi.Ambiente.File_CarContrEnpalsPath))

                End If

            End If

        Catch ex As Exception

            Log(LOG_LEVEL.ERROR, ex)
            xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
            xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            CCErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & New StackFrame().GetMethod().Name & " -- " & ex.Message & " (dopo " & numTentativo.ToString & " tentativi)")

        End Try

        ' Errors collected anywhere above, including a rethrown third failure, stop the run here.
        ' Each entry is shown to the user and a generic exception is thrown, so the Return below
        ' is reached only when no error was recorded.
        If CCErrMsg.Count > 0 Then

            Dim sErrMsg = "Si è verificato un problema nel recupero delle Caratteristiche Contributive. L'elaborazione non può continuare. Si prega di ripetere l'operazione."

            xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, sErrMsg)

            For Each errMsg As String In CCErrMsg
                xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, errMsg)
            Next

            xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            Throw New Exception(sErrMsg)

        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Accepts the server certificate only when the TLS handshake reported no SSL policy errors.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Reads nomefileCC and lists, in a table named PosSportSpet, the nodes that still have no
    ''' Denominazione after the merge. Unlike ImpostaTabella it sets no primary key, so repeated
    ''' triples are kept.
    ''' </summary>
    Private Function GetDataSetErrori(nomefileCC As String) As DataSet

        Log(LOG_LEVEL.INFO, String.Format("Inizio metodo"))

        Dim ds As New DataSet
        Dim dtErrori As New DataTable
        dtErrori.TableName = "PosSportSpet"
        dtErrori.Columns.Add("CodiceGruppo", GetType(String))
        dtErrori.Columns.Add("NumeroAttivita", GetType(String))
        dtErrori.Columns.Add("Periodo", GetType(String))

        Dim nodes As XPathNodeIterator = GetNodesAssentiCCEnpals(nomefileCC)
        Do While nodes.MoveNext()

            Dim CodiceGruppo As String = nodes.Current.SelectSingleNode("CodiceGruppo").ToString
            Dim NumeroAttivita As String = nodes.Current.SelectSingleNode("NumeroAttivita").ToString
            Dim Periodo As String = nodes.Current.SelectSingleNode("../AnnoMeseDenuncia").ToString

            dtErrori.Rows.Add(CodiceGruppo, NumeroAttivita, Periodo)

        Loop

        ds.Tables.Add(dtErrori)

        Log(LOG_LEVEL.INFO, String.Format("Fine metodo"))

        Return ds

    End Function

    ''' <summary>
    ''' nomefileCC is both input and output. After a successful load it names the file the XSLT
    ''' writes; when nothing was missing it is overwritten with inputFilePath and the result is
    ''' True. Exceptions thrown by the load propagate to the caller.
    ''' </summary>
    Public Overrides Function EnpalsServiceOK(xi As UniEMensIndivAutoInterface, inputFilePath As String, ByRef nomefileCC As String, nomefileXSLTCC_Local As String) As Boolean

        Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (inputFilePath={0}, nomefileCC={1}, nomefileXSLTCC_Local = {2})", inputFilePath, nomefileCC, nomefileXSLTCC_Local))

        Dim bOK As Boolean = True

        Dim bHaAssenti As Boolean = False

        Dim _serviceResponsePath As String = ""

        bOK = Me.CaricaFileCarContrEnpals(xi, inputFilePath, _serviceResponsePath)

        'Inserito il controllo sugli assensi perchè nel caso non fossero presenti non deve
        'essere richiamato l'inserimento delle CC

        If bOK Then

            bOK = Me.InserisciCarContr_Uni(xi, nomefileCC, nomefileXSLTCC_Local, inputFilePath)

        Else

            'Non ci sono CC mancanti: si usa direttamente il file di input
            nomefileCC = inputFilePath
            bOK = True

        End If

        ' Reached only when the transform reported failure; the still-missing entries of
        ' nomefileCC are saved to File_CCEnpalsErrorResponsePath.
        If Not bOK Then

            Dim dsErrori As DataSet = GetDataSetErrori(nomefileCC)

            SaveDataSet(dsErrori, xi.Ambiente.File_CCEnpalsErrorResponsePath)

        End If

        Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (bEsito={0})", bOK))

        Return bOK

    End Function

    ''' <summary>
    ''' Selects, from the document element down, every PosSportSpet at any depth whose Denominazione
    ''' child is missing or empty; these are the entries the service must fill.
    ''' </summary>
    Public Overrides Function GetNodesAssentiCCEnpals(inputFilePath As String) As System.Xml.XPath.XPathNodeIterator
        Dim docX As New XPathDocument(inputFilePath)
        Dim cercaAssentiCC As XPathExpression
        Dim navigatorX As XPathNavigator = docX.CreateNavigator()

        'NUOVA GESTIONE ASSENSI CC
        cercaAssentiCC = navigatorX.Compile("*//PosSportSpet[not(Denominazione) or (Denominazione='')]")

        If cercaAssentiCC Is Nothing Then
            Throw New Exception(String.Format("Il file ""{0}"" presenta errori di sintassi e/o non sembra essere un file XML valido.", System.IO.Path.GetFileName(inputFilePath)))
        End If

        Return navigatorX.Select(cercaAssentiCC)
    End Function

    ''' <summary>
    ''' True when at least one PosSportSpet lacks a Denominazione, which is the same test
    ''' CaricaFileCarContrEnpals uses to decide whether to call the service.
    ''' </summary>
    Public Overrides Function AssentiCCEnpals(inputFilePath As String) As Boolean
        'Inserito il controllo sugli assensi perchè nel caso non fossero
        'presenti non deve essere richiamato l'inserimento delle CC

        If GetNodesAssentiCCEnpals(inputFilePath).Count > 0 Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Reads a DataSet from XML, inferring its schema; it pairs with SaveDataSet, which writes the
    ''' data without a schema.
    ''' </summary>
    Public Overrides Function GetDataSet(dsPath As String) As Object
        Dim ds As New DataSet
        ds.ReadXml(dsPath)

        Return ds
    End Function

    Public Overrides Sub SaveDataSet(ds As DataSet, dsPath As String)

        ds.WriteXml(dsPath)

    End Sub

    ''' <summary>
    ''' Applies the XSLT at nomefileXSLTCC to fileValidato and writes the result to nomefileCC,
    ''' which is created or overwritten as UTF-8 with tab indentation and an XML declaration. The
    ''' result is the outcome of TransformXML, or False on an exception.
    ''' </summary>
    Public Overrides Function InserisciCarContr_Uni(xi As UniEMensIndivAutoInterface, nomefileCC As String, nomefileXSLTCC As String, fileValidato As String) As Boolean

        Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (nomefileCC={0}, nomefileXSLTCC={1}, fileValidato={2})", nomefileCC, nomefileXSLTCC, fileValidato))

        Dim bOK As Boolean
        Dim esito As Boolean
        Dim t As Transform = Nothing
        Dim xw As XmlWriter = Nothing

        Try

            Dim xwSettings As New XmlWriterSettings
            xwSettings.Indent = True
            xwSettings.IndentChars = New String(CType(vbTab, Char), 1)
            xwSettings.OmitXmlDeclaration = False
            xwSettings.Encoding = System.Text.Encoding.UTF8
            xw = XmlWriter.Create(nomefileCC, xwSettings)
            t = New Transform(nomefileXSLTCC)

            If Not IsNothing(t) Then

                If t.TransformXML(fileValidato, xw, Nothing) Then
                    esito = True
                Else
                    esito = False
                End If

            End If

            ' After a normal close the writer is set to Nothing, so the Finally block does not
            ' close it again; on an exception Finally closes it and disposes the transform.
            xw.Close()
            xw = Nothing

        Catch ex As Exception

            Log(LOG_LEVEL.ERROR, ex)
            xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
            xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            esito = False

            Handler.Raise(True, Err.Number, "InserisciCarContr_Uni-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)

        Finally


            If Not xw Is Nothing Then xw.Close()
            If Not t Is Nothing Then t.Dispose()

        End Try

        bOK = esito

        Log(LOG_LEVEL.INFO, String.Format("Fine metodo (esito={0})", bOK))


        Return bOK

    End Function

    ''' <summary>
    ''' Defines the request table: three string columns, CodiceGruppo, NumeroAttivita and Periodo,
    ''' that together form the primary key, so each combination may appear only once.
    ''' </summary>
    Private Function ImpostaTabella(xi As UniEMensIndivAutoInterface) As DataTable

        Log(LOG_LEVEL.INFO, String.Format("Inizio metodo"))

        Dim tabella As System.Data.DataTable = New System.Data.DataTable
        Dim colonna As System.Data.DataColumn
        Dim chiave(2) As System.Data.DataColumn
        Try

            colonna = New System.Data.DataColumn()
            colonna.DataType = System.Type.GetType("System.String")
            colonna.ColumnName = "CodiceGruppo"
            tabella.Columns.Add(colonna)
            chiave(0) = colonna
            colonna = New System.Data.DataColumn()
            colonna.DataType = System.Type.GetType("System.String")
            colonna.ColumnName = "NumeroAttivita"
            tabella.Columns.Add(colonna)
            chiave(1) = colonna
            colonna = New System.Data.DataColumn()
            colonna.DataType = System.Type.GetType("System.String")
            colonna.ColumnName = "Periodo"
            tabella.Columns.Add(colonna)
            chiave(2) = colonna
            tabella.PrimaryKey = chiave

        Catch ex As Exception

            Log(LOG_LEVEL.ERROR, ex)
            xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
            xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ' The table is dropped before the error goes to Handler.Raise; if that call returns,
            ' the caller receives Nothing.
            tabella = Nothing
            Handler.Raise(True, Err.Number, "ImpostaTabella-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)

        End Try

        Log(LOG_LEVEL.INFO, String.Format("Fine metodo"))

        Return tabella

    End Function

#End Region

End Class
End Namespace
