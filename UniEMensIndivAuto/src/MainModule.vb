' Runs a command-line batch check of XML input flows, driven by one XML job file given as the only
' argument. The job file is schema-validated and loaded into the shared IXML object. Its
' environment section then sets up a per-run temporary folder, the network proxy and the
' downloaded controls. Each input file matching the configured folder and mask goes through a
' chain of workflow phases, each gated on that file's return code. Outcomes and run totals build
' up on IXML, the temporary folder is deleted, and the updated job file is written back over its
' own path before the run status becomes the exit code.
Imports PlainLogger.PlainLogger

Module MainModule
    ''' <summary>
    ''' Shared by every phase of Main. It is assigned in phase 1, read and updated by each later
    ''' step, and stored back to the job file path at the end. It stays Nothing when Main runs
    ''' without arguments, which is why that case returns before any use.
    ''' </summary>
    Public IXML As XmlInterface.UniEMensIndivAutoInterface

    ''' <summary>
    ''' Values 3 and 4 are returned straight from Main, before the job file is written back. On the
    ''' normal path the exit code is instead the RitornoProgramma value held in the job file's
    ''' environment section.
    ''' </summary>
    Public Enum ProgramExitCodes ' ATTENZIONE: il valore dei codici e il loro ordine variano giocoforza questo programma al programma chiamante>
        OK = 0
        Avvisi = 1
        Errori = 2
        XMLInterfaceNotValid = 3
        XMLParametersNotValid = 4
    End Enum

    ''' <summary>
    ''' Single-threaded apartment for the main thread, as expected by the Windows Forms calls used
    ''' below (StartupPath, DoEvents).
    ''' </summary>
    <STAThread>
    Function Main(args As String()) As Integer
        Dim NoArgs As Boolean
        Dim XMLinterfaceFilePath As String = String.Empty

        ' {{{ Fase 0 - Verifica parametri su riga di comando
        ' L'applicazione è progettata per avviarsi dal programma chiamante, pertanto non ci sono limitazioni di iterazione da riga di comando (nessun /h,/? e simili). E' possibile comunque avviare l'applicazione senza parametri ad esclusivo scopo di sviluppo, e visualizzare un help da riga di comando.
        NoArgs = False
        ' With no arguments the program only prints version and usage further down. Any count
        ' other than one is rejected, so a path containing spaces must be quoted to arrive as a
        ' single argument.
        If args.Length = 0 Then NoArgs = True
        If Not NoArgs And args.Count <> 1 Then
            Console.WriteLine("Errati parametri su riga di comando: il programma accetta un unico parametro indicante percorso completo del file XML di interfaccia")
            Return ProgramExitCodes.XMLParametersNotValid
        End If

        ' Exists resolves a relative argument against the current directory, the same base the
        ' Combine call below uses to make the path absolute.
        If Not NoArgs AndAlso Not System.IO.File.Exists(args(0)) Then
            Console.WriteLine("Errati parametri su riga di comando: il file specificato non è stato trovato o non è accessibile")
            Return ProgramExitCodes.XMLParametersNotValid
        End If

        If Not NoArgs Then
            XMLinterfaceFilePath = args(0)
            Try
                ' An absolute path is needed because its directory later names the validation log
                ' and serves as the default input folder. For example, "my elab.xml" run from
                ' C:\Dati becomes C:\Dati\my elab.xml.
                If Not System.IO.Path.IsPathRooted(XMLinterfaceFilePath) Then
                    XMLinterfaceFilePath = System.IO.Path.Combine(System.IO.Directory.GetCurrentDirectory, XMLinterfaceFilePath)
                End If
            Catch ex As Exception
                Console.WriteLine("Errati parametri su riga di comando: il programma accetta un unico parametro indicante percorso completo del file XML di interfaccia")
                Return ProgramExitCodes.XMLParametersNotValid
            End Try
        End If
        ' }}}

        If Not NoArgs Then
            ' {{{ Fase 0.5 - Validazione del file di interfaccia.
            Dim ErrorString As String = String.Empty
            Dim ErrorFilePath As String
            ' For a job file C:\Dati\myelab.xml the log is
            ' C:\Dati\myelab_ErroriValidazioneInterfaccia.log, placed next to the job file.
            ErrorFilePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(XMLinterfaceFilePath),
                String.Format("{0}_ErroriValidazioneInterfaccia.log",
                System.IO.Path.GetFileNameWithoutExtension(XMLinterfaceFilePath)))


            Try
                ' A leftover log from an earlier run is removed first, so it is not taken as this
                ' run's result. A failed delete is only reported on the console, and validation
                ' still goes ahead.
                If System.IO.File.Exists(ErrorFilePath) Then System.IO.File.Delete(ErrorFilePath)
            Catch ex As Exception
                Console.WriteLine(String.Format("Impossibile eliminare preventivamente il file di log degli errori di validazione interfaccia ""{0}"", probabilmente è in uso.", ErrorFilePath))
            End Try


            Try
                ' IsValid receives the executable's folder and reports problems through
                ' ErrorString, which is saved to the log. A False result and an exception both end
                ' the run with XMLInterfaceNotValid. If the log cannot be written, the errors are
                ' printed on the console instead.
                If Not XmlInterface.UniEMensIndivAutoInterface.IsValid(XMLinterfaceFilePath, Windows.Forms.Application.StartupPath, ErrorString) Then
                    Try
                        System.IO.File.WriteAllText(ErrorFilePath, ErrorString)
                    Catch ex As Exception
                        Console.WriteLine(String.Format("Impossibile salvare gli errori di validazione interfaccia nel file di log ""{0}"": {1} - Errori:" & vbNewLine & "{2}", ErrorFilePath, ex.ToString, ErrorString))
                    End Try
                    Return ProgramExitCodes.XMLInterfaceNotValid
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("Si è verificato un errore durante la validazione del file XML di interfaccia, impossibile proseguire l'elaborazione. Dettagli dell'errore: {0}", ex.ToString))
                Return ProgramExitCodes.XMLInterfaceNotValid
            End Try
            ' }}}

            ' {{{ Fase 1 - Lettura del file XML di interfaccia
            Try
                ' Restore builds the object from the job file. The three assignments after it wire
                ' back-references between the root, its environment section and the two index
                ' objects, so that environment methods called later can reach them.
                IXML = XmlInterface.UniEMensIndivAutoInterface.Restore(XMLinterfaceFilePath)
                IXML.Ambiente.Interface = IXML
                IXML.Ambiente.UniEmensIndex.Ambiente = IXML.Ambiente
                IXML.Ambiente.EMensIndex.Ambiente = IXML.Ambiente
                ' Start time is taken once the job file has loaded. Phase 6 subtracts it from the
                ' end time to get total and average durations.
                IXML.Riepilogo.TimeStampInizio = DateTime.Now
                IXML.AddMessaggioConTimestamp(,, "Applicazione avviata")
            Catch ex As Exception
                Console.WriteLine(String.Format("Si è verificato un errore durante l'interpretazione del file XML di interfaccia, impossibile proseguire l'elaborazione. Dettagli dell'errore: {0}", ex.ToString))
                Return ProgramExitCodes.XMLInterfaceNotValid
            End Try
            ' }}}
        End If

        Dim ControlVersion As String
        Dim InterfaceProtocolVersion As String
        ' Both versions are read even in the no-argument case, because the usage screen prints
        ' them. The protocol version comes from the application settings as Base64 text decoded to
        ' ASCII, so a missing or malformed setting throws at this point.
        ControlVersion = EnvironmentManager.GetConfiguredVersion()
        InterfaceProtocolVersion = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(System.Configuration.ConfigurationManager.AppSettings.Get("versioneProtocolloInterfaccia")))

        ' Development-only path. With no job file IXML is Nothing, so the method must return
        ' before any phase below uses it.
        If NoArgs Then
            Console.WriteLine("")
            Console.WriteLine("---------------------------------------------------------------------------------------")
            Console.WriteLine("Software di Controllo UniEMens Individuale Automatizzato")
            Console.WriteLine("Copyright (C)2009-2021 ValriRen (LANDERIO)")
            Console.WriteLine("---------------------------------------------------------------------------------------")
            Console.WriteLine(String.Format("Versione software: {0}", ControlVersion))
            Console.WriteLine(String.Format("Versione protocollo: {0}", InterfaceProtocolVersion))
            Console.WriteLine("---------------------------------------------------------------------------------------")
            Console.WriteLine("Utilizzo del programma: ")
            Console.WriteLine("  > UniEMensIndivAuto.exe [file interfaccia xml]")
            Console.WriteLine("  Esempi: ")
            Console.WriteLine("  > UniEMensIndivAuto.exe C:\Dati\myelab.xml")
            Console.WriteLine("  > UniEMensIndivAuto.exe ""C:\Dati\my elab.xml""")
            Console.WriteLine("  > ""C:\Program Files\LANDERIO\LANDERIO UniEMens Individuale Automatico\UniEMensIndivAuto.exe"" ..\Dati\myelab.xml")
            Console.WriteLine("  > ""C:\Program Files\LANDERIO\LANDERIO UniEMens Individuale Automatico\UniEMensIndivAuto.exe"" ""my elab.xml""")
            Console.WriteLine("")
            Return ProgramExitCodes.OK
        End If


        ' {{{ Fase 2 - Verifica parametri fondamentali da XML di interfaccia (ritorna ProgramExitCodes.XMLInterfaceNotValid)
        If InterfaceProtocolVersion <> IXML.Ambiente.VersioneProtocolloInterfaccia Then
            ' A mismatch between the protocol this build expects and the one declared in the job
            ' file stops the run. This happens before RitornoProgramma is set or Store is reached,
            ' so the job file on disk is left unchanged.
            Console.WriteLine(String.Format("La versione software specificata nel file XML di controllo ({0}) differisce da quella corrente ({1})", IXML.Ambiente.VersioneProtocolloInterfaccia, InterfaceProtocolVersion))
            ' Non saranno scritti controlli nell'XML di interfaccia se le versioni sono differenti
            Return ProgramExitCodes.XMLInterfaceNotValid
        End If

        ' Run status starts at Ok. Each setup step below runs only while the status is not Errori.
        ' Problems either lower it to Avvisi or set Errori, and no later step in this method moves
        ' Errori back.
        IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Ok

        ' {{{ Fase 3 - Predisposizione ambiente di elaborazione
        ' a. Apertura Log
        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori Then
            Try
                ' Logging is on only when the LoggingEnabled setting is exactly "1". A missing
                ' setting makes Equals throw on Nothing, which lands in the handler. The handler
                ' only downgrades the run to Avvisi and records the reason.
                Enabled = System.Configuration.ConfigurationManager.AppSettings.Get("LoggingEnabled").Equals("1")
                If Enabled Then
                    IXML.AddMessaggioConTimestamp(,, String.Format("Il sottosistema di log su file è attivo su ""{0}""", FileName))
                End If
                Log(LOG_LEVEL.DEBUG, "Inizio esecuzione applicazione versione " & ControlVersion)
            Catch ex As Exception
                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Attenzione,, "Non è stato possibile avviare correttamente il sottosistema di log." & vbNewLine & "L'applicazione funzionerà correttamente, ma non saranno registrate informazioni relative ad evenuali errori durante l'esecuzione." & vbNewLine & "Si consiglia di contattare il supporto informatico riportando le seguenti informazioni:" & vbNewLine & ex.Message)
                IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Avvisi
            End Try
        End If

        ' Records whether the temporary path was defaulted, so it can be cleared again before the
        ' job file is stored, and the caller's value, which is stored back instead of the GUID subfolder.
        Dim TempFilePathSETbyMe As Boolean = False
        ' Read before the GUID suffix is appended below, so this is exactly what the caller wrote.
        Dim TempFilePathDelChiamante As String = IXML.Ambiente.PercorsoFileTemporanei

        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori Then
            Try
                If String.IsNullOrEmpty(IXML.Ambiente.PercorsoFileTemporanei) Then
                    TempFilePathSETbyMe = True
                    ' Each run works in a fresh GUID-named subfolder, under either the system temp
                    ' folder or the caller's folder. Runs sharing a base path therefore get
                    ' separate folders, and phase 5 can delete the whole subfolder recursively.
                    IXML.Ambiente.PercorsoFileTemporanei = IO.Path.Combine(System.IO.Path.GetTempPath, System.Guid.NewGuid.ToString)
                    IXML.AddMessaggioConTimestamp(, , String.Format("In assenza di un percorso specifico per i file temporanei, si assume quello predefinito del sistema operativo."))
                Else
                    IXML.Ambiente.PercorsoFileTemporanei = IO.Path.Combine(IXML.Ambiente.PercorsoFileTemporanei, System.Guid.NewGuid.ToString)
                End If
                ' CreateDirectory also creates missing parents and does nothing if the folder
                ' exists. Both the Exists check and the handler set Errori, which stops every
                ' later setup step and skips the file loop.
                IO.Directory.CreateDirectory(IXML.Ambiente.PercorsoFileTemporanei)
                If Not IO.Directory.Exists(IXML.Ambiente.PercorsoFileTemporanei) Then
                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Il percorso specificato nel nodo <PercorsoFileTemporanei> ({0}) non è risultato valido, o non è accessibile dal programma.", IXML.Ambiente.PercorsoFileTemporanei))
                    IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
                End If
            Catch ex As Exception
                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, "Non è stato possibile creare la cartella per il percorso di lavoro. Verificare quanto eventualmente specificato nel nodo <PercorsoFileTemporanei>.")
                IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
            End Try
        End If

        ' Existence alone is not enough. Write permission is tested separately because the working
        ' folders and per-file files of later phases are created inside this folder.
        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori AndAlso Not XmlInterface.Ambiente.IsDirectoryWritable(IXML.Ambiente.PercorsoFileTemporanei) Then
            IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Il percorso specificato nel nodo <PercorsoFileTemporanei> ({0}) non è sufficientemente accessibile dal programma (impossibile ottenere i permessi di scrittura).", IXML.Ambiente.PercorsoFileTemporanei))
            IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
        End If


        ' b. Predisposizione percorso e Cartelle di Lavoro
        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori Then
            Try
                ' Must follow the final choice of PercorsoFileTemporanei, because the working
                ' folders are prepared inside it.
                IXML.Ambiente.ImpostaPercorsi()
            Catch ex As Exception
                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Non è stato possibile predisporre le cartelle all'iterno del percorso di lavoro ({0}). Verificare quanto eventualmente specificato nel nodo <PercorsoFileTemporanei>. L'errore riscontrato è: {1}", IXML.Ambiente.PercorsoFileTemporanei, ex.Message))
                IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
            End Try
        End If

        ' c. Gestione del Proxy
        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori Then
            Try
                ' A proxy failure only downgrades the run to Avvisi, and the control download that
                ' follows is still attempted.
                IXML.Ambiente.GestioneProxy()
            Catch ex As Exception
                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Attenzione,, String.Format("Non è stato possibile impostare correttamente il proxy di rete per la connessione a Internet: si tenta comunque l'elaborazione. Verificare il contenuto del nodo <ProxyRete>. L'errore riscontrato è: {0}", ex.Message))
                IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Avvisi
            End Try
        End If

        ' d. Download Controlli
        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori Then
            Try
                ' UniEmensIndex.Versione is read right after this step and again for every file
                ' outcome. A failed download therefore sets Errori, which skips both the version
                ' check and the whole file loop.
                IXML.Ambiente.DownloadControlli()
            Catch ex As Exception
                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Non è stato possibile scaricare i ""Controlli"" dal server LANDERIO di riferimento. L'errore riscontrato è: {0}", ex.Message))
                IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
            End Try
        End If

        ' e. Verifica versione software
        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori AndAlso ControlVersion <> IXML.Ambiente.UniEmensIndex.Versione.VersSFTW Then
            ' The running build must equal the software version published in the index. The
            ' comparison is plain string inequality, so any difference stops the run, whether the
            ' build is older or newer.
            IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("La versione del software in uso ({0}) non corrisponde all'ultima rilasciata da LANDERIO ({1}). E' necessario ottenere la versione corretta ed aggiornata del software.", ControlVersion, IXML.Ambiente.UniEmensIndex.Versione.VersSFTW))
            IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
        End If

        ' }}}

        ' {{{ Fase 4 - Elaborazione dei singoli file
        ' Parametri non fondamentali da XML di interfaccia => si cerca di proseguire che l'eventuale configurazione errata di questi parametri non permette all'applicazione di lavorare nel COMPLESSO, ma solo per qualche file (esempio: sottracartelle file mancanti, file eseguibili non trovati/non configurati => esclusione di alcune componenti, distruzione della coerenza generale dell'elaborazione). Nel caso di malfunzionamento generale, comunque il programma si andrà a fermare al primo file.

        Dim VerificaSoloPrimoFlusso As Boolean = False
        ' True when no input folder is configured and the job file's own folder is scanned. In
        ' that mode the job file itself is skipped in the loop and left out of the count. The
        ' folder setting is cleared again before storing.
        Dim FilesDaElaborare() As String
        Dim Eccezioni() As String
        Dim Singolo As String
        ' The file loop runs only if setup left the run short of Errori. Otherwise no folder is
        ' scanned, and control goes straight to cleanup and storing.
        If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori Then
            ' Fix default values, look for files

            If String.IsNullOrEmpty(IXML.FileDaElaborare.Percorso) Then
                ' Se non specificato, assumiamo cartella contenente il file di interfaccia
                VerificaSoloPrimoFlusso = True
                ' Default input folder: the job file's own folder.
                IXML.FileDaElaborare.Percorso = System.IO.Path.GetDirectoryName(XMLinterfaceFilePath)
                IXML.AddMessaggioConTimestamp(,, String.Format("In assenza di un percorso specifico per i file da elaborare, si assume quello contenente il file di interfaccia XML."))
            End If

            If String.IsNullOrEmpty(IXML.FileDaElaborare.MascheraFile) Then
                ' Default mask: all .xml files.
                IXML.FileDaElaborare.MascheraFile = "*.xml"
                IXML.AddMessaggioConTimestamp(,, String.Format("In assenza di un filtro specifico per i file da elaborare, si assume ""*.xml""."))
            End If

            Try
                ' Only the top folder is searched. The file system applies the mask, and on
                ' Windows a three-letter extension pattern such as *.xml also matches longer
                ' extensions like .xmlx. The extension test inside the loop rejects those with a
                ' warning.
                FilesDaElaborare = System.IO.Directory.GetFiles(IXML.FileDaElaborare.Percorso, IXML.FileDaElaborare.MascheraFile, IO.SearchOption.TopDirectoryOnly)
            Catch ex As Exception
                ' A folder that cannot be read stops the run; the job file is still written back.
                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Il percorso specificato nel nodo <Percorso> ({0}) non è risultato valido, o non è accessibile dal programma. L'errore riscontrato è: {1}", IXML.FileDaElaborare.Percorso, ex.Message))
                IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori
                ' An empty array keeps the count and the loop below valid after the error.
                FilesDaElaborare = New String() {}
            End Try
            ' Counts every mask match, including files later excluded or rejected by extension.
            ' Example: five .xml files in the job file's own folder, one being the job file, give
            ' 4. With a configured folder all five count. This figure is also the divisor for the
            ' average duration.
            IXML.Riepilogo.FlussiDaElaborare = IIf(VerificaSoloPrimoFlusso = False, FilesDaElaborare.Count, FilesDaElaborare.Count - 1)
            ' Exceptions are a pipe-separated list of bare file names, matched case-insensitively
            ' by lowering both sides. For "A.xml|b.XML" the list is {"a.xml", "b.xml"}. Entries
            ' are not trimmed, so a space after a pipe becomes part of the name.
            Eccezioni = IXML.FileDaElaborare.Eccezioni.ToLower.Split("|"c)

            ' Cominciamo la processa
            For Each Singolo In FilesDaElaborare
                ' Each file has its own handler. An unexpected exception is logged, counted, and
                ' the loop moves on. Such a file gets no outcome record and is not counted in
                ' FlussiElaborati.
                Try
                    ' {{{ Rilevazione dei file esclusi (presenti in Eccezioni)
                    If Not Eccezioni.Contains(System.IO.Path.GetFileName(Singolo).ToLower) Then
                        ' NON escluso 
                        '  {{{ Detect dell'estensione
                        If String.Compare(System.IO.Path.GetExtension(Singolo), ".xml", True) = 0 Then
                            ' Verifica modalità esecuzione TESTSOLOPRIMOFILE
                            If VerificaSoloPrimoFlusso = True And System.IO.Path.GetFileName(Singolo).Equals(System.IO.Path.GetFileName(XMLinterfaceFilePath), StringComparison.InvariantCultureIgnoreCase) Then
                                ' In that mode the job file matches the mask but is not an input
                                ' flow, so it is skipped with no outcome, message or count.
                                Continue For
                            End If

                            ' The current input path is shared state on the environment.
                            ' SetDependantFileNames is called right after it changes and before
                            ' any step below reads the other File_ paths of the environment.
                            IXML.Ambiente.File_UNIEMENSInputFilePath = Singolo
                            IXML.Ambiente.SetDependantFileNames()
                            ' The outcome record starts as OK. Its RC gates every phase below, and
                            ' the record is appended to EsitiElaborazione whatever its final
                            ' value.
                            Dim ThisFile As New XmlInterface.EsitoElaborazione With {
                                .NomeFile = IO.Path.GetFileName(IXML.Ambiente.File_UNIEMENSInputFilePath),
                                .VersCtrl = IXML.Ambiente.UniEmensIndex.Versione.VersCtrl,
                                .RC = XmlInterface.CodiciRitorno.OK
                            }


                            ' {{{ Ripulitura dei file delle cartelle "in" e "out" dei CC prima dell'elaborazione
                            Try
                                ' Clears the in/out folders of the contribution-data step before
                                ' this file. A failure marks the file ErroriApplicativi, which
                                ' skips every RC-gated phase, while the output-folder step still
                                ' runs.
                                IXML.Ambiente.PulisciCartelleCC()
                            Catch ex As Exception
                                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, DumpException(ex))
                                ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                            End Try
                            ' }}}


                            Dim IsInterop As Boolean = False

                            ' A partire da qui, lo schedario in esecuzione esiste con la sua struttura logica.

                            ' {{{ Macro Fase -1 - Verifica Integrità dei Controlli con LANDERIO
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Every phase below runs only while RC is OK or
                                ' Avvisi. The first failure fixes RC and the
                                ' remaining phases are skipped, but the file still gets an outcome
                                ' record and is counted.
                                Dim inputXDoc As System.Xml.Linq.XDocument = Nothing
                                Dim denunceElement As System.Xml.Linq.XElement
                                Try
                                    ' If loading fails, inputXDoc stays Nothing. The RC check
                                    ' below then prevents it from being read.
                                    inputXDoc = System.Xml.Linq.XDocument.Load(IXML.Ambiente.File_UNIEMENSInputFilePath)
                                Catch ex As Exception
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Il file da elaborare {0} non sembra essere in formato XML valido. Dettagli dell'errore: {1}", IXML.Ambiente.File_UNIEMENSInputFilePath, ex.Message))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End Try

                                If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                    ' Element matches the root by name without a namespace, so a
                                    ' namespaced root gives IsInterop False. IsInterop selects the
                                    ' alternate XSD and receipt stylesheets and is passed to
                                    ' Workflow and the integrity checks.
                                    denunceElement = inputXDoc.Element("DenunceRetributiveMensili")
                                    IsInterop = Not (denunceElement Is Nothing)
                                End If
                            End If


                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' The downloaded controls are checked at four checkpoints: Start,
                                ' CaratteristicheContributive, ControlliEstesi and Zippatura. Each
                                ' failure logs the text of the DC_ErrMsg setting and sets
                                ' ErroriApplicativi.
                                If Not DCBL.VerificaIntegritaControlli(IXML, IsInterop, DC_Checkpoints.Start) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, System.Configuration.ConfigurationManager.AppSettings.Get("DC_ErrMsg"))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If
                            ' }}}

                            ' {{{ Preliminare preparazione opportunità di elaborazione
                            Dim wf As New Workflow(IXML, IsInterop)
                            Dim fileDaValidare As String = String.Empty
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' If the TCTL step fails, the original input is validated instead
                                ' and the file is downgraded to Avvisi. Otherwise the TCTL output
                                ' is validated. When RC had already failed, fileDaValidare stays
                                ' empty, and only gated steps could read it.
                                If Not wf.ImpostaTCTL() Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Attenzione,, "La fase preliminare di trasformazione TCTL non è andata a buon fine: si tenta comunque la prosecuzione dell'elaborazione")
                                    ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi
                                    fileDaValidare = IXML.Ambiente.File_UNIEMENSInputFilePath
                                Else
                                    fileDaValidare = IXML.Ambiente.File_TCTLPath
                                End If
                            End If


                            ' }}}

                            ' {{{ Macro Fase 0 - Validazione File
                            ' à valle, in fileDaValidare è disponibile il file da validare (DEDUCIBILE e DELEGABILE)
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Validiamo il file di Input.

                                Try
                                    ' The schema follows IsInterop. On success the validated path
                                    ' is recorded for later steps. On failure the errors are read
                                    ' from File_LOGPath into the outcome, and the file is counted
                                    ' in FlussiNonValidi. It is counted again as blocking, because
                                    ' RC becomes ErroriBloccanti.
                                    If wf.ValidaOK(IIf(IsInterop, IXML.Ambiente.File_XSDUniemensIndEMensPath, IXML.Ambiente.File_XSDUniemensIndPath), fileDaValidare) Then
                                        ' Validazione OK
                                        IXML.Ambiente.File_ValidatedFilePath = fileDaValidare

                                        ' Post-Fase: Verifica Evaluation Version
                                        wf.CheckEvaluationVersion()
                                    Else
                                        ThisFile.ErroriValidazione.Restore(IXML.Ambiente.File_LOGPath)
                                        IXML.Riepilogo.FlussiNonValidi += 1
                                        IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, "Non è stato possibile validare il file di input nei confronti dello ""Schema di IN"": l'elaborazione non può continuare.")
                                        IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, ThisFile.ErroriValidazioneAsString)
                                        ThisFile.RC = XmlInterface.CodiciRitorno.ErroriBloccanti
                                    End If
                                Catch ex As Exception
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, DumpException(ex))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End Try
                            End If
                            ' }}}

                            ' {{{ Macro Fase 1 - Ricerca Posizione e Caratteristiche Contributiva + Interrogazioni con LANDERIO
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Avvio della Macro Fase
                                If Not DCBL.VerificaIntegritaControlli(IXML, IsInterop, DC_Checkpoints.CaratteristicheContributive) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, System.Configuration.ConfigurationManager.AppSettings.Get("DC_ErrMsg"))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If

                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Esecuzione della fase

                                If Not wf.RecuperaCC() Then
                                    ' Errori bloccanti, mi fermo e mostro come esito BLOCCANTI
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, "Non è stato possibile recuperare le Caratteristiche Contributive e/o validare l'Anagrafica Aziendale: l'elaborazione non può continuare.")
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                    If System.IO.File.Exists(IXML.Ambiente.File_DMAErrorResponsePath) Then
                                        ThisFile.ErroriVerificaAnagraficaExINPDAP.Restore(IXML.Ambiente.File_DMAErrorResponsePath)
                                        ThisFile.RC = XmlInterface.CodiciRitorno.ErroriBloccanti
                                    End If
                                End If
                            End If
                            ' }}}

                            ' {{{ Imposta Cartella di Output
                            Dim percorsoOutput As String = String.Empty
                            ' This step is not gated on RC and runs for every file. percorsoOutput receives the
                            ' output folder used by the export, security and content steps.
                            If Not wf.ImpostaPercorsoOutput(ThisFile, percorsoOutput) Then
                                ' A failure here overwrites whatever RC earlier phases set,
                                ' including ErroriBloccanti, with ErroriApplicativi.
                                IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Si è verificato un errore durante l'impostazione del percorso di output per ""{0}""", ThisFile.NomeFile))
                                ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                            End If
                            ' }}}


                            ' {{{ Export files for Caratteristiche Contributive
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Writes to the folder obtained above, so it depends on
                                ' ImpostaPercorsoOutput having filled percorsoOutput.
                                If Not wf.ExportCCData(percorsoOutput) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Si è verificato un errore durante la creazione dei file di export delle Caratteristiche Contributive per ""{0}"": l'elaborazione non può continuare.", ThisFile.NomeFile))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If
                            ' }}}


                            ' {{{ Macro Fase 2 - Controlli Estesi
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Avvio della Macro Fase
                                If Not DCBL.VerificaIntegritaControlli(IXML, IsInterop, DC_Checkpoints.ControlliEstesi) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, System.Configuration.ConfigurationManager.AppSettings.Get("DC_ErrMsg"))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If

                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' ControlliOK yields 0 to 4. Zero sets OK, which also replaces an
                                ' Avvisi left by the TCTL step. A nonzero result needs the outcome
                                ' file at File_LOGPath: for example 2 loads it and sets
                                ' ErroriForzabili, which the forcing step may turn into
                                ' OKConForzatura. A value above 4 with the file present leaves RC
                                ' unchanged.
                                Dim ctrlresult = wf.ControlliOK()

                                Select Case ctrlresult
                                    ' Esecuzione della fase
                                    Case 0 ' Tutto OK
                                        ThisFile.RC = XmlInterface.CodiciRitorno.OK
                                    Case Else
                                        If IO.File.Exists(IXML.Ambiente.File_LOGPath) Then
                                            ThisFile.EsitoControlliEstesi.Restore(IXML.Ambiente.File_LOGPath)
                                            Select Case ctrlresult
                                                Case 1 ' Warnings
                                                    ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi
                                                Case 2 ' Errors Forzabili
                                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriForzabili
                                                Case 3 ' Errors Bloccanti
                                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriBloccanti
                                                Case 4 ' Errors Applicativi
                                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                            End Select
                                        Else
                                            IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, "La fase dei Controlli Estesi è terminata con avvisi o errori, ma il relativo file di esito non è stato trovato: l'elaborazione non può continuare.")
                                            ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                        End If
                                End Select
                            End If

                            ' {{{ Gestione elaborazioni forzate
                            ' Forzature modalità "Interfaccia XML"
                            If ThisFile.RC = XmlInterface.CodiciRitorno.ErroriForzabili Then
                                ' Only ErroriForzabili is eligible, and IXML.ForzaturaElaborazioni
                                ' decides. If it declines and the run status is Errori, the file
                                ' becomes ErroriApplicativi. Otherwise it stays ErroriForzabili
                                ' and is counted as such.
                                If IXML.ForzaturaElaborazioni.GestisciForzatura(ThisFile) Then
                                    ThisFile.RC = XmlInterface.CodiciRitorno.OKConForzatura
                                Else
                                    If IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Errori Then ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If

                            ' From here OKConForzatura is accepted alongside OK and Avvisi. The
                            ' Zippatura check runs only in Esecuzione mode.
                            If (ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.OKConForzatura Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi) _
                                AndAlso IXML.FileDaElaborare.Modalita = XmlInterface.ModalitaEsecuzione.Esecuzione Then
                                ' Verifica Integrità Zippatura CC
                                ' N.B.
                                ' Il controllo della versione dei Controlli Centrali consente una forzatura del flusso elaborato.
                                ' Scenario: eventuali indisponibilità del web server dell'Istituto in tale fase andrebbero gestite mediante forzatura delllo scarto
                                '           dei controlli venuti meno all'integrità richiesta.
                                If Not DCBL.VerificaIntegritaControlli(IXML, IsInterop, DC_Checkpoints.Zippatura) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, System.Configuration.ConfigurationManager.AppSettings.Get("DC_ErrMsg"))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If
                            ' }}}


                            Dim XSLTvars_RicevutaStylesheetPath As String
                            Dim XSLTvars_RicevutaOKStylesheetPath As String
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.OKConForzatura Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' IIf evaluates both branches before choosing, so all four
                                ' stylesheet properties are read whatever IsInterop is.
                                XSLTvars_RicevutaStylesheetPath = IIf(IsInterop, IXML.Ambiente.File_XSLTLocalRicevutaEMensPath, IXML.Ambiente.File_XSLTLocalRicevutaPath)
                                XSLTvars_RicevutaOKStylesheetPath = IIf(IsInterop, IXML.Ambiente.File_XSLTLocalRicevutaOKEMensPath, IXML.Ambiente.File_XSLTLocalRicevutaOKPath)
                                ' VB And does not short-circuit, so both receipts are attempted
                                ' even when the first fails. Both must succeed for the file to go
                                ' on.
                                If Not (wf.RicevutaOK(XSLTvars_RicevutaOKStylesheetPath, False) And wf.RicevutaOK(XSLTvars_RicevutaStylesheetPath, True)) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, "Non è stato possibile generare o validare la ""Ricevuta"": l'elaborazione non può continuare.")
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If


                            ' {{{ Macro Fase 3 - Sicurezza

                            ' Flag di sistema, per evitare due volte lo stesso timestamp
                            Dim NowTimestamp As DateTime
                            ' The same value goes to both the security and content steps, so their
                            ' outputs carry one time.
                            NowTimestamp = Now


                            ' Avvio della fase
                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.OKConForzatura Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Produces this file's output in percorsoOutput. A failure stops
                                ' the content step that follows.
                                If Not wf.SecurityOK(ThisFile, percorsoOutput, NowTimestamp) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Non è stato possibile generare il file di output per ""{0}"": l'elaborazione non può continuare.", ThisFile.NomeFile))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If


                            If ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.OKConForzatura Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi Then
                                ' Last phase for the file. Any failure leaves the outcome as
                                ' ErroriApplicativi.
                                If Not wf.ScriviContenutoUniEM(ThisFile, percorsoOutput, NowTimestamp) Then
                                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Non è stato possibile generare i file di contenuto per ""{0}"": l'elaborazione non può continuare.", ThisFile.NomeFile))
                                    ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi
                                End If
                            End If

                            ' Aggiunta fine file all'esito globale
                            IXML.EsitiElaborazione.Add(ThisFile)

                            ' Every RC value set above falls in exactly one of the counters below,
                            ' so their sum equals FlussiElaborati. OK and Avvisi
                            ' both count as correctly processed.
                            IXML.Riepilogo.FlussiElaborati += 1
                            IXML.Riepilogo.FlussiElaboratiCorrettamente += IIf(ThisFile.RC = XmlInterface.CodiciRitorno.OK Or ThisFile.RC = XmlInterface.CodiciRitorno.Avvisi, 1, 0)
                            IXML.Riepilogo.FlussiConErroriBloccanti += IIf(ThisFile.RC = XmlInterface.CodiciRitorno.ErroriBloccanti, 1, 0)
                            IXML.Riepilogo.FlussiConErroriForzabili += IIf(ThisFile.RC = XmlInterface.CodiciRitorno.ErroriForzabili, 1, 0)
                            IXML.Riepilogo.FlussiConErroriApplicativi += IIf(ThisFile.RC = XmlInterface.CodiciRitorno.ErroriApplicativi, 1, 0)
                            IXML.Riepilogo.FlussiForzati += IIf(ThisFile.RC = XmlInterface.CodiciRitorno.OKConForzatura, 1, 0)
                        Else
                            ' Files matched by the mask but without a .xml extension, such as
                            ' .xmlx, get only a warning. They are not counted as excluded or
                            ' processed, though they stay in FlussiDaElaborare.
                            IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Attenzione,, String.Format("Il file {0}, presente nel percorso di elaborazione {1}, è stato scartato in quanto la sua estensione non è "".xml""", Singolo, IXML.FileDaElaborare.Percorso))
                        End If
                        '  }}}
                    Else
                        ' Escluso 
                        IXML.Riepilogo.FlussiEsclusi += 1
                        ' Excluded files are counted but get no outcome record.
                        IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Info,, String.Format("Il file {0}, presente nel percorso di elaborazione {1}, è stato scartato in quanto specificato nelle Eccezioni", Singolo, IXML.FileDaElaborare.Percorso))
                    End If
                    ' }}}
                Catch ex As IO.InvalidDataException
                    ' An InvalidDataException from any step counts the file as blocking, and other
                    ' exceptions as application errors. Neither adds an outcome record or
                    ' increments FlussiElaborati.
                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, ex.Message)
                    IXML.Riepilogo.FlussiConErroriBloccanti += 1
                Catch ex As Exception
                    IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Si è verificato un errore non previsto durante l'elaborazione del file ""{0}"": {1}", Singolo, DumpException(ex)))
                    IXML.Riepilogo.FlussiConErroriApplicativi += 1
                End Try
            Next
            ' Resets the shared current-file path after the loop, before the job file is stored.
            IXML.Ambiente.File_UNIEMENSInputFilePath = Nothing

        End If
        ' }}}

        ' {{{ Fase 5 - Archiviazione delle cartelle di lavoro
        Try
            ' The pause and DoEvents come before the recursive delete. A failed delete only
            ' downgrades the status to warnings, unless it is already errors.
            Threading.Thread.Sleep(1000)
            Windows.Forms.Application.DoEvents() ' Flush dei FileHandle
            ' Removes the whole GUID subfolder with the working folders inside it. This runs even
            ' when setup set Errori. If the folder was never created, the delete throws and the
            ' handler reports it.
            IO.Directory.Delete(IXML.Ambiente.PercorsoFileTemporanei, True)
        Catch ex As Exception
            IXML.AddMessaggioConTimestamp(XmlInterface.GravitaMessaggio.Errore,, String.Format("Non è stato possibile eliminare il percorso temporaneo di lavoro {0}, l'errore riscontrato è ""{1}"": si consiglia la pulizia manuale per evitare l'accumulo di file obsoleti.", IXML.Ambiente.PercorsoFileTemporanei, ex.Message))
            If IXML.Ambiente.RitornoProgramma <> XmlInterface.RitorniProgramma.Errori Then IXML.Ambiente.RitornoProgramma = XmlInterface.RitorniProgramma.Avvisi
        End Try
        ' }}}

        ' {{{ Fase 6 - Report file di Risposta
        IXML.AddMessaggioConTimestamp(,, "Applicazione terminata")
        ' TimeSpan.ToString gives [d.]hh:mm:ss.fffffff, for example 00:01:30.5000000 for ninety
        ' and a half seconds.
        IXML.Riepilogo.TimeStampFine = DateTime.Now
        ' N.B.: timestamp calcolati secondo codice Runtime
        IXML.Riepilogo.DurataComplessiva = (IXML.Riepilogo.TimeStampFine - IXML.Riepilogo.TimeStampInizio).ToString
        Try
            ' Divides the total time by FlussiDaElaborare, which counts every mask match. For
            ' example, 90 000 ms over 4 files gives 00:00:22.5000000. With zero files the division
            ' yields infinity or NaN, FromMilliseconds throws, and the empty handler leaves
            ' DurataMediaFlussi as it was.
            IXML.Riepilogo.DurataMediaFlussi = TimeSpan.FromMilliseconds((IXML.Riepilogo.TimeStampFine - IXML.Riepilogo.TimeStampInizio).TotalMilliseconds / IXML.Riepilogo.FlussiDaElaborare).ToString ' TEMPO MEDIO
        Catch
        End Try

        ' }}}

        ' Pulizia XMLInterface
        If VerificaSoloPrimoFlusso Then IXML.FileDaElaborare.Percorso = Nothing
        ' Together with clearing the defaulted input folder, this returns the caller's own
        ' settings to the job file. A rerun with the same file then defaults again and gets a
        ' fresh GUID folder.
        IXML.Ambiente.PercorsoFileTemporanei = If(TempFilePathSETbyMe, Nothing, TempFilePathDelChiamante)
        ' Writes the updated object, with messages, outcomes and totals, over the job file. The
        ' caller reads the results there as well as from the exit code.
        XmlInterface.UniEMensIndivAutoInterface.Store(XMLinterfaceFilePath, IXML)

        ' The enum value is converted to the Integer exit code.
        Return IXML.Ambiente.RitornoProgramma
    End Function

    ''' <summary>
    ''' Builds one text from the exception followed by each inner exception in turn, separated by
    ''' dashed lines. Since Exception.ToString already includes inner exceptions, a nested exception
    ''' appears inside its parent's text and again in its own section.
    ''' </summary>
    Private Function DumpException(ex As Exception) As String
        Dim cursor As Exception
        ' Assigning to the function name sets the return value, and the loop appends to it.
        DumpException = ex.ToString
        cursor = ex.InnerException
        While Not cursor Is Nothing
            DumpException &= vbNewLine & ("-----------------------------------") & vbNewLine & cursor.ToString
            cursor = cursor.InnerException
        End While

    End Function
End Module
