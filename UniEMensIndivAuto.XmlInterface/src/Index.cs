using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Xml;
using System.Xml.Serialization;
using System.Linq;

namespace UniEMensIndivAuto.XmlInterface
{
    ///<remarks/>
    [XmlRoot(ElementName = "Versione")]
    public class IndexVersione
    {

        /// <remarks/>
        [XmlElement("VersCtrl")]
        public string VersCtrl { get; set; }

        /// <remarks/>
        [XmlElement("VersProt")]
        public string VersProt { get; set; }

        /// <remarks/>
        [XmlElement("VersSFTW")]
        public string VersSFTW { get; set; }
    }

    /// <summary>
    /// Holds one group of file names; the list is created empty so an absent group yields no
    /// downloads instead of a null reference.
    /// </summary>
    [XmlRoot]
    public class IndexElencoGruppo
    {
        [XmlElement]
        public List<string> Nome { get; set; }

        public IndexElencoGruppo()
        {
            Nome = new List<string>();
        }
    }

    ///<remarks/>
    [XmlRoot(ElementName = "Elenco")]
    public class IndexElenco
    {

        /// <remarks/>
        [XmlElement("FilesXSD")]
        public IndexElencoGruppo FilesXSD { get; set; }

        /// <remarks/>
        [XmlElement("FilesXML")]
        public IndexElencoGruppo FilesXML { get; set; }

        /// <remarks/>
        [XmlElement("FilesXSLT")]
        public IndexElencoGruppo FilesXSLT { get; set; }

        /// <summary>
        /// Costruttore
        /// </summary>
        public IndexElenco()
        {
            FilesXSD = new IndexElencoGruppo();
            FilesXML = new IndexElencoGruppo();
            FilesXSLT = new IndexElencoGruppo();
        }
    }

    [XmlRoot(ElementName = "Dati")]
    public class Index
    {
        [XmlIgnore]
        public Ambiente Ambiente { get; set; }

        /// <remarks/>
        [XmlElement("Versione")]
        public IndexVersione Versione { get; set; }

        /// <remarks/>
        [XmlElement("Elenco")]
        public IndexElenco Elenco { get; set; }

        /// <summary>
        /// Costruttore
        /// </summary>
        public Index()
        {
            Versione = new IndexVersione();
            Elenco = new IndexElenco();
        }

        /// <summary>
        /// Deserializzazione del contenuto di un file xml di indice
        /// </summary>
        /// <param name="indexFileName">File da deserializzare</param>
        /// <returns>Istanza della classe deserializzata da file</returns>
        public static Index Restore(string indexFileName)
        {
            // Any read or format failure is rethrown as XmlException naming the file, with the
            // original kept as inner exception.
            Index retVal = null;
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(Index));
                using (TextReader reader = new StreamReader(indexFileName))
                {
                    retVal = serializer.Deserialize(reader) as Index;
                }
            }
            catch (Exception e)
            {
                // Intercetto la deserializzazione del file se fallisce
                throw new XmlException(
                    string.Format("Impossibile deserializzare il file {0}, è possibile che sia corrotto o con uno schema non previsto", indexFileName),
                    e);
            }
            return retVal;
        }

        /// <summary>
        /// Effettua il download dell'oggetto Index istanziato in memoria
        /// </summary>
        /// <param name="remoteBasePath">Indirizzo del sito dove prendere gli elementi indicati in index</param>
        /// <param name="localBasePath">Indirizzo su cui replicare gli elementi dell'index</param>
        public void DownloadAll(string remoteBasePath, string localBasePath)
        {
            // DOWNLOAD LISTA...

            this.Elenco.FilesXML.Nome.ForEach((f) => DownloadFile(remoteBasePath, localBasePath, "XML", f));
            // Groups are fetched in order XML, XSD, XSLT; the first failing file throws and stops
            // the rest, leaving earlier files already written.
            this.Elenco.FilesXSD.Nome.ForEach((f) => DownloadFile(remoteBasePath, localBasePath, "XSD", f));
            this.Elenco.FilesXSLT.Nome.ForEach((f) => DownloadFile(remoteBasePath, localBasePath, "XSLT", f));
        }

        /// <summary>
        /// Scarica dal repository ufficiale il file identificato dal parametro fileName
        /// </summary>
        /// <param name="remoteBasePath">Indirizzo del sito dove prendere gli elementi indicati in index</param>
        /// <param name="localBasePath">Indirizzo su cui replicare gli elementi dell'index</param>
        /// <param name="groupName">Il nome del Gruppo dell'IndexElenco</param>
        /// <param name="fileName">Il nome del file da scaricare</param>
        private void DownloadFile(string remoteBasePath, string localBasePath, string groupName, string fileName)
        {
            // Each group goes into a subfolder named after it, e.g. base "C:\dl", group "XSD",
            // file "a.xsd" gives "C:\dl\XSD\a.xsd".
            string remoteFile = Path.Combine(Path.Combine(remoteBasePath, groupName), fileName); // build remote file path
            string localFile = Path.Combine(Path.Combine(localBasePath, groupName), fileName); // build local file path
            // The group folder gets exactly one trailing separator so a sibling like "XSD2" cannot
            // pass the prefix test below.
            string localGroupDir = Path.GetFullPath(Path.Combine(localBasePath, groupName)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            // Names containing ".." or a rooted path that resolve outside the group folder are
            // refused before anything is downloaded or written.
            if (!Path.GetFullPath(localFile).StartsWith(localGroupDir, StringComparison.OrdinalIgnoreCase))
            {
                throw new IOException(string.Format("Il download del file \"{0}\" su \"{1}\" è fallito: percorso locale non valido", remoteFile, localFile));
            }
            // The combined path must form an absolute URI; otherwise the Uri constructor throws
            // before any download.
            Uri remoteUri = new Uri(remoteFile);

            string remoteHash = string.Empty;
            string localHash = string.Empty;

            // download from remote & take the 'remote' hash
            using (WebClient wc = new WebClient())
            {
                byte[] data = null;
                try
                {
                    // Scarico quello che c'è...
                    data = wc.DownloadData(remoteUri);
                }
                catch (Exception e)
                {
                    // Every download error is wrapped as IOException carrying the file name and
                    // the dumped cause.
                    throw new IOException(string.Format("Il download del file \"{0}\" è fallito: {1}", remoteFile, ExceptionDumper.DumpException(e)));
                }

                // Utilizzo l'SHA512...
                using (var sha512 = System.Security.Cryptography.SHA512.Create())
                {
                    sha512.ComputeHash(data);
                    // Hash as uppercase hex without dashes, 128 characters for SHA-512.
                    remoteHash = System.BitConverter.ToString(sha512.Hash).Replace("-", string.Empty).ToUpper();
                }

                // The group folder must already exist; WriteAllBytes does not create it and an
                // existing file is overwritten.
                File.WriteAllBytes(localFile, data); // write the local file
            }

            // download from local & compare the 'local' hash
            if (File.Exists(localFile))
            {
                byte[] data = null;
                try
                {
                    // Rereads the written file so that the hash below checks what is on disk, not
                    // the buffer in memory.
                    data = File.ReadAllBytes(localFile);
                }
                catch (Exception e)
                {
                    throw new IOException(string.Format("Il download del file \"{0}\" è fallito: impossibile accedere al file scaricato \"{1}\". L'errore rilevato è: {2}", remoteFile, localFile, ExceptionDumper.DumpException(e)));
                }

                // Utilizzo l'SHA512...
                using (var sha512 = System.Security.Cryptography.SHA512.Create())
                {
                    sha512.ComputeHash(data);
                    localHash = System.BitConverter.ToString(sha512.Hash).Replace("-", string.Empty).ToUpper();
                }

                // Confronto gli hash delle due copie per determinare se CORRETTAMENTE scaricato il file
                if (string.Compare(remoteHash, localHash, true) != 0)
                {
                    // A differing hash means the disk copy does not match the downloaded bytes;
                    // the file is left in place and the error stops the run.
                    throw new IOException(string.Format("Il download del file \"{0}\" su \"{1}\" è fallito: hash non corrispondente", remoteFile, localFile));
                }
            }
            else
            {
                throw new IOException(string.Format("Il download del file \"{0}\" su \"{1}\" è fallito: file locale non trovato", remoteFile, localFile));
            }

            // Logged only after the hash check passes; Ambiente and its Interface must be set or
            // this throws after the file is already saved.
            this.Ambiente.Interface.AddMessaggioConTimestamp(GravitaMessaggio.Info, true, string.Format("Download OK file \"{0}\\{1}\"", groupName, Path.GetFileName(localFile)));
        }
    }
}
