/*
 * Defines the XML interface document for a batch run, with environment settings, a message area,
 * files to process, error-forcing requests, a summary and processing outcomes, plus types for a
 * registry check result and log keys. The constructor builds every section and links Ambiente,
 * ForzaturaElaborazioni and EsitiElaborazione back to the root object. GestisciForzatura uses that
 * link to reach the message area and the shared RitornoProgramma state. IsValid checks a file
 * against an XSD in the startup folder, and Restore and Store read and write the whole object with
 * XmlSerializer. Messages pass a verbosity filter, are tagged with the current input file name and
 * can be echoed to the console.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Mail;
using System.Xml;
using System.Runtime.Serialization.Json;
using System.Runtime.Serialization;
using System.Xml.Xsl;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.Serialization;
using StbModuloLibreria001SOStep01.XSDValidation;

namespace UniEMensIndivAuto.XmlInterface
{
    /// <summary>
    /// DataContract and DataMember only affect data-contract serializers; the XmlSerializer in
    /// Restore and Store goes by public properties and the Xml* attributes instead.
    /// </summary>
    [DataContract(Namespace = "")]
    public class UniEMensIndivAutoInterface
    {
        [XmlIgnore]
        private static string validationError = string.Empty;

        [DataMember]
        public Ambiente Ambiente { get; set; }

        [DataMember]
        public AreaMessaggi AreaMessaggi { get; set; }

        [DataMember]
        public FileDaElaborare FileDaElaborare { get; set; }

        [DataMember]
        public ForzaturaElaborazioni ForzaturaElaborazioni { get; set; }

        [DataMember]
        public Riepilogo Riepilogo { get; set; }

        [DataMember]
        public EsitiElaborazione EsitiElaborazione { get; set; }

        /// <summary>
        /// GestisciForzatura calls through the Interface back-references set here, so a section
        /// built without its back-reference cannot record messages or update the run's return
        /// state.
        /// </summary>
        public UniEMensIndivAutoInterface()
        {
            this.Ambiente = new XmlInterface.Ambiente();
            this.Ambiente.Interface = this;
            this.AreaMessaggi = new XmlInterface.AreaMessaggi();
            this.FileDaElaborare = new XmlInterface.FileDaElaborare();
            this.ForzaturaElaborazioni = new XmlInterface.ForzaturaElaborazioni();
            this.ForzaturaElaborazioni.Interface = this;
            this.Riepilogo = new XmlInterface.Riepilogo();
            this.EsitiElaborazione = new XmlInterface.EsitiElaborazione();
            this.EsitiElaborazione.Interface = this;
        }

        /// <summary>
        /// Non-verbose messages are always stored, and verbose ones only when MessaggiVerbosi is
        /// SI. NomeFile keeps only the last path segment, so "C:\in\flusso.xml" is stored as
        /// "flusso.xml", and it is empty while no input path is set. The console echo prints the
        /// text alone, without the file name or severity.
        /// </summary>
        public void AddMessaggio(GravitaMessaggio gravita, bool isVerbose, string testo)
        {
            if (!isVerbose || (isVerbose && this.Ambiente.MessaggiVerbosi == CostantiSINO.SI))
            {
                string nomeFile = string.IsNullOrEmpty(this.Ambiente.File_UNIEMENSInputFilePath) ?
                    string.Empty : Path.GetFileName(this.Ambiente.File_UNIEMENSInputFilePath);

                this.AreaMessaggi.Add(new Messaggio() { Gravita = gravita, NomeFile = nomeFile, Testo = testo });

                if (this.Ambiente.EchoMessaggiSuConsole == CostantiSINO.SI)
                {
                    Console.WriteLine(testo);
                }
            }
        }

        /// <summary>
        /// Same filtering and file tagging as AddMessaggio, but the text is prefixed with the
        /// current local date and time in the current culture's format followed by " | ". A null
        /// text therefore becomes just the timestamp and separator. Callers in this document pass
        /// all three arguments explicitly.
        /// </summary>
        public void AddMessaggioConTimestamp(GravitaMessaggio gravita = GravitaMessaggio.Info, bool isVerbose = false, string testo = null)
        {
            if (!isVerbose || (isVerbose && this.Ambiente.MessaggiVerbosi == CostantiSINO.SI))
            {
                testo = string.Format("{0} | {1}", DateTime.Now, testo);

                string nomeFile = string.IsNullOrEmpty(this.Ambiente.File_UNIEMENSInputFilePath) ?
                    string.Empty : Path.GetFileName(this.Ambiente.File_UNIEMENSInputFilePath);

                this.AreaMessaggi.Add(new Messaggio() { Gravita = gravita, NomeFile = nomeFile, Testo = testo });

                if (this.Ambiente.EchoMessaggiSuConsole == CostantiSINO.SI)
                {
                    Console.WriteLine(testo);
                }
            }
        }

        /// <summary>
        /// The schema is always read from UniEMensIndivAutoInterface.xsd in startupPath.
        /// validationMessages stays empty when the file is valid. On failure it lists all warnings
        /// first, then all errors, one per line as "time - WAR - text" or "time - ERR - text". The
        /// failure report is written to the console whether or not console echo is enabled.
        /// </summary>
        public static bool IsValid(string xmlFileName, string startupPath, out string validationMessages)
        {
            bool isValid = false;
            validationMessages = string.Empty;

            XsdValidator val = new XsdValidator();
            val.AddSchema(Path.Combine(startupPath, "UniEMensIndivAutoInterface.xsd"));

            isValid = val.IsValid(xmlFileName);

            if (!isValid)
            {
                foreach (string warning in val.Warnings)
                {
                    validationMessages = validationMessages + string.Format("{0} - WAR - {1}\n", DateTime.Now.ToString(), warning);
                }

                foreach (string error in val.Errors)
                {
                    validationMessages = validationMessages + string.Format("{0} - ERR - {1}\n", DateTime.Now.ToString(), error);
                }

                Console.WriteLine(String.Format("La validazione del file XML di interfaccia fornito è fallita:\n{0}", validationMessages));
            }

            return isValid;
        }

        /// <summary>
        /// Reads the whole interface back with XmlSerializer. The using block closes the file even
        /// when deserialization throws on malformed content.
        /// </summary>
        public static UniEMensIndivAutoInterface Restore(string fileName)
        {
            XmlSerializer s = new XmlSerializer(typeof(UniEMensIndivAutoInterface));

            using (TextReader reader = new StreamReader(fileName))
            {
                return (UniEMensIndivAutoInterface)s.Deserialize(reader);
            }
        }

        /// <summary>
        /// StreamWriter on a path overwrites an existing file, so each Store replaces the previous
        /// interface document entirely.
        /// </summary>
        public static void Store(string fileName, UniEMensIndivAutoInterface obj)
        {
            XmlSerializer s = new XmlSerializer(typeof(UniEMensIndivAutoInterface));

            using (TextWriter writer = new StreamWriter(fileName))
            {
                s.Serialize(writer, obj);
            }
        }
    }

    /// <summary>
    /// Run summary: counters of streams by outcome, start and end timestamps, and total and average
    /// durations kept as preformatted strings.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Riepilogo
    {
        [DataMember]
        public int FlussiDaElaborare { get; set; }
        [DataMember]
        public int FlussiElaborati { get; set; }
        [DataMember]
        public int FlussiEsclusi { get; set; }
        [DataMember]
        public int FlussiElaboratiCorrettamente { get; set; }
        [DataMember]
        public int FlussiNonValidi { get; set; }
        [DataMember]
        public int FlussiConErroriBloccanti { get; set; }
        [DataMember]
        public int FlussiConErroriForzabili { get; set; }
        [DataMember]
        public int FlussiConErroriApplicativi { get; set; }
        [DataMember]
        public int FlussiForzati { get; set; }
        [DataMember]
        public DateTime TimeStampInizio { get; set; }
        [DataMember]
        public DateTime TimeStampFine { get; set; }
        [DataMember]
        public string DurataComplessiva { get; set; }
        [DataMember]
        public string DurataMediaFlussi { get; set; }
    }

    /// <summary>
    /// In XML, Gravita and NomeFile are written as attributes of each message and Testo as its
    /// child element.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Messaggio
    {
        [DataMember, XmlAttribute]
        public GravitaMessaggio Gravita { get; set; }
        [DataMember, XmlAttribute]
        public string NomeFile { get; set; }
        [DataMember]
        public string Testo { get; set; }
    }

    [CollectionDataContract]
    public class AreaMessaggi : List<Messaggio>
    {
    }

    /// <summary>
    /// One forcing request for a single file. It holds the control version and the extended-control
    /// outcome from the earlier run, which GestisciForzatura compares with the current run, and
    /// Esito is written back by that method.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Forzatura
    {
        [DataMember, XmlAttribute]
        public EsitiForzatura Esito { get; set; }
        [DataMember, XmlAttribute]
        public string NomeFile { get; set; }
        [DataMember]
        public string VersCtrlPrimaEsecuzione { get; set; }
        [DataMember]
        public LogVal EsitoControlliEstesi { get; set; }
    }

    /// <summary>
    /// Interface must be set before GestisciForzatura runs, because every branch of that method
    /// except the matched-version path with no blocking errors writes through it.
    /// </summary>
    [CollectionDataContract]
    public class ForzaturaElaborazioni : List<Forzatura>
    {
        [XmlIgnore]
        public UniEMensIndivAutoInterface Interface { get; set; }

        /// <summary>
        /// Returns true only when a request exists for the file, its control version equals the
        /// current one, every blocking error (gravita "2") is found in the request and forced, and
        /// RitornoProgramma is not Errori. For example, with 3 blocking errors of which 2 are
        /// forced and 1 is missing from the request, errFor is 2 instead of 3, so the result is
        /// false and the return state rises to Avvisi. With no blocking errors and a matching
        /// version, 0 equals 0 and the result is true.
        /// </summary>
        public bool GestisciForzatura(EsitoElaborazione ee)
        {
            bool esitoOk = false;

            // cerco se era stata richiesta la forzatura di errori per il file attuale, in base al nome del file
            var richFor = Find(f => f.NomeFile.Equals(ee.NomeFile, StringComparison.InvariantCultureIgnoreCase));

            if (richFor != null)
            {
                // verifico che la versione dei Controlli INPS utilizzata per l'elaborazione precedente sia la stessa di quella attuale:
                // questo è indispensabile, altrimenti non è garantita la corretta corrispondenza tra errori precedenti e nuovi errori
                if (richFor.VersCtrlPrimaEsecuzione == ee.VersCtrl)
                {
                    // The outcome starts at NonEseguita and turns Eseguita as soon as one error is
                    // forced, so it stays NonEseguita when there are no blocking errors or none
                    // could be forced.
                    richFor.Esito = EsitiForzatura.NonEseguita;
                    int errFor = 0;
                    // The forced-code list is rebuilt from scratch so it reflects only the codes
                    // forced in this run.
                    ee.EsitoControlliEstesi.CodiciErroriForzati.Clear();

                    // per tutti gli errori di tipo bloccante (gravita=2) riscontrati a fronte dell'elaborazione attuale
                    var erroriBloccanti = ee.EsitoControlliEstesi.Errori.FindAll(er => er.gravita == "2");
                    foreach (var erroreAttuale in erroriBloccanti)
                    {
                        // individuo il codice errore e controllo se l'errore è presente tra le informazioni relative
                        // ai precedenti errori richiesti per forzatura (nel caso in cui infatti non fosse presente, sarebbe il segnale
                        // di un errore di tipo nuovo, non riscontrato durante la precedente elaborazione e, quindi, non richiesto
                        // per la forzatura dall'utente)
                        var chiaveCodErrore = erroreAttuale.Chiavi.FirstOrDefault(c => c.valore.Equals("Cod. Errore"));
                        string codErroreAttuale = string.Empty;

                        if (chiaveCodErrore != null)
                        {
                            codErroreAttuale = chiaveCodErrore.Value;

                            // The match relies on the error type's Equals against the errors saved
                            // in the request.
                            if (richFor.EsitoControlliEstesi.Errori.Exists(e => e.Equals(erroreAttuale)))
                            {
                                Interface.AddMessaggioConTimestamp(GravitaMessaggio.Info, false, string.Format("La richiesta di forzatura errori per il file \"{0}\" contiene le informazioni corrette per forzare un errore di tipo {1} riscontrato durante l'elaborazione corrente: si procede dunque alla sua forzatura (chiave errore: {2}).", ee.NomeFile, erroreAttuale.TipoDenuncia, erroreAttuale.ChiaveDenuncia));

                                // A failed Forza sets the return state to Errori, which makes the
                                // final result false even if every other error is forced.
                                if (erroreAttuale.Forza(Interface, codErroreAttuale))
                                {
                                    errFor++;

                                    // Codes are added without duplicates, so several errors
                                    // sharing one code list it once.
                                    if (!ee.EsitoControlliEstesi.CodiciErroriForzati.Contains(codErroreAttuale))
                                    {
                                        ee.EsitoControlliEstesi.CodiciErroriForzati.Add(codErroreAttuale);
                                    }

                                    richFor.Esito = EsitiForzatura.Eseguita;
                                }
                                else
                                {
                                    Interface.Ambiente.RitornoProgramma = RitorniProgramma.Errori;
                                }
                            }
                            else
                            {
                                Interface.AddMessaggioConTimestamp(GravitaMessaggio.Attenzione, false, string.Format("La richiesta di forzatura errori per il file \"{0}\" non contiene le informazioni esatte relative ad uno degli errori di tipologia {1} riscontrati durante l'elaborazione corrente (chiave errore: {2}): ripetere l'elaborazione di questo file riportando gli errori da forzare nella sezione <ForzaturaElaborazioni>.", ee.NomeFile, erroreAttuale.TipoDenuncia, erroreAttuale.ChiaveDenuncia));
                                // The return state is only ever raised: Avvisi never overwrites an
                                // Errori set earlier in the run.
                                if (Interface.Ambiente.RitornoProgramma != RitorniProgramma.Errori) Interface.Ambiente.RitornoProgramma = RitorniProgramma.Avvisi;
                            }
                        }
                        else
                        {
                            Interface.AddMessaggioConTimestamp(GravitaMessaggio.Attenzione, false, string.Format("La richiesta di forzatura errori per il file \"{0}\" non può essere soddisfatta a causa della mancanza dell'informazione sul Codice Errore da parte della precedente esecuzione dei Controlli pubblicati da INPS (versione: {1}). Ripetere l'elaborazione di questo file riportando l'esito dell'elaborazione nella sezione <ForzaturaElaborazioni>.", ee.NomeFile, ee.VersCtrl));
                            if (Interface.Ambiente.RitornoProgramma != RitorniProgramma.Errori) Interface.Ambiente.RitornoProgramma = RitorniProgramma.Avvisi;
                        }
                    }

                    // Success also requires the number of forced errors to equal the count of the
                    // blocking errors; warnings need no forcing. RitornoProgramma is the shared run
                    // state, so an errors value set earlier also makes the result false.
                    esitoOk = Interface.Ambiente.RitornoProgramma != RitorniProgramma.Errori && errFor == erroriBloccanti.Count;
                }
                else
                {
                    // When the versions differ, no error is examined, Esito is left unchanged and
                    // the method returns false.
                    Interface.AddMessaggioConTimestamp(GravitaMessaggio.Attenzione, false, string.Format("La richiesta di forzatura errori per il file \"{0}\" non può essere soddisfatta a causa della variazione della versione dei Controlli pubblicati da INPS (versione precedente: {1}, versione attuale: {2}). Ripetere l'elaborazione di questo file riportando l'esito dell'elaborazione nella sezione <ForzaturaElaborazioni>.", ee.NomeFile, richFor.VersCtrlPrimaEsecuzione, ee.VersCtrl));
                    if (Interface.Ambiente.RitornoProgramma != RitorniProgramma.Errori) Interface.Ambiente.RitornoProgramma = RitorniProgramma.Avvisi;
                }
            }
            else
            {
                // A missing request is reported as a first execution and returns false, so callers
                // cannot tell it apart from a failed forcing by the return value alone.
                Interface.AddMessaggioConTimestamp(GravitaMessaggio.Info, false, string.Format("Nessuna richiesta di forzatura errori rilevata per il file \"{0}\": si assume, per esso, la prima esecuzione.", ee.NomeFile));
            }

            return esitoOk;
        }
    }

    /// <summary>
    /// One error row of a registry check result, with every field kept as text, dates and periods
    /// included.
    /// </summary>
    [XmlRoot("RigaErrore")]
    public class RigaErrore
    {
        [XmlElement("IdRiga")]
        public string IdRiga { get; set; }

        [XmlElement("Anno")]
        public string Anno { get; set; }

        [XmlElement("Mese")]
        public string Mese { get; set; }

        [XmlElement("CFAzienda_DICH")]
        public string CFAzienda_DICH { get; set; }

        [XmlElement("PRGAZIENDA_DICH")]
        public string PRGAZIENDA_DICH { get; set; }

        [XmlElement("CFAzienda_APP")]
        public string CFAzienda_APP { get; set; }

        [XmlElement("PRGAZIENDA_APP")]
        public string PRGAZIENDA_APP { get; set; }

        [XmlElement("DataInizio")]
        public string DataInizio { get; set; }

        [XmlElement("DataFine")]
        public string DataFine { get; set; }
        [XmlElement("MotivoErrore")]
        public string MotivoErrore { get; set; }
    }

    [XmlRoot("VerificaAnagraficaExINPDAPResult")]
    public class VerificaAnagraficaExINPDAPResult : List<RigaErrore>
    {
        [XmlAttribute("Esito")]
        public string Esito { get; set; }

        /// <summary>
        /// Clear comes first so that repeated calls replace the rows instead of appending to them.
        /// The root must carry an Esito attribute, because a missing one makes Attribute return
        /// null and reading Value throws. RigaErrore elements are collected at any depth under the
        /// root. Element names are looked up with no namespace, and a missing child element becomes
        /// an empty string rather than null.
        /// </summary>
        public void Restore(string fileName)
        {
            Clear();

            XDocument doc = XDocument.Load(fileName);
            Esito = doc.Root.Attribute("Esito").Value;

            doc.Root.Descendants("RigaErrore").ToList().ForEach(r =>
            {
                Add(new RigaErrore()
                {
                    Anno = r.Element("Anno") != null ? r.Element("Anno").Value : string.Empty,
                    CFAzienda_APP = r.Element("CFAzienda_APP") != null ? r.Element("CFAzienda_APP").Value : string.Empty,
                    CFAzienda_DICH = r.Element("CFAzienda_DICH") != null ? r.Element("CFAzienda_DICH").Value : string.Empty,
                    DataFine = r.Element("DataFine") != null ? r.Element("DataFine").Value : string.Empty,
                    DataInizio = r.Element("DataInizio") != null ? r.Element("DataInizio").Value : string.Empty,
                    IdRiga = r.Element("IdRiga") != null ? r.Element("IdRiga").Value : string.Empty,
                    Mese = r.Element("Mese") != null ? r.Element("Mese").Value : string.Empty,
                    MotivoErrore = r.Element("MotivoErrore") != null ? r.Element("MotivoErrore").Value : string.Empty,
                    PRGAZIENDA_APP = r.Element("PRGAZIENDA_APP") != null ? r.Element("PRGAZIENDA_APP").Value : string.Empty,
                    PRGAZIENDA_DICH = r.Element("PRGAZIENDA_DICH") != null ? r.Element("PRGAZIENDA_DICH").Value : string.Empty
                });
            });
        }
    }

    /// <summary>
    /// A log argument whose DatoErrato attribute sits beside its text content.
    /// </summary>
    [XmlRoot("arg")]
    public class LogValArg
    {
        [XmlAttribute("DatoErrato")]
        public string DatoErrato { get; set; }

        [XmlText]
        public string Value { get; set; }
    }

    /// <summary>
    /// valore holds the Nome attribute and Value the element text; GestisciForzatura looks up the
    /// key named "Cod. Errore" this way to read the error code.
    /// </summary>
    [XmlRoot("chiave")]
    public class LogValChiave
    {
        [XmlAttribute("Nome")]
        public string valore { get; set; }

        [XmlText]
        public string Value { get; set; }
    }
}
