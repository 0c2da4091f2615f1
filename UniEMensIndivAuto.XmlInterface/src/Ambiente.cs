/*
 * Holds the run environment read from the job file's Ambiente section and derives from
 * PercorsoFileTemporanei every working folder and file path the processing uses, together with the
 * two downloaded control collections. The calls have an order: set PercorsoFileTemporanei, call
 * ImpostaPercorsi once to create the folders and fix the collection paths, then for each input set
 * File_UNIEMENSInputFilePath and call SetDependantFileNames, with PulisciCartelleCC emptying the
 * contribution-data folders between inputs. GestioneProxy changes the proxy for the whole process,
 * and DownloadControlli fills the Controlli and ControlliEMens folders and replaces both Index
 * objects with the ones read from the downloaded Index.xml files. The DataMember properties are
 * the job-file settings; everything marked XmlIgnore is state of the current run.
 */
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace UniEMensIndivAuto.XmlInterface
{
    /// <summary>
    /// The Ambiente section of the job file, plus the environment of the run: the working paths,
    /// the downloaded control collections and their indexes.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Ambiente
    {
        [DataMember]
        public string VersioneProtocolloInterfaccia { get; set; }
        /// <summary>
        /// Root of all derived paths; it must be set before ImpostaPercorsi, since a null value
        /// makes Path.Combine there throw ArgumentNullException.
        /// </summary>
        [DataMember]
        public string PercorsoFileTemporanei { get; set; }
        [DataMember]
        public string PercorsoOutput { get; set; }
        [DataMember]
        public CostantiSINO SeparaPercorsiOutput { get; set; }
        [DataMember]
        public CostantiSINO MessaggiVerbosi { get; set; }
        [DataMember]
        public CostantiSINO EchoMessaggiSuConsole { get; set; }
        /// <summary>
        /// Read only by GestioneProxy, where null counts as no proxy.
        /// </summary>
        [DataMember]
        public ProxyRete ProxyRete { get; set; }
        /// <summary>
        /// The forcing logic sets it: the forcing tests expect Avvisi when an error lacks its code
        /// key and Errori when no declaration matches.
        /// </summary>
        [DataMember]
        public RitorniProgramma RitornoProgramma { get; set; }

        /// <summary>
        /// Excluded from XML so that saving does not recurse back into the parent object.
        /// </summary>
        [XmlIgnore]
        public UniEMensIndivAutoInterface Interface { get; set; }
        /// <summary>
        /// Created empty by the constructor and replaced by DownloadControlli with the index read
        /// from the downloaded Controlli/Index.xml.
        /// </summary>
        [XmlIgnore]
        public Index UniEmensIndex { get; set; }
        /// <summary>
        /// Same as UniEmensIndex, for the ControlliEMens collection.
        /// </summary>
        [XmlIgnore]
        public Index EMensIndex { get; set; }

        // Cartelle di lavoro (sotto PercorsoFileTemporanei)
        [XmlIgnore]
        public string Folder_ControlliPath { get; set; }
        [XmlIgnore]
        public string Folder_ControlliEMensPath { get; set; }
        [XmlIgnore]
        public string Folder_XMLLocalPath { get; set; }
        [XmlIgnore]
        public string Folder_XMLLocalEMensPath { get; set; }
        [XmlIgnore]
        public string Folder_XSLTLocalPath { get; set; }
        [XmlIgnore]
        public string Folder_XSLTLocalEMensPath { get; set; }
        [XmlIgnore]
        public string Folder_OutputPath { get; set; }
        [XmlIgnore]
        public string Folder_BackupPath { get; set; }
        /// <summary>
        /// The three CarContr folders are the ones PulisciCartelleCC empties; SetDependantFileNames
        /// puts fixed-name files in them.
        /// </summary>
        [XmlIgnore]
        public string Folder_CarContrPath { get; set; }
        [XmlIgnore]
        public string Folder_CarContrEnpalsPath { get; set; }
        [XmlIgnore]
        public string Folder_CarContrDMAGPath { get; set; }

        // Collezione "Controlli" (UniEMens)
        [XmlIgnore]
        public string File_IndexPath { get; set; }
        [XmlIgnore]
        public string File_InterrogazioneCCPath { get; set; }
        [XmlIgnore]
        public string File_XSDUniemensIndPath { get; set; }
        [XmlIgnore]
        public string File_XSDLocalRicevuta_Path { get; set; }
        [XmlIgnore]
        public string File_XSLTTCTLPath { get; set; }
        [XmlIgnore]
        public string File_XSLTUniemensPath { get; set; }
        [XmlIgnore]
        public string File_XSLTLocalRicevutaPath { get; set; }
        [XmlIgnore]
        public string File_XSLTLocalRicevutaOKPath { get; set; }
        [XmlIgnore]
        public string File_XSLTNormalizzaOKPath { get; set; }
        [XmlIgnore]
        public string File_XSLTUniemensOutErrors { get; set; }
        [XmlIgnore]
        public string File_XSLTAggiuntaNamespace { get; set; }
        [XmlIgnore]
        public string File_XSLTUniemensCCPath { get; set; }
        [XmlIgnore]
        public string File_XSLTUniemensCCEnpalsPath { get; set; }
        [XmlIgnore]
        public string File_XSLTUniemensCCDMAGPath { get; set; }
        [XmlIgnore]
        public string File_XSLTUniemensCCPosPAPath { get; set; }
        [XmlIgnore]
        public string File_XsltTrasformaDMAG { get; set; }
        [XmlIgnore]
        public string File_CCViewerExportCSVPosContributiva { get; set; }
        [XmlIgnore]
        public string File_CCViewerPosContributiva { get; set; }
        [XmlIgnore]
        public string File_CCViewerExportCSVPosSportSpett { get; set; }
        [XmlIgnore]
        public string File_CCViewerPosSportSpett { get; set; }
        [XmlIgnore]
        public string File_CCViewerExportCSVPosDMAG { get; set; }
        [XmlIgnore]
        public string File_CCViewerPosDMAG { get; set; }

        // Collezione "ControlliEMens"
        [XmlIgnore]
        public string File_IndexEMensPath { get; set; }
        [XmlIgnore]
        public string File_XSDUniemensIndEMensPath { get; set; }
        [XmlIgnore]
        public string File_XSDLocalRicevutaEMens_Path { get; set; }
        [XmlIgnore]
        public string File_XSLTTCTLEMensPath { get; set; }
        [XmlIgnore]
        public string File_XSLTEMensPath { get; set; }
        [XmlIgnore]
        public string File_XSLTLocalRicevutaEMensPath { get; set; }
        [XmlIgnore]
        public string File_XSLTLocalRicevutaOKEMensPath { get; set; }
        [XmlIgnore]
        public string File_XSLTNormalizzaOKEMensPath { get; set; }
        [XmlIgnore]
        public string File_XSLTEmensOutErrors { get; set; }
        [XmlIgnore]
        public string File_XSLTAggiuntaNamespaceEmens { get; set; }
        [XmlIgnore]
        public string File_XSLTEmensCCPath { get; set; }

        // File temporanei dell'export delle Caratteristiche Contributive
        [XmlIgnore]
        public string File_CCViewerExportTempFile { get; set; }
        [XmlIgnore]
        public string File_CCViewerLoadTempFile { get; set; }

        // File del singolo flusso in elaborazione
        [XmlIgnore]
        public string File_UNIEMENSInputFilePath { get; set; }
        [XmlIgnore]
        public string File_ValidatedFilePath { get; set; }
        /// <summary>
        /// Not set here; the forcing tests show GestisciForzatura switching it to a copy ending in
        /// _CC_Forz.xml when it forces errors.
        /// </summary>
        [XmlIgnore]
        public string File_CheckControlliEstesiPath { get; set; }
        [XmlIgnore]
        public string File_TCTLPath { get; set; }
        [XmlIgnore]
        public string File_LOGPath { get; set; }
        [XmlIgnore]
        public string File_CarContrPath { get; set; }
        [XmlIgnore]
        public string File_CarContrEnpalsPath { get; set; }
        [XmlIgnore]
        public string File_CarContrDMAGPath { get; set; }
        [XmlIgnore]
        public string File_CarContrDMAGPathDS { get; set; }
        [XmlIgnore]
        public string File_CCPath { get; set; }
        [XmlIgnore]
        public string File_CCErrorResponsePath { get; set; }
        [XmlIgnore]
        public string File_CCLOGPath { get; set; }
        [XmlIgnore]
        public string File_CCEnpalsPath { get; set; }
        [XmlIgnore]
        public string File_CCEnpalsErrorResponsePath { get; set; }
        [XmlIgnore]
        public string File_CCDMAGPath { get; set; }
        [XmlIgnore]
        public string File_CCDMAGErrorResponsePath { get; set; }
        [XmlIgnore]
        public string File_DMAResponsePath { get; set; }
        [XmlIgnore]
        public string File_DMAErrorResponsePath { get; set; }
        [XmlIgnore]
        public string File_CarContrPosPAXMLPath { get; set; }
        [XmlIgnore]
        public string File_RicevutaPath { get; set; }
        [XmlIgnore]
        public string File_RicevutaOKPath { get; set; }
        [XmlIgnore]
        public string File_RicevutaOKWithErrorsPath { get; set; }
        [XmlIgnore]
        public string File_RicevutaEMensPath { get; set; }
        [XmlIgnore]
        public string File_RicevutaOKEMensPath { get; set; }
        [XmlIgnore]
        public string File_RicevutaOKWithErrorsEMensPath { get; set; }
        [XmlIgnore]
        public string File_FileOKPath { get; set; }
        [XmlIgnore]
        public string File_SbinatoreOKPath { get; set; }
        [XmlIgnore]
        public string File_SbinatoreConNamespaceOKPath { get; set; }
        [XmlIgnore]
        public string File_FileToTransmitPath { get; set; }

        /// <summary>
        /// XmlSerializer runs this constructor, so the indexes exist right after Restore; their
        /// Ambiente link is set again by the caller after reading the job file.
        /// </summary>
        public Ambiente()
        {
            UniEmensIndex = new Index();
            // Each index links back to this instance; DownloadIndex sets the same link on the
            // index that replaces it.
            UniEmensIndex.Ambiente = this;
            EMensIndex = new Index();
            EMensIndex.Ambiente = this;
        }

        /// <summary>
        /// Creates the working folders under PercorsoFileTemporanei and sets the paths that do not
        /// depend on the file being processed.
        /// </summary>
        public void ImpostaPercorsi()
        {
            string t = PercorsoFileTemporanei;

            // Collezioni scaricate dal server: ognuna con le sottocartelle XML, XSD e XSLT
            Folder_ControlliPath = Path.Combine(t, "Controlli");
            Folder_ControlliEMensPath = Path.Combine(t, "ControlliEMens");
            Folder_XMLLocalPath = Path.Combine(Folder_ControlliPath, "XML");
            Folder_XMLLocalEMensPath = Path.Combine(Folder_ControlliEMensPath, "XML");
            Folder_XSLTLocalPath = Path.Combine(Folder_ControlliPath, "XSLT");
            Folder_XSLTLocalEMensPath = Path.Combine(Folder_ControlliEMensPath, "XSLT");
            // The XSD folders are kept only in locals: no property holds them, and the schema
            // paths below are built from them.
            string xsdLocalPath = Path.Combine(Folder_ControlliPath, "XSD");
            string xsdLocalEMensPath = Path.Combine(Folder_ControlliEMensPath, "XSD");

            // Output, Backup and the three CarContr folders sit directly under t, beside the two
            // collections.
            Folder_OutputPath = Path.Combine(t, "Output");
            Folder_BackupPath = Path.Combine(t, "Backup");
            Folder_CarContrPath = Path.Combine(t, "CarContr");
            Folder_CarContrEnpalsPath = Path.Combine(t, "CarContrEnpals");
            Folder_CarContrDMAGPath = Path.Combine(t, "CarContrDMAG");

            // Only leaf folders are listed, because Directory.CreateDirectory also creates missing
            // parents such as Controlli and ControlliEMens; with svuota false, files downloaded on
            // an earlier run stay in place.
            foreach (string folder in new string[] { Folder_XMLLocalPath, xsdLocalPath, Folder_XSLTLocalPath,
                Folder_XMLLocalEMensPath, xsdLocalEMensPath, Folder_XSLTLocalEMensPath,
                Folder_OutputPath, Folder_BackupPath, Folder_CarContrPath, Folder_CarContrEnpalsPath, Folder_CarContrDMAGPath })
            {
                EnsureFolder(folder, false);
            }

            // Collezione "Controlli" (UniEMens)
            File_IndexPath = Path.Combine(Folder_ControlliPath, "Index.xml");
            File_InterrogazioneCCPath = Path.Combine(Folder_XMLLocalPath, "InterrogazioneCC.xml");
            File_XSDUniemensIndPath = Path.Combine(xsdLocalPath, "UniEmensIndividuale.xsd");
            File_XSDLocalRicevuta_Path = Path.Combine(xsdLocalPath, "Ricevuta.xsd");
            File_XSLTTCTLPath = Path.Combine(Folder_XSLTLocalPath, "TCTL.xslt");
            File_XSLTUniemensPath = Path.Combine(Folder_XSLTLocalPath, "ControlliEstesi.xslt");
            File_XSLTLocalRicevutaOKPath = Path.Combine(Folder_XSLTLocalPath, "RicevutaOK.xslt");
            File_XSLTLocalRicevutaPath = Path.Combine(Folder_XSLTLocalPath, "Ricevuta.xslt");
            File_XSLTNormalizzaOKPath = Path.Combine(Folder_XSLTLocalPath, "NormalizzaOK.xslt");
            File_XSLTUniemensOutErrors = Path.Combine(Folder_XSLTLocalPath, "OutErrors.xslt");
            File_XSLTAggiuntaNamespace = Path.Combine(Folder_XSLTLocalPath, "AggiuntaNamespace.xslt");
            File_XSLTUniemensCCPath = Path.Combine(Folder_XSLTLocalPath, "UniEmensCC.xslt");
            File_XSLTUniemensCCEnpalsPath = Path.Combine(Folder_XSLTLocalPath, "UniEmensCCEnpals.xslt");
            File_XSLTUniemensCCDMAGPath = Path.Combine(Folder_XSLTLocalPath, "UniEmensCCDMAG.xslt");
            File_XSLTUniemensCCPosPAPath = Path.Combine(Folder_XSLTLocalPath, "UniEmensCCPosPA.xslt");
            File_XsltTrasformaDMAG = Path.Combine(Folder_XSLTLocalPath, "TrasformaDMAG.xslt");
            File_CCViewerExportCSVPosContributiva = Path.Combine(Folder_XSLTLocalPath, "CCExportCSV_PosContributiva.xslt");
            File_CCViewerPosContributiva = Path.Combine(Folder_XSLTLocalPath, "CCViewer_PosContributiva.xslt");
            File_CCViewerExportCSVPosSportSpett = Path.Combine(Folder_XSLTLocalPath, "CCExportCSV_PosSportSpett.xslt");
            File_CCViewerPosSportSpett = Path.Combine(Folder_XSLTLocalPath, "CCViewer_PosSportSpett.xslt");
            File_CCViewerExportCSVPosDMAG = Path.Combine(Folder_XSLTLocalPath, "CCExportCSV_PosDMAG.xslt");
            File_CCViewerPosDMAG = Path.Combine(Folder_XSLTLocalPath, "CCViewer_PosDMAG.xslt");

            // Collezione "ControlliEMens"
            File_IndexEMensPath = Path.Combine(Folder_ControlliEMensPath, "Index.xml");
            File_XSDUniemensIndEMensPath = Path.Combine(xsdLocalEMensPath, "EMens.xsd");
            File_XSDLocalRicevutaEMens_Path = Path.Combine(xsdLocalEMensPath, "Ricevuta.xsd");
            File_XSLTTCTLEMensPath = Path.Combine(Folder_XSLTLocalEMensPath, "TCTL.xslt");
            File_XSLTEMensPath = Path.Combine(Folder_XSLTLocalEMensPath, "ControlliEstesi.xslt");
            File_XSLTLocalRicevutaOKEMensPath = Path.Combine(Folder_XSLTLocalEMensPath, "RicevutaOK.xslt");
            File_XSLTLocalRicevutaEMensPath = Path.Combine(Folder_XSLTLocalEMensPath, "Ricevuta.xslt");
            File_XSLTNormalizzaOKEMensPath = Path.Combine(Folder_XSLTLocalEMensPath, "NormalizzaOK.xslt");
            File_XSLTEmensOutErrors = Path.Combine(Folder_XSLTLocalEMensPath, "OutErrors.xslt");
            File_XSLTAggiuntaNamespaceEmens = Path.Combine(Folder_XSLTLocalEMensPath, "AggiuntaNamespace.xslt");
            File_XSLTEmensCCPath = Path.Combine(Folder_XSLTLocalEMensPath, "EMensCC.xslt");

            // The two CC viewer temporary files sit directly in t and do not depend on the input
            // file.
            File_CCViewerExportTempFile = Path.Combine(t, "CCViewerExport.tmp");
            File_CCViewerLoadTempFile = Path.Combine(t, "CCViewerLoad.tmp");
        }

        /// <summary>
        /// Sets the paths of the file being processed, named after File_UNIEMENSInputFilePath:
        /// input "ditta01.xml" gives e.g. "ditta01_TCTL.xml" in the working folder. The services'
        /// answers keep fixed names in the contribution-data folders, emptied before each file.
        /// </summary>
        public void SetDependantFileNames()
        {
            // Needs ImpostaPercorsi first: the CarContr and Output folders used below are null
            // before it, and Path.Combine throws on them.
            string t = PercorsoFileTemporanei;
            // Drops the folder and only the last extension: input\ditta01.xml gives ditta01,
            // a.b.xml gives a.b; a null input gives null, and the names below then start with the
            // bare suffix, such as _TCTL.xml.
            string n = Path.GetFileNameWithoutExtension(File_UNIEMENSInputFilePath);

            File_TCTLPath = Path.Combine(t, n + "_TCTL.xml");
            File_LOGPath = Path.Combine(t, n + "_Log.xml");

            // No input name here: every input reuses the same file names in these folders.
            File_CarContrPath = Path.Combine(Folder_CarContrPath, "CarContr.xml");
            File_CarContrEnpalsPath = Path.Combine(Folder_CarContrEnpalsPath, "CarContrEnpals.xml");
            File_CarContrDMAGPath = Path.Combine(Folder_CarContrDMAGPath, "CarContrDMAG.xml");
            File_CarContrDMAGPathDS = Path.Combine(Folder_CarContrDMAGPath, "CarContrDMAG_Richiesta.xml");

            // Example: n = ditta01 gives ditta01_CC.xml, ditta01_CC_Errori.xml and
            // ditta01_CC_Log.xml in t; two inputs with the same base name in different folders
            // share all these paths.
            File_CCPath = Path.Combine(t, n + "_CC.xml");
            File_CCErrorResponsePath = Path.Combine(t, n + "_CC_Errori.xml");
            File_CCLOGPath = Path.Combine(t, n + "_CC_Log.xml");
            File_DMAResponsePath = Path.Combine(t, n + "_DMA.xml");
            File_DMAErrorResponsePath = Path.Combine(t, n + "_DMA_Errori.xml");
            File_CarContrPosPAXMLPath = Path.Combine(t, n + "_CCPosPA.xml");
            File_CCEnpalsPath = Path.Combine(t, n + "_CCEnpals.xml");
            File_CCEnpalsErrorResponsePath = Path.Combine(t, n + "_CCEnpals_Errori.xml");
            File_CCDMAGPath = Path.Combine(t, n + "_CCDMAG.xml");
            File_CCDMAGErrorResponsePath = Path.Combine(t, n + "_CCDMAG_Errori.xml");

            // UniEMens and EMens receipts get separate names, so both can exist for one input.
            File_RicevutaPath = Path.Combine(t, n + "_Ricevuta.xml");
            File_RicevutaOKPath = Path.Combine(t, n + "_RicevutaOK.xml");
            File_RicevutaOKWithErrorsPath = Path.Combine(t, n + "_RicevutaOKConErrori.xml");
            File_RicevutaEMensPath = Path.Combine(t, n + "_RicevutaEMens.xml");
            File_RicevutaOKEMensPath = Path.Combine(t, n + "_RicevutaOKEMens.xml");
            File_RicevutaOKWithErrorsEMensPath = Path.Combine(t, n + "_RicevutaOKEMensConErrori.xml");

            File_FileOKPath = Path.Combine(t, n + "_OK.xml");
            File_SbinatoreOKPath = Path.Combine(t, n + "_SbinatoreOK.xml");
            File_SbinatoreConNamespaceOKPath = Path.Combine(t, n + "_SbinatoreConNamespaceOK.xml");
            // The only path named after the input that is not in t itself: ditta01.xml becomes
            // Output\ditta01.UniEM under t.
            File_FileToTransmitPath = Path.Combine(Folder_OutputPath, n + ".UniEM");
        }

        /// <summary>
        /// Empties the contribution-data folders, so no answer of the previous file is read.
        /// </summary>
        public void PulisciCartelleCC()
        {
            // Uses EnsureFolder with svuota true, so a folder deleted since ImpostaPercorsi is
            // recreated empty; the folder paths are null until ImpostaPercorsi has run.
            EnsureFolder(Folder_CarContrPath, true);
            EnsureFolder(Folder_CarContrEnpalsPath, true);
            EnsureFolder(Folder_CarContrDMAGPath, true);
        }

        /// <summary>
        /// Creates the folder when missing; with svuota an existing folder is emptied of its files
        /// and subfolders.
        /// </summary>
        public void EnsureFolder(string path, bool svuota)
        {
            // If path names an existing file, Directory.Exists is false and CreateDirectory throws
            // IOException.
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }
            else if (svuota)
            {
                // Files go first, then subfolders with their whole content; an exception from any
                // Delete stops the loop and leaves the folder partly emptied.
                foreach (string f in Directory.GetFiles(path))
                {
                    File.Delete(f);
                }
                foreach (string d in Directory.GetDirectories(path))
                {
                    Directory.Delete(d, true);
                }
            }
        }

        /// <summary>
        /// True when a file can be created (and removed) in the folder.
        /// </summary>
        public static bool IsDirectoryWritable(string path)
        {
            try
            {
                // A Guid name makes a clash with an existing file practically impossible, so the
                // probe does not overwrite one.
                string testFile = Path.Combine(path, Guid.NewGuid().ToString() + ".tmp");
                File.WriteAllText(testFile, string.Empty);
                File.Delete(testFile);
                return true;
            }
            catch
            {
                // Any failure, such as a missing folder, missing permission or a null path, yields
                // false; the tests check the missing-folder case.
                return false;
            }
        }

        /// <summary>
        /// Applies ProxyRete to every web request of the process: no proxy, the system one or the
        /// one given, with its credentials.
        /// </summary>
        public void GestioneProxy()
        {
            // A null ProxyRete counts as Nessuno; a null DefaultWebProxy sends requests directly.
            if (ProxyRete == null || ProxyRete.Modalita == ModalitaProxy.Nessuno)
            {
                WebRequest.DefaultWebProxy = null;
            }
            else if (ProxyRete.Modalita == ModalitaProxy.Sistema)
            {
                // The system proxy is used with the credentials of the current user.
                IWebProxy proxy = WebRequest.GetSystemWebProxy();
                proxy.Credentials = CredentialCache.DefaultCredentials;
                WebRequest.DefaultWebProxy = proxy;
            }
            else
            {
                string protocollo = string.IsNullOrEmpty(ProxyRete.Protocollo) ? "http" : ProxyRete.Protocollo;
                WebProxy proxy = new WebProxy(string.Format("{0}://{1}:{2}", protocollo, ProxyRete.NomeServer, ProxyRete.NumeroPorta));
                // Without a user name the current user's credentials are sent; otherwise Utente,
                // Password and Dominio form the credential.
                if (string.IsNullOrEmpty(ProxyRete.Utente))
                {
                    proxy.Credentials = CredentialCache.DefaultCredentials;
                }
                else
                {
                    proxy.Credentials = new NetworkCredential(ProxyRete.Utente, ProxyRete.Password, ProxyRete.Dominio);
                }
                // The setting is process-wide and the WebClient in DownloadIndex picks it up, so
                // GestioneProxy has to run before DownloadControlli to affect the downloads.
                WebRequest.DefaultWebProxy = proxy;
            }
        }

        /// <summary>
        /// Downloads the two collections from the server named by the setting UrlServerControlli:
        /// each index first, then every file it lists.
        /// </summary>
        public void DownloadControlli()
        {
            // The value must end with a slash, since the collection folder names are appended
            // directly: a base ending in /srv/ gives /srv/Controlli/Index.xml.
            string urlServer = ConfigurationManager.AppSettings["UrlServerControlli"];

            // UniEMens first, then EMens; an exception in the first download leaves EMensIndex as
            // it was.
            UniEmensIndex = DownloadIndex(urlServer + "Controlli/", Folder_ControlliPath, File_IndexPath);
            EMensIndex = DownloadIndex(urlServer + "ControlliEMens/", Folder_ControlliEMensPath, File_IndexEMensPath);
        }

        private Index DownloadIndex(string remoteBasePath, string localBasePath, string indexFileName)
        {
            // The client is disposed before Restore reads the file; the download overwrites any
            // earlier local Index.xml.
            using (WebClient wc = new WebClient())
            {
                wc.DownloadFile(remoteBasePath + "Index.xml", indexFileName);
            }

            Index index = Index.Restore(indexFileName);
            // The link is set before DownloadAll, as the tests also do before calling it directly.
            index.Ambiente = this;
            // DownloadAll gets the remote base with its trailing slash and the local collection
            // folder; the tests show it refusing names that leave that folder with an IOException
            // and reporting one Download OK message per file.
            index.DownloadAll(remoteBasePath, localBasePath);
            return index;
        }
    }
}
