/*
 * Holds one row loaded by CCGMAG.Restore: nine string fields, each mapped to an XML element of the
 * same name.
 */
using System.Xml.Serialization;

namespace UniEMensIndivAuto.XmlInterface
{
    /// <summary>
    /// XmlRoot names the element PosDMAGCC when a single record is serialized on its own.
    /// </summary>
    [XmlRoot(ElementName = "PosDMAGCC")]
    public class RecordCCDMAG
    {
        /// <summary>
        /// Codice Identificativo Denuncia Aziendale
        /// </summary>
        [XmlElement("CIDA")]
        public string CIDA { get; set; }

        [XmlElement("AnnoMeseDenuncia")]
        public string AnnoMeseDenuncia { get; set; }

        [XmlElement("CodiceISTATAzienda")]
        public string CodiceISTATAzienda { get; set; }

        [XmlElement("CodiceProgressivoAzienda")]
        public string CodiceProgressivoAzienda { get; set; }

        [XmlElement("TipoDitta1")]
        public string TipoDitta1 { get; set; }

        [XmlElement("TipoDitta2")]
        public string TipoDitta2 { get; set; }

        [XmlElement("CodiceFiscale")]
        public string CodiceFiscale { get; set; }

        /// <summary>
        /// Esito and MotivoErrore are copied from the file as plain text; Restore neither parses
        /// nor checks them.
        /// </summary>
        [XmlElement("Esito")]
        public string Esito { get; set; }

        [XmlElement("MotivoErrore")]
        public string MotivoErrore { get; set; }
    }
}
