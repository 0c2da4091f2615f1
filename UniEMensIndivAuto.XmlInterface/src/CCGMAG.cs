/*
 * Loads the records of an XML file into this list through a DataSet, copying nine named columns of
 * each row as strings.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Data;
using System;

namespace UniEMensIndivAuto.XmlInterface
{
    [XmlRoot(ElementName = "NewDataSet")]
    public class CCGMAG : List<RecordCCDMAG>
    {
        public void Restore(string fileName)
        {
            // Cleared first, so a failed read or an unexpected table count leaves the list empty
            // and never mixes old records with new ones.
            Clear();
            DataSet dataset = new DataSet();
            dataset.ReadXml(fileName);
            // Exactly one table is required; with zero or several tables, nothing is added.
            if (dataset.Tables.Count == 1)
            {
                foreach (DataRow dataRow in dataset.Tables[0].Rows)
                {
                    // A missing column makes the row indexer throw; a DBNull cell becomes an empty
                    // string.
                    Add(new RecordCCDMAG()
                    {
                        CIDA = Convert.ToString(dataRow["CIDA"]),
                        AnnoMeseDenuncia = Convert.ToString(dataRow["AnnoMeseDenuncia"]),
                        CodiceISTATAzienda = Convert.ToString(dataRow["CodiceISTATAzienda"]),
                        CodiceProgressivoAzienda = Convert.ToString(dataRow["CodiceProgressivoAzienda"]),
                        TipoDitta1 = Convert.ToString(dataRow["TipoDitta1"]),
                        TipoDitta2 = Convert.ToString(dataRow["TipoDitta2"]),
                        CodiceFiscale = Convert.ToString(dataRow["CodiceFiscale"]),
                        Esito = Convert.ToString(dataRow["Esito"]),
                        MotivoErrore = Convert.ToString(dataRow["MotivoErrore"])
                    });
                }
            }
        }
    }
}
