using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace UniEMensIndivAuto.XmlInterface
{
    /// <summary>
    /// POCO per la memorizzazione dell esito delle elaborazioni per ognuno dei file XML in input
    /// </summary>
    [CollectionDataContract]
    public class EsitiElaborazione : List<EsitoElaborazione>
    {
        /// <summary>
        /// Interfaccia di riferimento
        /// </summary>
        [XmlIgnore]
        public UniEMensIndivAutoInterface Interface { get; set; }

        /// <summary>
        /// Getter esito elaborazione file corrente
        /// </summary>
        public EsitoElaborazione Corrente
        {
            // Returns the entry whose file name matches the current input file, ignoring case and
            // folder; null when no input path is set or nothing matches. Interface must be
            // assigned first.
            get
            {
                EsitoElaborazione xRetVal = null;
                if (!string.IsNullOrEmpty(this.Interface.Ambiente.File_UNIEMENSInputFilePath))
                {
                    xRetVal = this.Find(e => e.NomeFile.Equals(Path.GetFileName(this.Interface.Ambiente.File_UNIEMENSInputFilePath), System.StringComparison.InvariantCultureIgnoreCase));
                }
                return xRetVal;
            }
        }
    }
}
