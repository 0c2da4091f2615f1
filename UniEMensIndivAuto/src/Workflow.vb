' Drives one UniEMens or EMens declaration through its processing chain using XSLT transforms, XSD
' validation and external control-card services, passing intermediate files from step to step
' through paths held in _xi.Ambiente. RecuperaCC chains four service steps and publishes the final
' file in File_CheckControlliEstesiPath. It also fills two fields. ControlliOK, RicevutaOK,
' ImpostaFileOutput and ScriviContenutoUniEM read that path and those fields, so on one instance
' they depend on RecuperaCC having run first. SecurityOK turns the checked data into stamped
' copies and, in Esecuzione mode, a zipped, encrypted and signed receipt. ImpostaPercorsoOutput,
' ScriviContenutoUniEM and ExportCCData then place readable copies, an HTML distinta and CSV/HTML
' exports in the output folder. Outer catch blocks, except in ImpostaTCTL, record a message on _xi
' and set RitornoProgramma to Errori.
Imports PlainLogger.PlainLogger
Imports UniEMensIndivAuto.Utils
Imports UniEMensIndivAuto.XmlInterface
Imports UniEMensIndivAuto.MainModule

#Region "Imports"
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Configuration
Imports System.Threading

Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Xml.Serialization


Imports INPSEXTXSLT

Imports System.Globalization

#End Region

Imports System.Reflection
Imports Utilities

Public Class Workflow
    ''' <summary>
    ''' Supplies every file and folder path through its Ambiente, collects timestamped messages and
    ''' carries the overall return code. Some methods rewrite Ambiente paths, such as
    ''' File_CheckControlliEstesiPath and File_FileToTransmitPath, and later methods read them.
    ''' </summary>
    Private _xi As UniEMensIndivAuto.XmlInterface.UniEMensIndivAutoInterface

    ''' <summary>
    ''' Shared by ImpostaTCTL, RicevutaOK, ControlliOK, ImpostaFileOutput and SbinatoreOK. Each of
    ''' them assigns a new Transform and disposes it in its Finally, so these methods must run one
    ''' at a time on an instance.
    ''' </summary>
    Private WithEvents m_TR As Validatore.New2005.Transform
    ''' <summary>
    ''' Used only by ValidaOK, which creates a new validator and disposes it on every call.
    ''' </summary>
    Private WithEvents m_VV As Validatore.New2005.Validatore

    ''' <summary>
    ''' True for EMens input. Every IIf on it picks the EMens stylesheet, schema, version block or
    ''' output path instead of the UniEMens one.
    ''' </summary>
    Private _isEMens As Boolean
    ''' <summary>
    ''' Filled through PosizioniDMAGOK's ByRef argument during RecuperaCC and read by RicevutaOK as
    ''' DataPrelievoCarContr. Until RecuperaCC runs it holds DateTime's default value.
    ''' </summary>
    Private TimeStampRichiestaCCDMAG As DateTime

    'Eventually used by other workflow methods to pass the required value between sub-methods calls (might be the same file given in input or not, depends on execution)
    Private OutputCCFilePath As String

    ''' <summary>
    ''' Only stores the interface and the format flag; no file is touched until a workflow method
    ''' runs.
    ''' </summary>
    Sub New(ByVal xi As UniEMensIndivAuto.XmlInterface.UniEMensIndivAutoInterface, ByVal isEMens As Boolean)
        _xi = xi
        _isEMens = isEMens
    End Sub

#Region "Metodi principali"

    ''' <summary>
    ''' Transforms File_UNIEMENSInputFilePath with the TCTL stylesheet for the current format into
    ''' File_TCTLPath. It returns True only when TransformXML reports success. On an exception it
    ''' logs, clears Err and returns False without rethrowing. RicevutaOK and the service steps
    ''' instead hand errors to ErrorHandler.
    ''' </summary>
    Public Function ImpostaTCTL() As Boolean
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Inizio metodo: IN={0} TRANS={1} OUT={2}", _xi.Ambiente.File_UNIEMENSInputFilePath, _xi.Ambiente.File_XSLTTCTLPath, _xi.Ambiente.File_TCTLPath))
        Dim wr As XmlWriter = Nothing
        Try
            Dim wrs As New XmlWriterSettings
            With wrs
                .Indent = True
                .IndentChars = ControlChars.Tab
                .OmitXmlDeclaration = False
                .Encoding = System.Text.Encoding.UTF8
            End With

            ' The writer creates File_TCTLPath before the transform starts; the Finally closes it
            ' on every path that did not already close it.
            wr = XmlWriter.Create(_xi.Ambiente.File_TCTLPath, wrs)
            '*******************************************
            m_TR = New Validatore.New2005.Transform(IIf(_isEMens, _xi.Ambiente.File_XSLTTCTLEMensPath, _xi.Ambiente.File_XSLTTCTLPath))
            If Not IsNothing(m_TR) Then
                If m_TR.TransformXML(_xi.Ambiente.File_UNIEMENSInputFilePath, wr, Nothing) Then
                    ImpostaTCTL = True
                    ' Closing and clearing wr here flushes the output on success and keeps the
                    ' Finally from closing it a second time.
                    wr.Close()
                    wr = Nothing
                Else
                    ImpostaTCTL = False
                End If
            End If
            '*******************************************
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            Err.Clear()
            ImpostaTCTL = False
        Finally
            If wr IsNot Nothing Then wr.Close()
            If m_TR IsNot Nothing Then
                m_TR.Dispose()
            End If
        End Try
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

    ''' <summary>
    ''' Validates myFileDaValidare against fileXSD, and the validator writes its report to
    ''' File_LOGPath. The XmlTextWriter recreates that file on every call, so a later ValidaOK, for
    ''' example inside GeneraUEmensRicevuta, replaces the log ControlliOK produced. The result is
    ''' the validator's verdict. Exceptions are not turned into False: they are recorded and
    ''' rethrown.
    ''' </summary>
    Public Function ValidaOK(ByVal fileXSD As String, ByVal myFileDaValidare As String) As Boolean
        Dim xtW As XmlTextWriter = Nothing
        ValidaOK = True
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Inizio metodo: IN={0} XSD={1} OUT={2}", myFileDaValidare, fileXSD, _xi.Ambiente.File_LOGPath))
        Try
            xtW = New System.Xml.XmlTextWriter(_xi.Ambiente.File_LOGPath, System.Text.Encoding.UTF8)
            '*****************************************************

            m_VV = New Validatore.New2005.Validatore(fileXSD)
            If Not IsNothing(m_VV) Then
                If Not m_VV.Validate(myFileDaValidare, xtW) Then
                    ValidaOK = False
                Else
                    ValidaOK = True
                End If
            End If
            ' Flushes the report before the Finally closes the writer, so the whole report is on
            ' disk once the method returns.
            xtW.Flush()

            '*****************************************************
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            ValidaOK = False
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ' The new exception prefixes the original message and keeps the original as
            ' InnerException, which DumpException in the caller's catch unrolls again.
            Throw New System.Xml.XmlException(String.Format("Si è verificato un errore durante la validazione dello Schema di IN: {0}", ex.Message), ex)
        Finally
            If Not m_VV Is Nothing Then
                m_VV.Dispose()
            End If
            If Not xtW Is Nothing Then
                xtW.Close()
            End If
            xtW = Nothing
        End Try
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

    ''' <summary>
    ''' Only the Create factory is invoked and the returned instance is discarded, so all the work
    ''' of this check happens inside Create. With no Try here, an exception from Create reaches the
    ''' caller directly.
    ''' </summary>
    Public Sub CheckEvaluationVersion()
        Dim cc = ExtServices.CarContrDMAG.CarContrDMAGBase.Create()
    End Sub

    ''' <summary>
    ''' Runs one of two receipt stages, chosen by comparing fileXslt with the local receipt
    ''' stylesheet path. On a match it transforms File_CheckControlliEstesiPath into the Ricevuta
    ''' file; otherwise it transforms that Ricevuta file into the RicevutaOK file, so the local
    ''' stage must run first. For UniEMens, passing File_XSLTLocalRicevutaOKPath writes
    ''' File_RicevutaPath. Any other stylesheet reads File_RicevutaPath and writes
    ''' File_RicevutaOKPath.
    ''' </summary>
    Public Function RicevutaOK(ByVal fileXslt As String, ByVal daValidare As Boolean) As Boolean
        Dim wr As XmlWriter = Nothing

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Inizio metodo (fileXslt={0}, daValidare={1})", fileXslt, daValidare))
        Try
            Dim args As XsltArgumentList = New XsltArgumentList()
            If (daValidare) Then
                ' XSLTArgument serves only as a name/value pair. AddParam stores the current
                ' value, so reusing arg for the next parameter leaves earlier ones unchanged.
                Dim arg As Validatore.XSLTArgument
                arg.Name = "vers"
                arg.Value = IIf(_isEMens, _xi.Ambiente.EMensIndex.Versione.VersCtrl, _xi.Ambiente.UniEmensIndex.Versione.VersCtrl)
                args.AddParam(arg.Name, "", arg.Value)

                arg.Name = "versprot"
                arg.Value = IIf(_isEMens, _xi.Ambiente.EMensIndex.Versione.VersProt, _xi.Ambiente.UniEmensIndex.Versione.VersProt)
                args.AddParam(arg.Name, "", arg.Value)

                arg.Name = "verssftw"
                arg.Value = IIf(_isEMens, _xi.Ambiente.EMensIndex.Versione.VersSFTW, _xi.Ambiente.UniEmensIndex.Versione.VersSFTW)
                args.AddParam(arg.Name, "", arg.Value)
                If (daValidare) Then
                    arg.Name = "DataPrelievoCarContr"
                    ' DateTime.ToString uses the current culture's format, so the text of this
                    ' parameter follows regional settings. The value itself is the one RecuperaCC
                    ' stored through PosizioniDMAGOK.
                    arg.Value = TimeStampRichiestaCCDMAG.ToString()
                    args.AddParam(arg.Name, "", arg.Value)
                End If
            End If

            ' Without daValidare the argument list stays empty and the stylesheet runs with its
            ' own parameter defaults.
            Dim WrSettings As New XmlWriterSettings
            With WrSettings
                .Indent = True
                .IndentChars = ControlChars.Tab
                .OmitXmlDeclaration = False
                .Encoding = System.Text.Encoding.UTF8
            End With

            Dim NomefileRicevutaOKLocalStylesheet As String = IIf(_isEMens, _xi.Ambiente.File_XSLTLocalRicevutaOKEMensPath, _xi.Ambiente.File_XSLTLocalRicevutaOKPath)
            Dim NomeFileOutput As String = IIf(_isEMens, _xi.Ambiente.File_RicevutaEMensPath, _xi.Ambiente.File_RicevutaPath)
            Dim NomeFileOutputOK As String = IIf(_isEMens, _xi.Ambiente.File_RicevutaOKEMensPath, _xi.Ambiente.File_RicevutaOKPath)

            ' Plain string equality on paths decides the stage, so an equivalent path spelled
            ' differently selects the second stage.
            If fileXslt = NomefileRicevutaOKLocalStylesheet Then
                wr = XmlWriter.Create(NomeFileOutput, WrSettings)
            Else
                wr = XmlWriter.Create(NomeFileOutputOK, WrSettings)
            End If

            '*******************************************
            PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("IN={0} TRANS={1} OUT={2}",
                                                          IIf(fileXslt = NomefileRicevutaOKLocalStylesheet, _xi.Ambiente.File_UNIEMENSInputFilePath, NomeFileOutput),
                                                          fileXslt,
                                                          IIf(fileXslt = NomefileRicevutaOKLocalStylesheet, NomeFileOutput, NomeFileOutputOK)
                                                          ))

            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True,
                                         String.Format("IN={0} TRANS={1} OUT={2}",
                                                       IIf(fileXslt = NomefileRicevutaOKLocalStylesheet, _xi.Ambiente.File_UNIEMENSInputFilePath, NomeFileOutput),
                                                       fileXslt,
                                                       IIf(fileXslt = NomefileRicevutaOKLocalStylesheet, NomeFileOutput, NomeFileOutputOK)
                                                       ))

            ' A fresh Transform is built for each call and disposed in the Finally whether or not
            ' the transform succeeded.
            m_TR = New Validatore.New2005.Transform(fileXslt)
            If Not IsNothing(m_TR) Then
                ' The input follows the stage: the file published by RecuperaCC for the local
                ' stage, the freshly written Ricevuta file for the second.
                If m_TR.TransformXML(IIf(fileXslt = NomefileRicevutaOKLocalStylesheet, _xi.Ambiente.File_CheckControlliEstesiPath, NomeFileOutput), wr, args) Then
                    RicevutaOK = True
                    wr.Close()
                    wr = Nothing
                Else
                    RicevutaOK = False
                End If
                ' With daValidare, a successful transform is followed by validating NomeFileOutputOK
                ' against the receipt schema, whichever stage ran.
                If daValidare AndAlso RicevutaOK Then
                    RicevutaOK = ValidaOK(IIf(_isEMens, _xi.Ambiente.File_XSDLocalRicevutaEMens_Path, _xi.Ambiente.File_XSDLocalRicevuta_Path), NomeFileOutputOK)
                End If
            End If
            '********************************************
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            RicevutaOK = False
            ' After the failure is recorded, the Err details go to ErrorHandler with the method
            ' name prefixed to the source. The False assigned above is the return value if that
            ' call comes back.
            ErrorHandler.Handler.Raise(True, Err.Number,
                                       "RicevutaOK-->" & Err.Source,
                                       Err.Description, Err.HelpFile, Err.HelpContext)
        Finally
            If wr IsNot Nothing Then wr.Close()
            If Not m_TR Is Nothing Then
                m_TR.Dispose()
            End If
        End Try
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

    ''' <summary>
    ''' First service step of RecuperaCC for UniEMens. When AssentiCC returns True for the input,
    ''' the CarContr2 service is asked to produce File_CCPath. outputFilePath becomes File_CCPath
    ''' only on a True result; otherwise it is the input path, so the next step gets an existing
    ''' file name. When AssentiCC is False the service is skipped and the result stays True.
    ''' </summary>
    Public Function CarContrOK(ByVal inputFilePath As String, ByRef outputFilePath As String) As Boolean
        ' Defaults to True so a skipped service does not make RecuperaCC fail.
        CarContrOK = True
        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Inizio metodo: inputFilePath={0}", inputFilePath))
        Dim wsCC As ExtServices.CarContr2.CarContr2Base
        Try
            wsCC = ExtServices.CarContr2.CarContr2Base.Create(_xi)

            If wsCC.AssentiCC(inputFilePath) Then
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Chiamata a CarContrOK con inputFilePath={0}, File_CCPath={1}", inputFilePath, _xi.Ambiente.File_CCPath))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("Chiamata a CarContrOK con inputFilePath={0}, File_CCPath={1}", inputFilePath, _xi.Ambiente.File_CCPath) _
                )
                CarContrOK = wsCC.CarContrOK(_xi, inputFilePath, _xi.Ambiente.File_CCPath)
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("CarContrOK ha tornato {0}", CarContrOK))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("CarContrOK ha tornato {0}", CarContrOK) _
                )

                If CarContrOK Then
                    outputFilePath = _xi.Ambiente.File_CCPath
                Else
                    outputFilePath = inputFilePath
                End If
            Else
                outputFilePath = inputFilePath
            End If

        Catch ex As System.Exception
            ' This catch does not assign outputFilePath, so the caller's variable keeps the value
            ' it passed in.
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            CarContrOK = False
            ErrorHandler.Handler.Raise(True, Err.Number, "CarContrOK-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Fine metodo: outputFilePath={0}", outputFilePath))
    End Function

    ''' <summary>
    ''' EMens counterpart of CarContrOK with the same contract, using the CarContrEMens2 service and
    ''' the same File_CCPath output.
    ''' </summary>
    Public Function CarContrEMensOK(ByVal inputFilePath As String, ByRef outputFilePath As String) As Boolean
        CarContrEMensOK = True
        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Inizio metodo: inputFilePath={0}", inputFilePath))
        Dim wsCC As ExtServices.CarContrEMens2.CarContrEMens2Base

        Try
            wsCC = ExtServices.CarContrEMens2.CarContrEMens2Base.Create(_xi)
            If wsCC.AssentiCC(inputFilePath) Then
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Chiamata a CarContrEMensOK con inputFilePath={0}, File_CCPath={1}", inputFilePath, _xi.Ambiente.File_CCPath))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("Chiamata a CarContrEMensOK con inputFilePath={0}, File_CCPath={1}", inputFilePath, _xi.Ambiente.File_CCPath) _
                )
                CarContrEMensOK = wsCC.CarContrOK(_xi, inputFilePath, _xi.Ambiente.File_CCPath)
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("CarContrEMensOK ha tornato {0}", CarContrEMensOK))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("CarContrEMensOK ha tornato {0}", CarContrEMensOK) _
                )
                If CarContrEMensOK Then
                    outputFilePath = _xi.Ambiente.File_CCPath
                Else
                    outputFilePath = inputFilePath
                End If
            Else
                outputFilePath = inputFilePath
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            CarContrEMensOK = False

            ErrorHandler.Handler.Raise(True, Err.Number, "CarContrEMensOK-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Fine metodo: outputFilePath={0}", outputFilePath))
    End Function

    ''' <summary>
    ''' Second step of RecuperaCC. When HasListaPosPA finds a position list in the input,
    ''' DMAServiceOK returns both an outcome and whether the Oracle service was actually called.
    ''' File_DMAResponsePath replaces the input only when both are True. For example, Esito True
    ''' with ChiamataOracle False returns True but passes the input path on unchanged.
    ''' </summary>
    Public Function ListaPosPAOK(ByVal inputFilePath As String, ByRef outputFilePath As String) As Boolean
        ListaPosPAOK = True
        Dim chiamataAlWSOracleEffettuata As Boolean = False
        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Inizio metodo: inputFilePath={0}", inputFilePath))

        Dim VerOracleTranslator As ExtServices.VerificaExDMAOracle.VerifierOracleTranslatorBase
        Dim EsitoChiamataSrvOracle As ExtServices.VerificaExDMAOracle.EsitoChiamata

        Try
            VerOracleTranslator = ExtServices.VerificaExDMAOracle.VerifierOracleTranslatorBase.Create(_xi)
            If VerOracleTranslator.HasListaPosPA(inputFilePath) Then
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info,
                                String.Format("Chiamata a DMAServiceOK con inputFilePath={0} e File_DMAResponsePath={1}", inputFilePath, _xi.Ambiente.File_DMAResponsePath))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True,
                                             String.Format("Chiamata a DMAServiceOK con inputFilePath={0} e File_DMAResponsePath={1}", inputFilePath, _xi.Ambiente.File_DMAResponsePath))
                EsitoChiamataSrvOracle = VerOracleTranslator.DMAServiceOK(_xi, inputFilePath, _xi.Ambiente.File_DMAResponsePath)
                ListaPosPAOK = EsitoChiamataSrvOracle.Esito
                chiamataAlWSOracleEffettuata = EsitoChiamataSrvOracle.ChiamataOracle

                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("DMAServiceOK ha tornato {0}", ListaPosPAOK))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("DMAServiceOK ha tornato {0}", ListaPosPAOK))

                'Solo se la validazione / chiamata al WS di Oracle ti torna OK allora..
                If (ListaPosPAOK And chiamataAlWSOracleEffettuata) Then
                    outputFilePath = _xi.Ambiente.File_DMAResponsePath
                Else
                    outputFilePath = inputFilePath
                End If
            Else
                outputFilePath = inputFilePath
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ListaPosPAOK = False
            ErrorHandler.Handler.Raise(True, Err.Number, "ListaPosPAOK-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Fine metodo: outputFilePath={0}", outputFilePath))
    End Function

    ''' <summary>
    ''' Third step of RecuperaCC. If HasPosSportSpet finds such positions in the input,
    ''' EnpalsServiceOK receives the input, the File_CCEnpalsPath output and the
    ''' File_XSLTUniemensCCEnpalsPath stylesheet. The output path replaces the input only on a True
    ''' result. Unlike the first two steps, this factory is called without _xi.
    ''' </summary>
    Public Function PosizioniSportSpetOK(ByVal inputFilePath As String, ByRef outputFilePath As String) As Boolean
        PosizioniSportSpetOK = True
        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Inizio metodo: inputFilePath={0}", inputFilePath))
        Dim EnpalsServicesTranslator As ExtServices.CarContrExEnpals.CarContrExEnpalsBase

        Try
            EnpalsServicesTranslator = ExtServices.CarContrExEnpals.CarContrExEnpalsBase.Create()
            If EnpalsServicesTranslator.HasPosSportSpet(inputFilePath) Then
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info,
                                String.Format("Chiamata a EnpalsServiceOK con inputFilePath={0}, File_CCEnpalsPath={1}, File_XSLTUniemensCCEnpalsPath={2}",
                                              inputFilePath, _xi.Ambiente.File_CCEnpalsPath, _xi.Ambiente.File_XSLTUniemensCCEnpalsPath))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True,
                                             String.Format("Chiamata a EnpalsServiceOK con inputFilePath={0}, File_CCEnpalsPath={1}, File_XSLTUniemensCCEnpalsPath={2}",
                                                           inputFilePath, _xi.Ambiente.File_CCEnpalsPath, _xi.Ambiente.File_XSLTUniemensCCEnpalsPath))
                PosizioniSportSpetOK = EnpalsServicesTranslator.EnpalsServiceOK(_xi, inputFilePath, _xi.Ambiente.File_CCEnpalsPath, _xi.Ambiente.File_XSLTUniemensCCEnpalsPath)
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("EnpalsServiceOK ha tornato {0}", PosizioniSportSpetOK))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("EnpalsServiceOK ha tornato {0}", PosizioniSportSpetOK))

                If PosizioniSportSpetOK Then
                    outputFilePath = _xi.Ambiente.File_CCEnpalsPath
                Else
                    outputFilePath = inputFilePath
                End If
            Else
                outputFilePath = inputFilePath
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            PosizioniSportSpetOK = False
            ErrorHandler.Handler.Raise(True, Err.Number, "PosizioniSportSpetOK-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Fine metodo: outputFilePath={0}", outputFilePath))
    End Function
    ''' <summary>
    ''' Last step of RecuperaCC, built like PosizioniSportSpetOK but for DMAG, through HasDMAG and
    ''' DMAGServiceOK, writing File_CCDMAGPath. TimeStampRichiesta is ByRef so that RecuperaCC's
    ''' TimeStampRichiestaCCDMAG field can receive the request time; whether it changes depends on
    ''' DMAGServiceOK. Errors are raised with the source label CarContrDMAGOK.
    ''' </summary>
    Public Function PosizioniDMAGOK(ByRef TimeStampRichiesta As DateTime, ByVal inputFilePath As String, ByRef outputFilePath As String) As Boolean
        PosizioniDMAGOK = True
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Inizio metodo")

        Dim DMAGServicesTranslator As ExtServices.CarContrDMAG.CarContrDMAGBase

        Try
            DMAGServicesTranslator = ExtServices.CarContrDMAG.CarContrDMAGBase.Create()
            If DMAGServicesTranslator.HasDMAG(inputFilePath) Then
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Chiamata a DMAGServiceOK con inputFilePath={0}, File_CCDMAGPath={1}, File_XSLTUniemensCCDMAGPath={2}", inputFilePath, _xi.Ambiente.File_CCDMAGPath, _xi.Ambiente.File_XSLTUniemensCCDMAGPath))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("Chiamata a DMAGServiceOK con inputFilePath={0}, File_CCDMAGPath={1}, File_XSLTUniemensCCDMAGPath={2}", inputFilePath, _xi.Ambiente.File_CCDMAGPath, _xi.Ambiente.File_XSLTUniemensCCDMAGPath))
                PosizioniDMAGOK = DMAGServicesTranslator.DMAGServiceOK(_xi, TimeStampRichiesta, inputFilePath, _xi.Ambiente.File_CCDMAGPath, _xi.Ambiente.File_XSLTUniemensCCDMAGPath)
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("DMAGServiceOK ha tornato {0}", PosizioniDMAGOK))
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("DMAGServiceOK ha tornato {0}", PosizioniDMAGOK))
                If PosizioniDMAGOK Then
                    outputFilePath = _xi.Ambiente.File_CCDMAGPath
                Else
                    outputFilePath = inputFilePath
                End If
            Else
                outputFilePath = inputFilePath
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            PosizioniDMAGOK = False
            ErrorHandler.Handler.Raise(True, Err.Number, "CarContrDMAGOK-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

    ''' <summary>
    ''' Chains the four service steps, each taking the previous step's output path. The validated
    ''' file goes to CarContrOK or CarContrEMensOK, its result to ListaPosPAOK, then to
    ''' PosizioniSportSpetOK, then to PosizioniDMAGOK. A step with nothing to do, or whose service
    ''' fails, passes its input through. So if only the first and last services succeed, the final
    ''' path is File_CCDMAGPath, produced from File_CCPath.
    ''' </summary>
    Public Function RecuperaCC() As Boolean
        Dim Z01OK As Boolean = True
        Dim PosizioniSportSpetOKRetVal As Boolean
        Dim PosizioniDMAGOKRetVal As Boolean
        Dim listaPosPAOKRetVal As Boolean

        PosizioniDMAGOKRetVal = True
        PosizioniSportSpetOKRetVal = True
        listaPosPAOKRetVal = True

        Dim Z01FilePath As String = String.Empty
        Dim Z02FilePath As String = String.Empty
        Dim Z03FilePath As String = String.Empty
        Dim Z04FilePath As String = String.Empty
        '**********
        'Imposta percorso file temporanei per INPSEXT
        INPSEXTXSLT.INPSextXSLT.ImpostaPercorsoAlternativo(_xi.Ambiente.PercorsoFileTemporanei)
        '**********

        If Not _isEMens Then
            Z01OK = CarContrOK(_xi.Ambiente.File_ValidatedFilePath, Z01FilePath)
        Else
            Z01OK = CarContrEMensOK(_xi.Ambiente.File_ValidatedFilePath, Z01FilePath)
        End If
        ' Kept for ControlliOK, which checks this first-step output for a position list when
        ' choosing the file the extended controls read.
        OutputCCFilePath = Z01FilePath

        listaPosPAOKRetVal = ListaPosPAOK(Z01FilePath, Z02FilePath)
        PosizioniSportSpetOKRetVal = PosizioniSportSpetOK(Z02FilePath, Z03FilePath)
        ' The ByRef field receives the DMAG request time that RicevutaOK later passes as
        ' DataPrelievoCarContr.
        PosizioniDMAGOKRetVal = PosizioniDMAGOK(TimeStampRichiestaCCDMAG, Z03FilePath, Z04FilePath)
        ' Publishes the end of the chain. ControlliOK, ImpostaFileOutput, RicevutaOK and
        ' ScriviContenutoUniEM all read this path.
        _xi.Ambiente.File_CheckControlliEstesiPath = Z04FilePath
        ' Every step has already run by this point. The non-short-circuit And makes the result
        ' False if any single step returned False.
        Return (Z01OK And listaPosPAOKRetVal And PosizioniSportSpetOKRetVal And PosizioniDMAGOKRetVal)
    End Function

    ''' <summary>
    ''' Runs the extended-controls stylesheet over File_CheckControlliEstesiPath, writes its log to
    ''' File_LOGPath, and grades that log with PresentiErrori. The grades are 0 for no Errore, 1 for
    ''' Errore elements of other gravita values only, 2 for at least one gravita 2, and 3 for at
    ''' least one gravita 3 or unmarked error. An exception yields 4. If TransformXML returns False
    ''' without throwing, no grading happens and the result stays 0.
    ''' </summary>
    Public Function ControlliOK() As Integer
        Dim EsitoControlli As Integer = 0
        ' NumeroVersione feeds the vers parameter here, while RicevutaOK and ImpostaFileOutput
        ' pass VersCtrl under that same name.
        Dim NumeroVersione As String = EnvironmentManager.GetConfiguredVersion()

        Dim argArrivoInps As Validatore.XSLTArgument

        Dim argListe As XsltArgumentList = New XsltArgumentList()
        Dim xtW As XmlWriter = Nothing

        ' Profiling runs only when the ProfilazioneControlliEstesi setting is exactly "1". The
        ' same test after the Try decides whether Prof_End is called and its report recorded.
        If ConfigurationManager.AppSettings("ProfilazioneControlliEstesi").ToString() = "1" Then
            INPSEXTXSLT.CodeProfiler.Prof_Start()
        End If

        'Imposta percorso file temporanei per INPSEXT
        INPSEXTXSLT.GestoreControlliNew.Init(_xi.Ambiente.PercorsoFileTemporanei)
        '**********

        'CARCO-12 begin
        Dim doc_arr As XPath.XPathDocument = New XPath.XPathDocument(_xi.Ambiente.File_InterrogazioneCCPath)
        ' Reads the WS_PosPA_Oracle flag under RootCall from File_InterrogazioneCCPath. A missing
        ' node leaves it False. Text that Convert.ToBoolean cannot parse, meaning anything other
        ' than true or false in any letter case, throws here, before the Try.
        Dim nav_arr As XPath.XPathNavigator = doc_arr.CreateNavigator()
        Dim xpp_arr As XPathNavigator = nav_arr.SelectSingleNode("/RootCall/WS_PosPA_Oracle")
        Dim richiestoWS_Oracle As Boolean = False

        If Not xpp_arr Is Nothing Then
            richiestoWS_Oracle = Convert.ToBoolean(xpp_arr.Value)
        End If

        Dim VerOracleTranslator As ExtServices.VerificaExDMAOracle.VerifierOracleTranslatorBase
        VerOracleTranslator = ExtServices.VerificaExDMAOracle.VerifierOracleTranslatorBase.Create(_xi)
        ' If the Oracle service was requested and the first-step output from RecuperaCC has a
        ' position list, the controls read File_CarContrPosPAXMLPath instead. This replacement
        ' stays in Ambiente for later steps too. The non-short-circuit And calls HasListaPosPA
        ' even when the flag is False.
        If richiestoWS_Oracle And VerOracleTranslator.HasListaPosPA(OutputCCFilePath) Then
            'associato a CARC-51 finale
            _xi.Ambiente.File_CheckControlliEstesiPath = _xi.Ambiente.File_CarContrPosPAXMLPath
        End If
        'CARCO-12 End
        Try
            ' oggi carries the current local time as year-month-day, a literal T, then
            ' hours:minutes:seconds.
            argArrivoInps.Name = "oggi" : argArrivoInps.Value = Format(System.DateTime.Now, "yyyy-MM-ddTHH:mm:ss")
            argListe.AddParam(argArrivoInps.Name, "", argArrivoInps.Value)

            Dim arg As Validatore.XSLTArgument
            arg.Name = "vers" : arg.Value = NumeroVersione
            argListe.AddParam(arg.Name, "", arg.Value)

            arg.Name = "versctrl"
            arg.Value = IIf(_isEMens, _xi.Ambiente.EMensIndex.Versione.VersCtrl, _xi.Ambiente.UniEmensIndex.Versione.VersCtrl)
            argListe.AddParam(arg.Name, "", arg.Value)

            ' Recreates File_LOGPath for this run's report, which PresentiErrori reads back below.
            xtW = New System.Xml.XmlTextWriter(_xi.Ambiente.File_LOGPath, System.Text.Encoding.UTF8)

            m_TR = New Validatore.New2005.Transform(IIf(_isEMens, _xi.Ambiente.File_XSLTEMensPath, _xi.Ambiente.File_XSLTUniemensPath))
            If Not IsNothing(m_TR) Then
                ' The writer is closed before grading so the complete report is on disk when
                ' PresentiErrori opens it.
                If m_TR.TransformXML(_xi.Ambiente.File_CheckControlliEstesiPath, xtW, argListe) Then
                    xtW.Close()
                    xtW = Nothing

                    EsitoControlli = PresentiErrori(_xi.Ambiente.File_LOGPath)
                End If
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ' The inner exception is logged and recorded again on its own, in addition to the full
            ' DumpException text.
            If (ex.InnerException IsNot Nothing) Then
                PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex.InnerException)
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.InnerException.Message)
            End If
            ' 4 marks a failed run, above the 0 to 3 grades that PresentiErrori returns.
            EsitoControlli = 4
            ErrorHandler.Handler.Raise(True, Err.Number, "ControlliOK-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        Finally
            If xtW IsNot Nothing Then xtW.Close()
            If m_TR IsNot Nothing Then
                m_TR.Dispose()
            End If
        End Try

        If ConfigurationManager.AppSettings("ProfilazioneControlliEstesi").ToString() = "1" Then
            ' Prof_End returns the profiling file's path. Its full text is copied into both the
            ' log and _xi's messages.
            Dim profilingFile = INPSEXTXSLT.CodeProfiler.Prof_End()
            Dim profilingData = File.ReadAllText(profilingFile)
            PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Profile data:{0}{1}", vbCrLf, profilingData))
            Me._xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, String.Format("Profile data:{0}{1}", vbCrLf, profilingData))
        Else
            PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "La profilazione Controlli Estesi e' disabilitata da configurazione (chiave: ""ProfilazioneControlliEstesi""): nessun dato riportato")
            Me._xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, "La profilazione Controlli Estesi e' disabilitata da configurazione (chiave: ""ProfilazioneControlliEstesi""): nessun dato riportato")
        End If
        '**********
        INPSEXTXSLT.GestoreControlliNew.Term()
        '**********

        Return EsitoControlli
    End Function

    ''' <summary>
    ''' Grades a controls log by the Errore elements below its document element, reloading the file
    ''' for each of up to three XPath queries. The order of the tests sets precedence. Any Errore
    ''' with gravita='3' or no gravita gives 3, even alongside gravita='2' errors. Otherwise any
    ''' gravita='2' gives 2. Otherwise any remaining Errore, for example gravita='1', gives 1. No
    ''' Errore at all gives 0.
    ''' </summary>
    Private Function PresentiErrori(ByVal NomeFile As String) As Integer
        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Inizio metodo: NomeFile={0}", NomeFile))
        Dim esito As Integer = 0
        Dim Docxml As New XPath.XPathDocument(NomeFile)
        Dim xpn As XPath.XPathNavigator = Docxml.CreateNavigator()
        ' The path starts at the document element, so an Errore that is itself the root element is
        ' not counted.
        Dim xpe As XPath.XPathExpression = xpn.Compile("*//Errore")
        Dim xpiListaDocumenti As XPath.XPathNodeIterator = xpn.Select(xpe)

        If xpiListaDocumenti.Count > 0 Then
            Docxml = New XPath.XPathDocument(NomeFile)
            xpn = Docxml.CreateNavigator()
            xpe = xpn.Compile("*//Errore[@gravita='3' or not(@gravita)]")
            xpiListaDocumenti = xpn.Select(xpe)

            If xpiListaDocumenti.Count > 0 Then
                esito = 3
            Else
                Docxml = New XPath.XPathDocument(NomeFile)
                xpn = Docxml.CreateNavigator()
                xpe = xpn.Compile("*//Errore[@gravita='2']")
                xpiListaDocumenti = xpn.Select(xpe)

                If xpiListaDocumenti.Count > 0 Then
                    esito = 2
                Else
                    esito = 1
                End If
            End If
        Else
            esito = 0
        End If
        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Fine metodo: esito={0}", esito))
        Return esito
    End Function

    ''' <summary>
    ''' Always returns True after logging, so the SchemaOutOK test in SecurityOK never takes its
    ''' error branch.
    ''' </summary>
    Private Function SchemaOutOK() As Boolean
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Metodo disattivato fino a implementazione Schema di OUT")
        Return True
    End Function

    ''' <summary>
    ''' Transforms the RicevutaOK file for the current format with the out-errors stylesheet into
    ''' the matching RicevutaOKWithErrors file. The Using block declares a local m_TR that shadows
    ''' the field, so the shared one is left untouched. Caught errors are logged and recorded but
    ''' not rethrown, and the result is then False.
    ''' </summary>
    Private Function IncorporaErroriSchemaOUT() As Boolean
        Dim NomeFileInputRicevutaOK As String = IIf(_isEMens, _xi.Ambiente.File_RicevutaOKEMensPath, _xi.Ambiente.File_RicevutaOKPath)
        Dim XSLTIncorporaErroriSchemaOUT As String = IIf(_isEMens, _xi.Ambiente.File_XSLTEmensOutErrors, _xi.Ambiente.File_XSLTUniemensOutErrors)
        Dim FileOutputIncorporaErroriSchemaOUT As String = IIf(_isEMens, _xi.Ambiente.File_RicevutaOKWithErrorsEMensPath, _xi.Ambiente.File_RicevutaOKWithErrorsPath)

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Inizio metodo: IN={0} TRANS={1} OUT={2}", NomeFileInputRicevutaOK, XSLTIncorporaErroriSchemaOUT, FileOutputIncorporaErroriSchemaOUT))
        Try
            Dim wrs As New XmlWriterSettings
            With wrs
                .Indent = True
                .IndentChars = ControlChars.Tab
                .OmitXmlDeclaration = False
                .Encoding = System.Text.Encoding.UTF8
            End With
            Using wr As XmlWriter = XmlWriter.Create(FileOutputIncorporaErroriSchemaOUT, wrs)
                Using m_TR As New Validatore.New2005.Transform(XSLTIncorporaErroriSchemaOUT)
                    If Not IsNothing(m_TR) Then
                        If m_TR.TransformXML(NomeFileInputRicevutaOK, wr, Nothing) Then
                            IncorporaErroriSchemaOUT = True
                            wr.Close()
                        Else
                            IncorporaErroriSchemaOUT = False
                        End If
                    Else
                        Throw New System.Exception("Errore interno durante la trasformazione XSLT per l'incorporamento degli errori Schema di OUT")
                    End If
                End Using
            End Using

        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            IncorporaErroriSchemaOUT = False
        End Try
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

    ''' <summary>
    ''' Same pattern as IncorporaErroriSchemaOUT: File_SbinatoreOKPath is transformed with the
    ''' namespace stylesheet for the format into File_SbinatoreConNamespaceOKPath. Input and output
    ''' paths do not depend on the format; only the stylesheet does. A local m_TR is used, and any
    ''' caught exception gives False.
    ''' </summary>
    Private Function InserisciNamespaceVersProt() As Boolean
        Dim NomefileSbinatoreOK As String = _xi.Ambiente.File_SbinatoreOKPath
        Dim XSLTAggiuntaNamespace As String = IIf(_isEMens, _xi.Ambiente.File_XSLTAggiuntaNamespaceEmens, _xi.Ambiente.File_XSLTAggiuntaNamespace)
        Dim NomefileSbinatoreConNamespaceOK As String = _xi.Ambiente.File_SbinatoreConNamespaceOKPath

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Inizio metodo: IN={0} TRANS={1} OUT={2}",
                                                      NomefileSbinatoreOK, XSLTAggiuntaNamespace, NomefileSbinatoreConNamespaceOK))
        Try
            Dim wrs As New XmlWriterSettings
            With wrs
                .Indent = True
                .IndentChars = ControlChars.Tab
                .OmitXmlDeclaration = False
                .Encoding = System.Text.Encoding.UTF8
            End With
            Using wr As XmlWriter = XmlWriter.Create(NomefileSbinatoreConNamespaceOK, wrs)
                Using m_TR As New Validatore.New2005.Transform(XSLTAggiuntaNamespace)
                    If Not IsNothing(m_TR) Then
                        If m_TR.TransformXML(NomefileSbinatoreOK, wr, Nothing) Then
                            InserisciNamespaceVersProt = True
                            wr.Close()
                        Else
                            InserisciNamespaceVersProt = False
                        End If
                    Else
                        Throw New System.Exception("Errore interno durante la trasformazione XSLT per l'aggiunta del namespace")
                    End If
                End Using
            End Using
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            InserisciNamespaceVersProt = False
        End Try
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

    ''' <summary>
    ''' Builds the files for transmission of one processed declaration. ImpostaFileOutput writes the
    ''' output XML and SbinatoreOK normalises it. Stamped copies go beside File_SbinatoreOKPath. In
    ''' Esecuzione mode GeneraUEmensRicevuta makes the receipt zip, which is copied to the backup
    ''' folder, moved to the output folder and copied into percorsoOutput. ee.RC becomes
    ''' ErroriApplicativi on each error branch, and ee.FileUniEM is set only on full success.
    ''' </summary>
    Public Function SecurityOK(ByRef ee As EsitoElaborazione, ByVal percorsoOutput As String, ByVal nowRef As Date) As Boolean
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Inizio metodo")
        SecurityOK = True

        Try
            Dim FileReplaceName As String = "" ' "Xlist.xml"
            Dim FileUniEmensBinary_Name As String ' "list.uniem"
            Dim FileUniEmensZIP_NameRicevuta As String 'nomefile uniem originale, "I" al posto di "O", "R" al posto di "C", estensione .zip
            Dim Path_UT As String

            '*********************************************
            SecurityOK = ImpostaFileOutput()

            ' Runs whatever ImpostaFileOutput returned, turning File_FileOKPath into
            ' File_SbinatoreOKPath. Being a Sub, it can report trouble only by exception.
            SbinatoreOK(IIf(_isEMens, _xi.Ambiente.File_XSLTNormalizzaOKEMensPath, _xi.Ambiente.File_XSLTNormalizzaOKPath), _xi.Ambiente.File_FileOKPath)
            '*********************************************

            If SecurityOK Then
                Dim FileReplaceOKName As String = ""
                Dim FileReplaceOK_NameRicevuta As String = ""
                Path_UT = ""

                If SchemaOutOK() Then

                    ' Every stamped copy is placed in the folder holding File_SbinatoreOKPath.
                    ' ScriviContenutoUniEM later rebuilds the receipt copy's name in this same
                    ' folder.
                    Dim percorsoFilesDaConfermare As String = System.IO.Path.GetDirectoryName(_xi.Ambiente.File_SbinatoreOKPath)
                    'Costruisce regole nome file
                    'UE_12345678901_123456712345678_1234567890_2007_01_31_1200
                    FileReplaceName = ImpostaNomeFile(ee, Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath), nowRef)
                    Dim FileRicevutaCompletoDaConfermareOK As String = IIf(_isEMens, _xi.Ambiente.File_RicevutaOKEMensPath, _xi.Ambiente.File_RicevutaOKPath)

                    'Composizione path e nome finale dei file

                    FileReplaceOK_NameRicevuta = ImpostaNomeFile(ee, Path.GetFileNameWithoutExtension(FileRicevutaCompletoDaConfermareOK), nowRef) & ".xml"

                    ' The receipt copy and receipt zip share one stamped base name taken from the
                    ' RicevutaOK file, with .xml and .UniEM extensions, while the transmission
                    ' names come from the input file. For example, input Lotto1.xml gives Lotto1_
                    ' followed by the stamp. When ee.RC is OKConForzatura it gives Lotto1_FZ_
                    ' followed by the stamp. The stamp is the year and eight more digits taken
                    ' from nowRef.
                    FileUniEmensZIP_NameRicevuta = ImpostaNomeFile(ee, Path.GetFileNameWithoutExtension(FileRicevutaCompletoDaConfermareOK), nowRef) & ".UniEM"
                    'UE_12345678901_123456712345678_1234567890_2007_01_31_1200.xml
                    FileReplaceOKName = FileReplaceName & ".xml"

                    'UE_12345678901_123456712345678_1234567890_2007_01_31_1200.UniEM     .ozk (crittografato, firmato, zippato)
                    FileUniEmensBinary_Name = FileReplaceName & ".UniEM"
                    Dim FileOKFullPath As String = System.IO.Path.Combine(percorsoFilesDaConfermare, FileReplaceOKName)

                    Path_UT = System.IO.Path.Combine(percorsoFilesDaConfermare, FileReplaceOK_NameRicevuta)
                    Dim Path_RicevutaCompletoDaConfermareOK As String = System.IO.Path.Combine(percorsoFilesDaConfermare, FileUniEmensZIP_NameRicevuta)

                    ' First target of the zip that GeneraUEmensRicevuta writes. It is repointed to
                    ' the receipt zip in the output folder once that step succeeds.
                    _xi.Ambiente.File_FileToTransmitPath = System.IO.Path.Combine(_xi.Ambiente.Folder_OutputPath, FileUniEmensBinary_Name)
                    '*********************************************************************************************************************

                    If File.Exists(FileOKFullPath) Then File.Delete(FileOKFullPath)
                    ' Same-named files are deleted first because File.Copy without the overwrite
                    ' flag throws when the target already exists.
                    If File.Exists(_xi.Ambiente.File_FileToTransmitPath) Then File.Delete(_xi.Ambiente.File_FileToTransmitPath)

                    'Copia di file precedentemente impostati
                    File.Copy(_xi.Ambiente.File_SbinatoreOKPath, FileOKFullPath)
                    ' Each copy is judged successful by its target existing afterwards.
                    SecurityOK = File.Exists(FileOKFullPath)

                    If SecurityOK Then
                        'Salvataggio del file da confermare 
                        If File.Exists(Path_UT) Then File.Delete(Path_UT)
                        File.Copy(FileRicevutaCompletoDaConfermareOK, Path_UT)
                        SecurityOK = File.Exists(Path_UT)
                    End If

                    If SecurityOK Then
                        ' The mode is read from MainModule.IXML here, while ScriviContenutoUniEM
                        ' reads it from _xi.FileDaElaborare.
                        If MainModule.IXML.FileDaElaborare.Modalita = ModalitaEsecuzione.Esecuzione Then
                            ' FileOKFullPath is the body that gets checked and zipped. Path_UT is
                            ' the receipt copy that embeds that zip before being encrypted and
                            ' signed into Path_RicevutaCompletoDaConfermareOK.
                            If GeneraUEmensRicevuta(FileOKFullPath, _xi.Ambiente.File_FileToTransmitPath, Path_UT, Path_RicevutaCompletoDaConfermareOK, _isEMens) Then
                                '********************************************************************
                                'Rimozione file SbinatoreOK (non più necessario, sostituito da .EM)
                                '********************************************************************
                                File.Delete(FileOKFullPath)

                                'Cartella di backup (elaborazione corrente)
                                If File.Exists(_xi.Ambiente.Folder_BackupPath & "\" & FileUniEmensZIP_NameRicevuta) Then File.Delete(_xi.Ambiente.Folder_BackupPath & "\" & FileUniEmensZIP_NameRicevuta)
                                ' The backup folder gets a copy and the output folder gets the
                                ' file itself by Move, so no .UniEM remains beside
                                ' File_SbinatoreOKPath afterwards.
                                File.Copy(Path_RicevutaCompletoDaConfermareOK, _xi.Ambiente.Folder_BackupPath & "\" & FileUniEmensZIP_NameRicevuta)
                                'Cartella di output
                                If File.Exists(_xi.Ambiente.Folder_OutputPath & "\" & FileUniEmensZIP_NameRicevuta) Then File.Delete(_xi.Ambiente.Folder_OutputPath & "\" & FileUniEmensZIP_NameRicevuta)
                                File.Move(Path_RicevutaCompletoDaConfermareOK, _xi.Ambiente.Folder_OutputPath & "\" & FileUniEmensZIP_NameRicevuta)
                                'Il file nell'input-dir del programma (che sarà spostato in output al termine dell'elaborazione) è lo stesso presente in output-dir
                                _xi.Ambiente.File_FileToTransmitPath = System.IO.Path.Combine(_xi.Ambiente.Folder_OutputPath, FileUniEmensZIP_NameRicevuta)

                                'Copiamo nella dir di output specifica per l'elaborazione
                                Dim FullPath_File_FileToSend As String = System.IO.Path.Combine(percorsoOutput, FileUniEmensBinary_Name)
                                If File.Exists(FullPath_File_FileToSend) Then File.Delete(FullPath_File_FileToSend)
                                ' The copy in percorsoOutput takes the input-based .UniEM name,
                                ' though its content is the receipt zip now in Folder_OutputPath.
                                File.Copy(_xi.Ambiente.File_FileToTransmitPath, FullPath_File_FileToSend)
                                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, False, String.Format("File UniEM creato per ""{0}"": ""{1}""", Path.GetFileName(ee.NomeFile), Path.GetFileName(FullPath_File_FileToSend)))
                                'comunica a ee il file uniem generato
                                ee.FileUniEM = FullPath_File_FileToSend
                                SecurityOK = True
                            Else
                                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, String.Format("Non è stato possibile generare la Ricevuta per ""{0}"": l'elaborazione non può continuare.", ee.NomeFile))
                                _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                                ee.RC = CodiciRitorno.ErroriApplicativi
                            End If
                        Else
                            ' In trial mode SecurityOK stays True, no zip is produced and
                            ' ee.FileUniEM is left as it was.
                            MainModule.IXML.AddMessaggioConTimestamp(GravitaMessaggio.Info, False, String.Format("Il file di output per ""{0}"" non è stato creato perché la modalità di esecuzione richiesta era quella di prova.", ee.NomeFile))
                        End If
                    Else
                        'Messaggio errore Impossibile copiare nella cartella di appoggio il file da trasmettere
                        _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, String.Format("Impossibile copiare nella cartella di appoggio  il file da trasmettere"))
                        _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                        ee.RC = CodiciRitorno.ErroriApplicativi
                    End If
                Else
                    _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, "Errore in fase di generazione del file da trasmettere: si prega di ritentare l'operazione.")
                    _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                    ee.RC = CodiciRitorno.ErroriApplicativi
                    SecurityOK = False
                End If
            Else
                _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, "Errore in fase di trasformazione")
                _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
                ee.RC = CodiciRitorno.ErroriApplicativi
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ee.RC = CodiciRitorno.ErroriApplicativi
            SecurityOK = False
            ' After recording, control goes to ErrorHandler. The False set above is returned if
            ' that call comes back.
            ErrorHandler.Handler.Raise(True, Err.Number, _
                                      "SecurityOK-->" & Err.Source, _
                                      Err.Description, Err.HelpFile, _
                                      Err.HelpContext)
        Finally

        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

#End Region

#Region "Operazioni su file passati dallo SchedulerMainLoop ai metodi descritti sopra"

    ''' <summary>
    ''' Produces File_FileOKPath by transforming the current File_CheckControlliEstesiPath with a
    ''' fixed stylesheet in the local XSLT folder for the format. That stylesheet is
    ''' UniEMens_Output.xslt or EMens_Output.xslt. The parameters are oggi (current time), vers
    ''' (VersCtrl), versprot and verssftw; the last two are also logged and recorded as messages.
    ''' The method returns True only on a successful transform.
    ''' </summary>
    Private Function ImpostaFileOutput() As Boolean
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Inizio metodo")

        Dim argArrivoInps As Validatore.XSLTArgument
        Dim FileXSLTLocalPath As String = String.Empty
        Dim wr As XmlWriter = Nothing

        Dim argListe As XsltArgumentList = New XsltArgumentList()
        '*****************
        Cursor.Current = Cursors.WaitCursor
        '*****************
        If Not _isEMens Then
            FileXSLTLocalPath = Path.Combine(_xi.Ambiente.Folder_XSLTLocalPath, "UniEMens_Output.xslt")
        Else
            FileXSLTLocalPath = Path.Combine(_xi.Ambiente.Folder_XSLTLocalEMensPath, "EMens_Output.xslt")
        End If

        Try
            argArrivoInps.Name = "oggi" : argArrivoInps.Value = Format(System.DateTime.Now, "yyyy-MM-ddTHH:mm:ss")
            argListe.AddParam(argArrivoInps.Name, "", argArrivoInps.Value)

            Dim arg As Validatore.XSLTArgument
            arg.Name = "vers"
            arg.Value = IIf(_isEMens, _xi.Ambiente.EMensIndex.Versione.VersCtrl, _xi.Ambiente.UniEmensIndex.Versione.VersCtrl)
            argListe.AddParam(arg.Name, "", arg.Value)

            arg.Name = "versprot"
            'CARC-47 - test1
            arg.Value = IIf(_isEMens, _xi.Ambiente.EMensIndex.Versione.VersProt, _xi.Ambiente.UniEmensIndex.Versione.VersProt)
            PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, $"VersProt Log: arg.Name=""{arg.Name}"" arg.Value=""{arg.Value}""")
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, $"VersProt Log: arg.Name=""{arg.Name}"" arg.Value=""{arg.Value}""")

            argListe.AddParam(arg.Name, "", arg.Value)
            arg.Name = "verssftw"
            arg.Value = IIf(_isEMens, _xi.Ambiente.EMensIndex.Versione.VersSFTW, _xi.Ambiente.UniEmensIndex.Versione.VersSFTW)
            'CARC-47 - test2
            PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, $"VersSFTW Log: arg.Name=""{arg.Name}"" arg.Value=""{arg.Value}""")
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Info, True, $"VersSFTW Log: arg.Name=""{arg.Name}"" arg.Value=""{arg.Value}""")

            argListe.AddParam(arg.Name, "", arg.Value)
            '*******************************************
            Dim wrs As New Xml.XmlWriterSettings
            With wrs
                .Indent = True
                .IndentChars = ControlChars.Tab
                .OmitXmlDeclaration = False
                .Encoding = System.Text.Encoding.UTF8
            End With

            wr = System.Xml.XmlWriter.Create(_xi.Ambiente.File_FileOKPath, wrs)
            m_TR = New Validatore.New2005.Transform(FileXSLTLocalPath)
            If Not IsNothing(m_TR) Then
                If m_TR.TransformXML(_xi.Ambiente.File_CheckControlliEstesiPath, wr, argListe) Then

                    ImpostaFileOutput = True
                    wr.Close()
                    wr = Nothing
                Else
                    ImpostaFileOutput = False
                End If
            End If
            '*****************************************************
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            ' Only ex.Message is recorded here, not the full DumpException text that other methods
            ' record.
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ImpostaFileOutput = False
            ErrorHandler.Handler.Raise(True, Err.Number, _
                                       "ImpostaFileOutput-->" & Err.Source, _
                                       Err.Description, Err.HelpFile, _
                                       Err.HelpContext)
        Finally
            If Not wr Is Nothing Then wr.Close()
            If Not m_TR Is Nothing Then
                m_TR.Dispose()
            End If
        End Try
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Function

    ''' <summary>
    ''' Transforms fileXml with fileXslt into the fixed File_SbinatoreOKPath, which SecurityOK
    ''' copies next. Being a Sub, it gives callers no result, so failures reach them only as
    ''' exceptions.
    ''' </summary>
    Private Sub SbinatoreOK(ByVal fileXslt As String, ByVal fileXml As String)
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Inizio metodo")
        Dim wr As XmlWriter = Nothing
        Try
            Dim wrs As New XmlWriterSettings
            With wrs
                .Indent = True
                .IndentChars = ControlChars.Tab
                .OmitXmlDeclaration = False
                .Encoding = System.Text.Encoding.UTF8
            End With

            wr = XmlWriter.Create(_xi.Ambiente.File_SbinatoreOKPath, wrs)
            m_TR = New Validatore.New2005.Transform(fileXslt)

            If Not IsNothing(m_TR) Then
                If m_TR.TransformXML(fileXml, wr, Nothing) Then
                    wr.Close()
                    wr = Nothing
                End If
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, ex.Message)
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ErrorHandler.Handler.Raise(True, Err.Number, _
                                      "SbinatoreOK-->" & Err.Source, _
                                      Err.Description, Err.HelpFile, _
                                      Err.HelpContext)
        Finally
            If Not wr Is Nothing Then wr.Close()
            If Not m_TR Is Nothing Then
                m_TR.Dispose()
            End If
        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, "Fine metodo")
    End Sub

    ''' <summary>
    ''' Builds a stamped file name. It keeps letters A to Z, digits, hyphen and underscore from
    ''' nomefile, comparing in upper case but keeping the original case. It then appends an
    ''' underscore, or _FZ_ when ee.RC is OKConForzatura, and nowRef as the year plus two-digit
    ''' month, day, hour and minute. For example 'Lotto 1.v2' becomes 'Lotto1v2_' followed by the
    ''' year and eight digits; spaces, dots and accented letters are dropped.
    ''' </summary>
    Private Function ImpostaNomeFile(ByRef ee As EsitoElaborazione, ByVal nomefile As String, ByVal nowRef As Date) As String
        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Inizio metodo: nomeFile={0}", nomefile))
        Dim i As Integer, strValidChars As String, s As String

        ImpostaNomeFile = ""
        strValidChars = "ABCDEFGHKIJLMNOPQRSTUVZWXY0123456789-_"

        ' Mid and InStr are 1-based, so the loop runs from 1 to Length. An empty name yields only
        ' the stamp suffix.
        For i = 1 To nomefile.Length
            s = UCase(Mid(nomefile, i, 1))
            If InStr(strValidChars, s) > 0 Then
                ImpostaNomeFile = ImpostaNomeFile & Mid(nomefile, i, 1)
            End If
        Next

        'CARCO-51
        If ee.RC = CodiciRitorno.OKConForzatura Then
            ImpostaNomeFile = ImpostaNomeFile & "_FZ_" & Year(nowRef) & Format(Month(nowRef), "00") & Format(Day(nowRef), "00") & Format(Hour(nowRef), "00") & Format(Minute(nowRef), "00")
        Else
            ImpostaNomeFile = ImpostaNomeFile & "_" & Year(nowRef) & Format(Month(nowRef), "00") & Format(Day(nowRef), "00") & Format(Hour(nowRef), "00") & Format(Minute(nowRef), "00")
        End If


        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Fine metodo: s={0}", ImpostaNomeFile))
    End Function

    ''' <summary>
    ''' Builds the receipt zip. It checks that body has exactly one DatiMittente element, then zips
    ''' body to File_FileToTransmitPath. It embeds that zip as Base64 in the receipt's
    ''' DenunceMensili element (DenunceRetributiveMensili for EMens) and validates the receipt. It
    ''' then encrypts the receipt, signs the encrypted data, and zips both into fRicevutaZIP. The
    ''' isEmens argument is only logged; node and schema follow _isEMens. The result is True only
    ''' once the zip file is written.
    ''' </summary>
    Private Function GeneraUEmensRicevuta(ByVal body As String, ByVal NomeFileDaTrasmettere As String, ByVal NomefileReplaceOK As String, ByVal fRicevutaZIP As String, ByVal isEmens As Boolean) As Boolean
        Dim esito As Boolean
        PlainLogger.PlainLogger.Log(LOG_LEVEL.Info, String.Format("Inizio metodo: body={0}, NomeFileDaTrasmettere={1}, NomefileReplaceOK={2}, fRicevutaZIP={3}, isEmens={4}", body, NomeFileDaTrasmettere, NomefileReplaceOK, fRicevutaZIP, isEmens))

        Dim wr As XmlWriter = Nothing

        Dim doc_save As New XmlDocument

        Try

            Dim fisValido As Boolean = True
            Try
                Dim docxmlisValido As New XmlDocument
                docxmlisValido.Load(body)
                ' Matches by local name, so a DatiMittente element in any namespace counts. Zero
                ' or several matches, or a load failure, make the file invalid and raise the
                ' message below.
                Dim istanzainvii As XmlNodeList = docxmlisValido.SelectNodes("//*[local-name()='DatiMittente']")
                If istanzainvii.Count = 1 Then
                    fisValido = True
                Else
                    fisValido = False
                End If
            Catch ex As Exception
                fisValido = False
            End Try
            If Not fisValido Then
                Throw New Exception("ATTENZIONE: a causa di un problema interno al software il file non può essere generato: si prega di ripetere l'operazione.")
            End If

            'ZIPPING AND CRIPT
            ZipHelper.ZipFile(body, _xi.Ambiente.File_FileToTransmitPath, "")

            ' SecurityOK passes this same path as NomeFileDaTrasmettere, so the bytes read below
            ' are the zip just written.
            If File.Exists(_xi.Ambiente.File_FileToTransmitPath) Then
                doc_save.Load(NomefileReplaceOK)
                Dim nodealterato As XmlNode
                If Not _isEMens Then
                    nodealterato = doc_save.DocumentElement.SelectSingleNode("//DenunceMensili")
                Else
                    nodealterato = doc_save.DocumentElement.SelectSingleNode("//DenunceRetributiveMensili")
                End If

                Dim ficr As New System.IO.FileInfo(NomeFileDaTrasmettere)
                Dim strm As System.IO.FileStream = ficr.OpenRead()
                Dim fiLength As Long = strm.Length
                ' The buffer is sized to the file. For an empty file it has zero length, and the
                ' element text becomes empty.
                Dim buffer As Byte() = New Byte(fiLength - 1) {}
                If fiLength > 0 Then
                    strm.Read(buffer, 0, fiLength)
                    strm.Close()
                End If

                ' The Base64 text replaces all existing content of that element.
                nodealterato.InnerText = Convert.ToBase64String(buffer, 0, buffer.Length)

                doc_save.Save(NomefileReplaceOK)

                ' Validation rewrites File_LOGPath and throws on internal errors. A False verdict
                ' ends the method with esito False.
                esito = ValidaOK(IIf(Not _isEMens, _xi.Ambiente.File_XSDLocalRicevuta_Path, _xi.Ambiente.File_XSDLocalRicevutaEMens_Path), NomefileReplaceOK)

                If esito Then
                    ' Reset so that only a fully written zip sets esito back to True.
                    esito = False
                    Dim cryptohelper As New Utilities.CryptoHelper
                    Dim fin1 As System.IO.Stream = IO.File.OpenRead(NomefileReplaceOK)
                    Dim key() As Byte
                    Dim cry As System.IO.MemoryStream = cryptohelper.Encrypt(fin1, key)
                    fin1.Flush()
                    fin1.Close()
                    If cry IsNot Nothing Then
                        cryptohelper = Nothing
                        Dim sgn As System.IO.MemoryStream = Utilities.SignHelper.ExecuteSign(cry)
                        If sgn IsNot Nothing Then
                            Dim cry_file As New Utilities.StreamFile
                            Dim sgn_file As New Utilities.StreamFile
                            Dim files As New List(Of Utilities.StreamFile)
                            ' Entry names reuse fRicevutaZIP's base name: a target named X.UniEM
                            ' gives entries X.cry and X.sgn.
                            cry_file.FileName = System.IO.Path.GetFileNameWithoutExtension(fRicevutaZIP) & ".cry"
                            cry_file.Stream = cry
                            ' Positions are reset so the zip helper reads both streams from the
                            ' start, whatever position Encrypt and ExecuteSign left them at.
                            cry_file.Stream.Position = 0
                            sgn_file.FileName = System.IO.Path.GetFileNameWithoutExtension(fRicevutaZIP) & ".sgn"

                            sgn_file.Stream = sgn
                            sgn_file.Stream.Position = 0
                            files.Add(cry_file)
                            files.Add(sgn_file)
                            Dim zipped As MemoryStream = Utilities.ZipHelper.Zip(files)
                            Using sr As New System.IO.StreamReader(zipped)
                                Dim zip(CInt(zipped.Length) - 1) As Byte
                                zipped.Read(zip, 0, zip.Length)
                                ' The target is deleted before being opened with OpenOrCreate, so
                                ' no trailing bytes from an older, longer file remain.
                                If (IO.File.Exists(fRicevutaZIP)) Then
                                    IO.File.Delete(fRicevutaZIP)
                                End If
                                Using zfif As New System.IO.FileStream(fRicevutaZIP, IO.FileMode.OpenOrCreate)
                                    zfif.Write(zip, 0, zip.Length)
                                    zfif.Flush()
                                    esito = True
                                End Using
                            End Using
                            sgn.Close()
                        End If
                        cry.Close()
                    End If
                End If
            End If
        Catch ex As System.Exception
            PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Error, ex)
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            esito = False
            ' Errors are rethrown with Err.Raise, so SecurityOK's catch receives them with this
            ' method's name in the source.
            Err.Raise(Err.Number, "GeneraUEmensRicevuta-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        Finally
        End Try

        PlainLogger.PlainLogger.Log(LOG_LEVEL.ln_Info, String.Format("Fine metodo: esito={0}", esito))
        Return esito
    End Function
#End Region

#Region "Operazioni postprocessing. Tutte del tipo: Bool(ee, percorsoOutput, nowRef), con eccezione per ContinuaSecondoParLavorativo (che continua)."


    ''' <summary>
    ''' Chooses the output folder. It uses Ambiente.PercorsoOutput when that is set, making sure it
    ''' exists, and otherwise the folder of the file being processed. With SeparaPercorsiOutput = SI
    ''' it adds a subfolder named after ee.NomeFile without extension; for example base Out and
    ''' Lotto1.xml give Out\Lotto1. It returns whether the final folder exists, and errors give
    ''' False without rethrow.
    ''' </summary>
    Public Function ImpostaPercorsoOutput(ByVal ee As EsitoElaborazione, ByRef percorsoOutput As String) As Boolean
        ImpostaPercorsoOutput = False
        Try
            'Scriviamo nella determinata cartella UniEMens
            percorsoOutput = String.Empty

            If Not _xi.Ambiente.PercorsoOutput Is Nothing Then
                _xi.Ambiente.EnsureFolder(_xi.Ambiente.PercorsoOutput, False)
                percorsoOutput = _xi.Ambiente.PercorsoOutput
            Else
                percorsoOutput = _xi.FileDaElaborare.Percorso
            End If

            ' A subfolder per declaration keeps the outputs of different files apart; EnsureFolder
            ' is called again for it.
            If _xi.Ambiente.SeparaPercorsiOutput = CostantiSINO.SI Then
                percorsoOutput = Path.Combine(percorsoOutput, Path.GetFileNameWithoutExtension(ee.NomeFile))
                _xi.Ambiente.EnsureFolder(percorsoOutput, True)
            End If

            ImpostaPercorsoOutput = Directory.Exists(percorsoOutput)
        Catch ex As System.Exception
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ee.RC = CodiciRitorno.ErroriApplicativi
            ImpostaPercorsoOutput = False
        End Try
    End Function

    ''' <summary>
    ''' Places readable copies in percorsoOutput: the file the extended controls read and, in
    ''' Esecuzione mode, the stamped receipt copy SecurityOK made. It then renders an HTML distinta
    ''' from the controls file with LogDistinta.xslt and writes the two images the page links to.
    ''' Any caught exception gives False and sets ee.RC.
    ''' </summary>
    Public Function ScriviContenutoUniEM(ByVal ee As EsitoElaborazione, ByVal percorsoOutput As String, ByVal nowRef As DateTime) As Boolean
        'CARC54 begin
        Dim nomeFileDaConsolidare As String = ""
        Dim nomeFileDaConsolidareCompleto As String = String.Empty
        Dim percorsoFilesDaConfermare As String
        Dim nomeFileTrasmessoAInpsDaRicevutaCompleto As String
        Dim nomeFileTrasmessoAInpsDaRicevuta As String

        ScriviContenutoUniEM = False
        Try

            nomeFileDaConsolidare = String.Empty
            percorsoFilesDaConfermare = System.IO.Path.GetDirectoryName(_xi.Ambiente.File_SbinatoreOKPath)
            nomeFileTrasmessoAInpsDaRicevutaCompleto = IIf(_isEMens, _xi.Ambiente.File_RicevutaOKEMensPath, _xi.Ambiente.File_RicevutaOKPath)
            'CARC-54 begin
            'IL FILE DA CONSOLIDARE IN CODA ALL'XML E' LA LISTA POSIZIONI CHE E' LO STESSO NomeFileCheckEstesiPath
            nomeFileDaConsolidareCompleto = String.Empty
            ' The file keeps its own extension and gains .txt, for example Lista.xml becomes
            ' Lista.xml.txt.
            nomeFileDaConsolidareCompleto = String.Format("{0}.txt", System.IO.Path.Combine(percorsoOutput, System.IO.Path.GetFileName(_xi.Ambiente.File_CheckControlliEstesiPath)))

            'Salva nella dir di output il file da consolidare
            If File.Exists(nomeFileDaConsolidareCompleto) Then File.Delete(nomeFileDaConsolidareCompleto)
            File.Copy(_xi.Ambiente.File_CheckControlliEstesiPath, nomeFileDaConsolidareCompleto)
            'CARC-54
            ScriviContenutoUniEM = System.IO.File.Exists(nomeFileDaConsolidareCompleto)

            ' Non-short-circuit And; the execution mode is taken from _xi.FileDaElaborare here.
            If ScriviContenutoUniEM And _xi.FileDaElaborare.Modalita = ModalitaEsecuzione.Esecuzione Then
                '*******************************************************CARCODE-133
                'occorre invertire l'ordine, copiare la risposta e poi copiare la ricevuta
                nomeFileTrasmessoAInpsDaRicevuta = ImpostaNomeFile(ee, Path.GetFileNameWithoutExtension(nomeFileTrasmessoAInpsDaRicevutaCompleto), nowRef) & ".xml"
                nomeFileDaConsolidare = Path.Combine(percorsoFilesDaConfermare, nomeFileTrasmessoAInpsDaRicevuta)
                nomeFileDaConsolidareCompleto = String.Format("{0}.txt", System.IO.Path.Combine(percorsoOutput, System.IO.Path.GetFileName(nomeFileDaConsolidare)))

                If File.Exists(nomeFileDaConsolidareCompleto) Then File.Delete(nomeFileDaConsolidareCompleto)
                File.Copy(nomeFileDaConsolidare, nomeFileDaConsolidareCompleto)
                'CARC-54
                ScriviContenutoUniEM = System.IO.File.Exists(nomeFileDaConsolidareCompleto)

            End If
            If ScriviContenutoUniEM Then
                'CARCO-85 CREARE QUI LA DISTINTA HTML
                'dentro la stessa directory di output il file XSLT da creare
                'input  xslt originali
                Dim _DistintaPath As String = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_Distinta.html", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_CheckControlliEstesiPath)))

                Dim _XSLTLogDistintaPath As String = System.IO.Path.Combine(IIf(_isEMens, _xi.Ambiente.Folder_XSLTLocalEMensPath, _xi.Ambiente.Folder_XSLTLocalPath), "LogDistinta.xslt")

                Dim argDistinta As Validatore.XSLTArgument
                Dim argListeDistinta As XsltArgumentList = New XsltArgumentList()

                argDistinta.Name = "NomeFile"
                argDistinta.Value = System.IO.Path.GetFileName(_xi.Ambiente.File_CheckControlliEstesiPath)
                argListeDistinta.AddParam(argDistinta.Name, "", argDistinta.Value)
                argDistinta.Name = "PercorsoFileXML"
                argDistinta.Value = IIf(_isEMens, _xi.Ambiente.Folder_XMLLocalEMensPath, _xi.Ambiente.Folder_XMLLocalPath)
                argListeDistinta.AddParam(argDistinta.Name, "", argDistinta.Value)

                ' Script and document() are both enabled for this stylesheet, and an
                ' XmlUrlResolver serves loading and document() calls.
                Dim myXslSettingsDist As XsltSettings = New XsltSettings(False, True)
                Dim myXmlSettingsDist As XmlReaderSettings = New XmlReaderSettings()
                ' UnicodeEncoding makes the HTML UTF-16 with a byte-order mark.
                Dim myXmlEncodingDistinta As New System.Text.UnicodeEncoding()

                myXslSettingsDist.EnableScript = True
                myXslSettingsDist.EnableDocumentFunction = True

                Dim TRFDist As XslCompiledTransform = New XslCompiledTransform()

                Dim xmlresolverXSLTDist = New XmlUrlResolver()

                TRFDist.Load(_XSLTLogDistintaPath, myXslSettingsDist, xmlresolverXSLTDist)

                Using rdrDist As XmlReader = XmlReader.Create(_xi.Ambiente.File_CheckControlliEstesiPath, myXmlSettingsDist)
                    If File.Exists(_DistintaPath) Then File.Delete(_DistintaPath)
                    Using writerDist As New XmlTextWriter(_DistintaPath, myXmlEncodingDistinta)
                        TRFDist.Transform(rdrDist, argListeDistinta, writerDist, xmlresolverXSLTDist)
                    End Using
                End Using
                ' The images are embedded resources. The two Replace calls below turn the
                ' stylesheet's parent-folder links into links to these copies beside the HTML.
                ExtractResourceToDisk("openf.gif", System.IO.Path.Combine(percorsoOutput, "openf.gif"))
                ExtractResourceToDisk("closef.gif", System.IO.Path.Combine(percorsoOutput, "closef.gif"))
                Dim tmpString = IO.File.ReadAllText(_DistintaPath)
                tmpString = tmpString.Replace("../openf.gif", "openf.gif")
                tmpString = tmpString.Replace("../closef.gif", "closef.gif")
                IO.File.WriteAllText(_DistintaPath, tmpString)
                'CARCO-85 fine
            End If

        Catch ex As System.Exception
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, DumpException(ex))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
            ee.RC = CodiciRitorno.ErroriApplicativi
            ScriviContenutoUniEM = False
        End Try
    End Function

#Region "Gestione esportazione dati anagrafici"
    ''' <summary>
    ''' Selects the stylesheet pair and output-name suffix in ExportCCDataByMode. EMens reuses the
    ''' PosContributiva stylesheets and differs only in the file names.
    ''' </summary>
    Private Enum CCExportMode
        PosContributiva = 0
        EMens = 1 'CARC54
        PosSportSpett = 2
        PosDMAG = 3
    End Enum

    ''' <summary>
    ''' Exports every control-card file that exists, in order: the main card (EMens or
    ''' PosContributiva mode, by format), then Enpals, then DMAG. A step runs only while all earlier
    ''' ones succeeded. A missing file is skipped without affecting the result, so with no files at
    ''' all the method returns True.
    ''' </summary>
    Public Function ExportCCData(ByVal percorsoOutput As String) As Boolean

        ExportCCData = True

        ' if there is a control card estesa, export
        If _isEMens And File.Exists(_xi.Ambiente.File_CarContrPath) Then
            ExportCCData = ExportCCDataByMode(Workflow.CCExportMode.EMens, _xi.Ambiente.File_CarContrPath, percorsoOutput)
        End If

        If ExportCCData And Not _isEMens And File.Exists(_xi.Ambiente.File_CarContrPath) Then
            ExportCCData = ExportCCDataByMode(Workflow.CCExportMode.PosContributiva, _xi.Ambiente.File_CarContrPath, percorsoOutput)
        End If

        If ExportCCData And File.Exists(_xi.Ambiente.File_CarContrEnpalsPath) Then
            ExportCCData = ExportCCDataByMode(Workflow.CCExportMode.PosSportSpett, _xi.Ambiente.File_CarContrEnpalsPath, percorsoOutput)
        End If

        If ExportCCData And File.Exists(_xi.Ambiente.File_CarContrDMAGPath) Then
            ExportCCData = ExportCCDataByMode(Workflow.CCExportMode.PosDMAG, _xi.Ambiente.File_CarContrDMAGPath, percorsoOutput)
        End If
    End Function

    ''' <summary>
    ''' Writes a CSV and then an HTML view of ccFileName into percorsoOutput. Each is named after
    ''' the input declaration with a mode suffix, for example Lotto1_CCExport_PosDMAG.csv. Each is
    ''' first built in its own temp file and then moved over any previous output. The HTML step runs
    ''' only if the CSV is in place, and the result is whether the last produced file exists.
    ''' </summary>
    Private Function ExportCCDataByMode(ByVal Mode As CCExportMode, ByVal ccFileName As String, ByVal percorsoOutput As String) As Boolean
        ExportCCDataByMode = False
        Try

            Dim csvFileName, htmlFileName, htmlXsltPath, csvXsltPath As String
            csvFileName = String.Empty
            htmlFileName = String.Empty
            htmlXsltPath = String.Empty
            csvXsltPath = String.Empty

            Select Case Mode
                Case CCExportMode.PosContributiva
                    csvXsltPath = _xi.Ambiente.File_CCViewerExportCSVPosContributiva
                    htmlXsltPath = _xi.Ambiente.File_CCViewerPosContributiva
                    csvFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_PosContributiva.csv", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
                    htmlFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_PosContributiva.html", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
                Case CCExportMode.EMens 'CARCO54
                    csvXsltPath = _xi.Ambiente.File_CCViewerExportCSVPosContributiva
                    htmlXsltPath = _xi.Ambiente.File_CCViewerPosContributiva
                    csvFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_EMens.csv", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
                    htmlFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_EMens.html", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
                Case CCExportMode.PosSportSpett
                    csvXsltPath = _xi.Ambiente.File_CCViewerExportCSVPosSportSpett
                    htmlXsltPath = _xi.Ambiente.File_CCViewerPosSportSpett
                    csvFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_PosSportSpett.csv", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
                    htmlFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_PosSportSpett.html", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
                Case CCExportMode.PosDMAG
                    csvXsltPath = _xi.Ambiente.File_CCViewerExportCSVPosDMAG
                    htmlXsltPath = _xi.Ambiente.File_CCViewerPosDMAG
                    csvFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_PosDMAG.csv", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
                    htmlFileName = System.IO.Path.Combine(percorsoOutput, String.Format("{0}_CCExport_PosDMAG.html", System.IO.Path.GetFileNameWithoutExtension(_xi.Ambiente.File_UNIEMENSInputFilePath)))
            End Select

            Dim xslSettings As XsltSettings = New XsltSettings(False, True)
            ' Setting on the script (for CSV export) but disabling document() (for HTML viewer)
            ' File_CCViewerExportTempFile & File_CCViewerLoadTempFile are separate since these transformation could be concurrent
            xslSettings.EnableScript = True
            Dim xslArgs As XsltArgumentList

            ' delete temp file
            If File.Exists(_xi.Ambiente.File_CCViewerExportTempFile) Then
                File.Delete(_xi.Ambiente.File_CCViewerExportTempFile)
            End If

            ' first export csv
            xslArgs = New XsltArgumentList
            ' The CSV separator is the list separator of the culture read by GetDefaultCulture, so
            ' it follows the machine's regional settings.
            xslArgs.AddParam("List_Separator", "", GetDefaultCulture.TextInfo.ListSeparator)

            ' The Using closes the temp file before the Move below, which needs it released.
            Using writer As TextWriter = File.CreateText(_xi.Ambiente.File_CCViewerExportTempFile)
                Dim exportXslt As New XslCompiledTransform

                exportXslt.Load(csvXsltPath, xslSettings, New XmlUrlResolver())
                exportXslt.Transform(ccFileName, xslArgs, writer)
            End Using

            ' delete previous file, if exists
            If File.Exists(csvFileName) Then
                File.Delete(csvFileName)
            End If

            ' move the new file on the correct path
            File.Move(_xi.Ambiente.File_CCViewerExportTempFile, csvFileName)

            'aggiunta alla funzione ExportCCData il risultato di esportazione in questo caso è true
            ExportCCDataByMode = System.IO.File.Exists(csvFileName)

            If ExportCCDataByMode Then 'controllo di output export hmtl lo eseguiamo solo se il csv è correttamente esportato
                ' then export html

                ' delete temp file
                If File.Exists(_xi.Ambiente.File_CCViewerLoadTempFile) Then
                    File.Delete(_xi.Ambiente.File_CCViewerLoadTempFile)
                End If

                'utilizzato un'altra istanza per non conflingere nella trasformazione di CC in CC enhanchend. 
                Dim loadXslt As New XslCompiledTransform
                loadXslt.Load(htmlXsltPath, xslSettings, New XmlUrlResolver())
                ' This overload writes the HTML straight to the temp path.
                loadXslt.Transform(ccFileName, _xi.Ambiente.File_CCViewerLoadTempFile)

                ' delete previous file, if exists
                If File.Exists(htmlFileName) Then
                    File.Delete(htmlFileName)
                End If

                ' move the new file on the correct path
                File.Move(_xi.Ambiente.File_CCViewerLoadTempFile, htmlFileName)
                ExportCCDataByMode = System.IO.File.Exists(htmlFileName)
            End If

        Catch ex As System.Exception
            ' Only a generic message naming the input file is recorded; the exception itself is
            ' not logged here.
            _xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, String.Format("Si è verificato un errore durante l'esportazione dei dati aziendali per ""{0}"": l'elaborazione non può continuare.", Path.GetFileName(_xi.Ambiente.File_UNIEMENSInputFilePath)))
            _xi.Ambiente.RitornoProgramma = RitorniProgramma.Errori
        End Try

    End Function

    Private Function GetDefaultCulture() As CultureInfo

        ' A new thread starts with the default culture, not with the one set on the current thread:
        ' the culture is read on a new thread and returned.

        Thread.CurrentThread.CurrentCulture.ClearCachedData()

        ' The worker thread writes its culture into CR, and Join blocks until it has, so Result is
        ' filled when returned. The ClearCachedData call above discards cached culture data, so
        ' regional settings changed during the run are read again.
        Dim S_Thread As New Threading.Thread(AddressOf RetrieveDefaultCulture)

        Dim CR As New CultureRetriever
        S_Thread.Start(CR)
        S_Thread.Join()
        Return CR.Result

    End Function
    ''' <summary>
    ''' Holder through which the worker thread hands back its culture, since a started thread has no
    ''' return value.
    ''' </summary>
    Private Class CultureRetriever
        Public Result As CultureInfo
    End Class
    ''' <summary>
    ''' Runs on the worker thread. Its return value is ignored; only the write to CR matters.
    ''' </summary>
    Private Function RetrieveDefaultCulture(ByVal CR As CultureRetriever) As CultureRetriever
        CR.Result = Thread.CurrentThread.CurrentCulture
        Return CR
    End Function

#End Region

#End Region
    ''' <summary>
    ''' Copies the embedded resource named UniEMensIndivAuto.&lt;ResourceName&gt; to
    ''' FileToExtractTo, replacing any existing file. The buffer is one element longer than the
    ''' resource, and exactly the resource's length is read and written.
    ''' </summary>
    Public Function ExtractResourceToDisk(ByVal ResourceName As String, ByVal FileToExtractTo As String) As Boolean
        Dim s_input As IO.Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(String.Format("UniEMensIndivAuto.{0}", ResourceName))
        Dim fs As IO.FileStream = New IO.FileStream(FileToExtractTo, IO.FileMode.Create)
        Dim byt As Byte() = New Byte(s_input.Length) {}
        s_input.Read(byt, 0, byt.Length - 1)
        fs.Write(byt, 0, byt.Length - 1)
        fs.Flush()
        fs.Close()
        fs = Nothing
    End Function
    ''' <summary>
    ''' Builds the failure text recorded on _xi: ex.ToString(), then for each nested InnerException
    ''' a dashed separator line and that exception's ToString().
    ''' </summary>
    Private Function DumpException(ByVal ex As Exception) As String
        'CARCO-109
        Dim exemessage As String = ex.ToString()
        Dim inn As Exception = ex.InnerException
        While inn IsNot Nothing
            exemessage &= vbCrLf & "-----------------------------------" & vbCrLf & inn.ToString()
            inn = inn.InnerException
        End While
        Return exemessage
    End Function

End Class
