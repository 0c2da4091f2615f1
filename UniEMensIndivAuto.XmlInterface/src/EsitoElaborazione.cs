using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Serialization;

namespace UniEMensIndivAuto.XmlInterface
{
    /// <summary>
    /// POCO per la memorizzazione dell esito delle elaborazioni per ognuno dei file XML in input
    /// </summary>
    [DataContract(Namespace = "")]
    public class EsitoElaborazione
    {
        /// <summary>
        /// Risultato finale (avvisi, erroribloccanti, erroriapplicativi...)
        /// </summary>
        [DataMember]
        [XmlAttribute]
        public CodiciRitorno RC { get; set; }

        /// <summary>
        /// Nome deel file XML da processare
        /// </summary>
        [DataMember]
        [XmlAttribute]
        public string NomeFile { get; set; }

        /// <summary>
        /// Versione del controllo processato
        /// </summary>
        [DataMember]
        public string VersCtrl { get; set; }

        /// <summary>
        /// Nome del file UNIEMENS generato con l'operazione di conversione del XML
        /// </summary>
        [DataMember]
        public string FileUniEM { get; set; }


        /// <summary>
        /// Warning ed Errori riscontrati in fase di validazione
        /// </summary>
        [DataMember]
        public LogVal ErroriValidazione { get; set; }


        /// <summary>
        /// Warning ed Errori riscontrati in fase di verifica tra anagrafiche dei file xml e i dati registrati nel db inps DAP
        /// </summary>
        [DataMember]
        public VerificaAnagraficaExINPDAPResult ErroriVerificaAnagraficaExINPDAP { get; set; }

        /// <summary>
        /// Errori presenti a livello di 2STEP in una riga-dipendente a cui è associata una FI
        /// </summary>
        [DataMember]
        public LogVal EsitoControlliEstesi { get; set; }

        /// <summary>
        /// Costruttore
        /// </summary>
        public EsitoElaborazione()
        {
            // Starts as OK with empty names and logs, so a file never touched by a check still
            // reports success and the getters below never meet null.
            this.RC = CodiciRitorno.OK;
            this.NomeFile = string.Empty;
            this.FileUniEM = string.Empty;

            this.ErroriValidazione = new LogVal();
            this.ErroriVerificaAnagraficaExINPDAP = new VerificaAnagraficaExINPDAPResult();
            this.EsitoControlliEstesi = new LogVal();
        }

        /// <summary>
        /// Restituisce sotto forma di elenco il testo degli errori di validazione del file XML
        /// </summary>
        public string ErroriValidazioneAsString
        {
            get
            {
                string retVal = string.Empty;
                try
                {
                    // Lines are joined with a newline only between entries, so one error gives one
                    // line and no errors give an empty string.
                    foreach (LogValErrore e in this.ErroriValidazione.Errori)
                    {
                        retVal += (string.IsNullOrEmpty(retVal) ? string.Empty : "\n") +
                        string.Format("Matricola={0} CFAzienda={1} Riga={2} Colonna={3} Errore=\"{4}\"",
                        e.Matricola, e.CFAzienda, e.riga, e.pos, e.ErroreValidazione);
                    }
                }
                catch
                {
                    // L'eccezione viene ignorata: serve solo ritornare il messaggio di errore
                }
                // On any failure while reading the errors, the text built so far is returned
                // rather than an exception.
                return retVal;
            }
        }
    }
}
