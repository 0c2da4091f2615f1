/*
 * Maps a validation log, its error entries and two lookup tables between XML and objects, and uses
 * an error's keys to find and mark the matching declaration in a check file. Each LogValErrore
 * holds a list of name/value keys. TipoDenuncia picks the declaration kind from which key names
 * are present, and ChiaveDenuncia and ChiaveXPathDenuncia build a text key or an XPath from those
 * values. Forza runs that XPath against the file named by
 * ix.Ambiente.File_CheckControlliEstesiPath, records the forced code there and saves a "_Forz"
 * copy. It then points the environment at that copy, so later calls add to the same file.
 * LogVal.Restore and the two list Restore methods refill their object from a file, clearing
 * earlier content first.
 */
using System;
using System.Xml.Linq;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.Xml;
using System.IO;
using System.Data;

namespace UniEMensIndivAuto.XmlInterface
{
    /// <summary>
    /// One error entry of the validation log. The attributes and elements below map it for
    /// XmlSerializer, while LogVal.Restore fills the same properties by hand from an XDocument.
    /// </summary>
    [XmlRoot("Errore")]
    public class LogValErrore
    {
        [XmlAttribute("iderr")]
        public string iderr { get; set; }
        [XmlAttribute("gravita")]
        public string gravita { get; set; }
        [XmlAttribute("contesto")]
        public string contesto { get; set; }
        [XmlElement("Msg")]
        public string Msg { get; set; }
        /// <summary>
        /// Keys that identify the declaration an error belongs to. The code here treats each key's
        /// valore as its name and Value as its text, and every derived property below reads from
        /// this list.
        /// </summary>
        [XmlElement("Chiave")]
        public List<LogValChiave> Chiavi { get; set; }
        [XmlElement("Argomento")]
        public List<LogValArg> Argomenti { get; set; }

        #region Chiave denuncia
        /// <summary>
        /// These attributes are filled by Restore, but TipoDenuncia and the key properties read the
        /// Chiavi list, not these fields.
        /// </summary>
        [XmlAttribute("AnnoMeseDenuncia")]
        public string AnnoMeseDenuncia { get; set; }
        [XmlAttribute("CFAzienda")]
        public string CFAzienda { get; set; }
        [XmlAttribute("Matricola")]
        public string Matricola { get; set; }
        [XmlAttribute("CFLavoratore")]
        public string CFLavoratore { get; set; }
        #endregion
        /// <summary>
        /// Restore copies the element text into ErroreValidazione only when riga and pos are both
        /// non-empty.
        /// </summary>
        [XmlAttribute("riga")]
        public string riga { get; set; }
        [XmlAttribute("pos")]
        public string pos { get; set; }
        [XmlText]
        public string ErroreValidazione { get; set; }

        /// <summary>
        /// Both lists start empty so that TipoDenuncia, the key properties and Equals can read
        /// Count without null checks.
        /// </summary>
        public LogValErrore()
            : base()
        {
            Chiavi = new List<LogValChiave>();
            Argomenti = new List<LogValArg>();
        }

        /// <summary>
        /// Chooses the kind from key names only, in this order: any CFLavoratore key gives
        /// Individuale, otherwise any CIDA key gives PosAgri, otherwise any key at all gives
        /// Aziendale, and with no keys the result stays Nessuno. For example, keys AnnoMeseDenuncia
        /// and Matricola give Aziendale. Adding CFLavoratore makes it Individuale even when CIDA is
        /// also present.
        /// </summary>
        public TipoDenuncia TipoDenuncia
        {
            get
            {
                TipoDenuncia r = TipoDenuncia.Nessuno;
                if (Chiavi.Count > 0)
                {
                    if (Chiavi.Exists(c => c.valore.Equals("CFLavoratore", StringComparison.InvariantCultureIgnoreCase)))
                    {
                        r = UniEMensIndivAuto.XmlInterface.TipoDenuncia.Individuale;
                    }
                    else if (Chiavi.Exists(c => c.valore.Equals("CIDA", StringComparison.InvariantCultureIgnoreCase)))
                    {
                        r = UniEMensIndivAuto.XmlInterface.TipoDenuncia.PosAgri;
                    }
                    else
                    {
                        r = UniEMensIndivAuto.XmlInterface.TipoDenuncia.Aziendale;
                    }
                }
                return r;
            }
        }

        /// <summary>
        /// Joins the key values with commas in a fixed order for each kind; Nessuno yields an empty
        /// string. For example, Individuale keys with values A, M and C give "A,M,C". Every key
        /// read for the chosen kind must exist, because Find returns null for a missing one and
        /// reading its Value then throws.
        /// </summary>
        public string ChiaveDenuncia
        {
            get
            {
                string r = String.Empty;

                switch (TipoDenuncia)
                {
                    case TipoDenuncia.Aziendale:
                        {
                            r = String.Format("{0},{1}"
                                                , Chiavi.Find(c => c.valore.Equals("AnnoMeseDenuncia", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("Matricola", StringComparison.InvariantCultureIgnoreCase)).Value);

                            break;
                        }
                    case TipoDenuncia.Individuale:
                        {
                            r = String.Format("{0},{1},{2}"
                                                , Chiavi.Find(c => c.valore.Equals("AnnoMeseDenuncia", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("Matricola", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("CFLavoratore", StringComparison.InvariantCultureIgnoreCase)).Value);

                            break;
                        }
                    case TipoDenuncia.PosAgri:
                        {
                            r = String.Format("{0},{1},{2},{3}"
                                                , Chiavi.Find(c => c.valore.Equals("AnnoMeseDenuncia", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("CIDA", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("CIDASomministrata", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("TipoManodopera", StringComparison.InvariantCultureIgnoreCase)).Value);

                            break;
                        }
                    default:
                        break;
                }
                return r;
            }
        }

        /// <summary>
        /// Takes the characters at positions 0, 2 and 4 and skips those at 1 and 3, so "1.2.3"
        /// gives "1", "2", "3" and "1.2" gives "1", "2", "". A single character goes whole into q1.
        /// Lengths 0, 2, 4 and above 5 leave all three outputs empty, and a null q throws on
        /// Length.
        /// </summary>
        private void SpacchettaQualifica(string q, out string q1, out string q2, out string q3)
        {
            q1 = String.Empty;
            q2 = String.Empty;
            q3 = String.Empty;
            switch (q.Length)
            {
                case 1:
                    q1 = q;
                    break;
                case 2:
                case 4:
                    break;
                case 5:
                    q1 = Convert.ToString(q[0]);
                    q2 = Convert.ToString(q[2]);
                    q3 = Convert.ToString(q[4]);
                    break;
                case 3:
                    q1 = Convert.ToString(q[0]);
                    q2 = Convert.ToString(q[2]);
                    break;
            }
        }

        /// <summary>
        /// Builds the XPath that Forza runs against the check file. Each pattern starts at the
        /// document element, searches Azienda elements at any depth below it and filters them by
        /// the month key; Nessuno gives an empty string.
        /// </summary>
        public string ChiaveXPathDenuncia
        {
            get
            {
                string xp = String.Empty;
                string q1;
                string q2;
                string q3;
                switch (TipoDenuncia)
                {
                    case TipoDenuncia.Aziendale:
                        {
                            xp = String.Format("*//Azienda[AnnoMeseDenuncia = '{0}']/PosContributiva[Matricola = '{1}']/DenunciaAziendale"
                                                , Chiavi.Find(c => c.valore.Equals("AnnoMeseDenuncia", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("Matricola", StringComparison.InvariantCultureIgnoreCase)).Value);

                            break;
                        }
                    case TipoDenuncia.Individuale:
                        {
                            q1 = String.Empty;
                            q2 = String.Empty;
                            q3 = String.Empty;
                            // The Qualifica key must be present, because its Value goes straight
                            // to SpacchettaQualifica.
                            SpacchettaQualifica(Chiavi.Find(c => c.valore.Equals("Qualifica", StringComparison.InvariantCultureIgnoreCase)).Value, out q1, out q2, out q3);

                            // Qualifica1 is always in the predicate, even when empty, while
                            // Qualifica2, Qualifica3 and TipoContribuzione are added only when
                            // non-empty. For example, Qualifica "1.2" with an empty
                            // TipoContribuzione gives [CFLavoratore = 'X' and Qualifica1='1' and
                            // Qualifica2='2'].
                            xp = String.Format("*//Azienda[AnnoMeseDenuncia = '{0}']/PosContributiva[Matricola = '{1}']/DenunciaIndividuale[CFLavoratore = '{2}' and Qualifica1='{3}'"
                                                , Chiavi.Find(c => c.valore.Equals("AnnoMeseDenuncia", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("Matricola", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("CFLavoratore", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , q1);

                            if (!String.IsNullOrEmpty(q2))
                            {
                                xp += String.Format(" and Qualifica2='{0}'", q2);
                            }
                            if (!String.IsNullOrEmpty(q3))
                            {
                                xp += String.Format(" and Qualifica3='{0}'", q3);
                            }

                            // A TipoContribuzione key must also exist for this kind; only its
                            // value may be empty, and then no condition is added.
                            string TipoContribuzione = Chiavi.Find(c => c.valore.Equals("TipoContribuzione", StringComparison.InvariantCultureIgnoreCase)).Value;
                            if (!String.IsNullOrEmpty(TipoContribuzione))
                            {
                                xp += String.Format(" and TipoContribuzione='{0}'", TipoContribuzione);
                            }
                            // Closes the predicate opened in the format string above, after all
                            // the optional conditions.
                            xp += "]";
                            break;
                        }
                    case TipoDenuncia.PosAgri:
                        {
                            // For PosAgri the match is the PosAgri element itself, selected by all
                            // three of its keys together.
                            xp = String.Format("*//Azienda[AnnoMeseDenuncia = '{0}']/PosAgri[CIDA = '{1}' and CIDASomministrata = '{2}' and TipoManodopera = '{3}']"
                                                , Chiavi.Find(c => c.valore.Equals("AnnoMeseDenuncia", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("CIDA", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("CIDASomministrata", StringComparison.InvariantCultureIgnoreCase)).Value
                                                , Chiavi.Find(c => c.valore.Equals("TipoManodopera", StringComparison.InvariantCultureIgnoreCase)).Value);

                            break;
                        }
                    default:
                        break;
                }
                return xp;
            }
        }

        /// <summary>
        /// Compares the four identifying fields case-insensitively, then the keys and the
        /// arguments. Both key lists and both argument lists must have the same count, and each
        /// item here must find a match by name and value in the other list. This is an overload,
        /// not an override of object.Equals, so List.Contains and other callers through object
        /// still compare references.
        /// </summary>
        public bool Equals(LogValErrore anotherObj)
        {
            // Msg uses the static String.Equals, so two null messages count as equal.
            bool r = iderr.Equals(anotherObj.iderr, StringComparison.InvariantCultureIgnoreCase)
                     && gravita.Equals(anotherObj.gravita, StringComparison.InvariantCultureIgnoreCase)
                     && contesto.Equals(anotherObj.contesto, StringComparison.InvariantCultureIgnoreCase)
                     && String.Equals(Msg, anotherObj.Msg, StringComparison.InvariantCultureIgnoreCase);

            r = r && Chiavi.Count == anotherObj.Chiavi.Count;
            foreach (LogValChiave c in Chiavi)
            {
                if (c.Value != null)
                {
                    r = r && anotherObj.Chiavi.Exists(ac => c.valore.Equals(ac.valore, StringComparison.InvariantCultureIgnoreCase) && c.Value.Equals(ac.Value, StringComparison.InvariantCultureIgnoreCase));
                }
                else
                {
                    // A key with a null Value matches a key of the same name whose Value is null
                    // or empty.
                    r = r && anotherObj.Chiavi.Exists(ac => c.valore.Equals(ac.valore, StringComparison.InvariantCultureIgnoreCase) && String.IsNullOrEmpty(ac.Value));
                }
            }

            r = r && Argomenti.Count == anotherObj.Argomenti.Count;
            foreach (LogValArg a in Argomenti)
            {
                r = r && anotherObj.Argomenti.Exists(aa => a.DatoErrato.Equals(aa.DatoErrato, StringComparison.InvariantCultureIgnoreCase) && a.Value.Equals(aa.Value, StringComparison.InvariantCultureIgnoreCase));
            }
            return r;
        }


        /// <summary>
        /// Marks the declaration that ChiaveXPathDenuncia finds as forced and records
        /// codiceErroreForzato under it. Returns true only when the saved file exists afterwards.
        /// Any failure, including no match, is caught: the full exception chain is logged through
        /// ix, the program result is set to Errori, and false is returned.
        /// </summary>
        internal bool Forza(UniEMensIndivAutoInterface ix, string codiceErroreForzato)
        {
            bool forzatura = false;
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(ix.Ambiente.File_CheckControlliEstesiPath);
                XmlNode xnDenuncia = doc.SelectSingleNode(this.ChiaveXPathDenuncia);
                if (xnDenuncia != null)
                {
                    // An existing Forzato attribute keeps its current value; only a missing one is
                    // created with "1".
                    XmlAttribute a = xnDenuncia.Attributes["Forzato"];
                    if (a == null)
                    {
                        a = doc.CreateAttribute("Forzato");
                        a.Value = "1";
                        xnDenuncia.Attributes.Append(a);
                    }

                    // Tracks whether Forzature is new, so it is attached to the declaration only
                    // after its Forzatura child has been added.
                    bool xnForzatureDaInserire = false;
                    XmlNode xnForzature = xnDenuncia.SelectSingleNode("Forzature");
                    if (xnForzature == null)
                    {
                        xnForzature = doc.CreateNode(XmlNodeType.Element, "", "Forzature", "");
                        xnForzatureDaInserire = true;
                    }
                    // Text from " (" onward is dropped before looking up and storing. For
                    // example, "ABC (note)" is stored as "ABC".
                    if (codiceErroreForzato.Contains(" ("))
                    {
                        codiceErroreForzato = codiceErroreForzato.Substring(0, codiceErroreForzato.IndexOf(" ("));
                    }
                    // Apostrophes are removed from the lookup so the code fits inside the
                    // single-quoted XPath literal. When a Forzatura with that text already exists,
                    // it is reused rather than added again.
                    XmlNode xnForzatura = xnForzature.SelectSingleNode(String.Format("Forzatura[.='{0}']", codiceErroreForzato.Replace("'","")));
                    //il codice dell'errore forzato viene messo sul flusso in modo tale da non accorpare gli errori che richiedono forzature diverse nello stesso documento
                    if (xnForzatura == null)
                    {
                        xnForzatura = doc.CreateNode(XmlNodeType.Element, "", "Forzatura", "");
                        xnForzatura.InnerText = codiceErroreForzato;
                        xnForzature.AppendChild(xnForzatura);
                    }
                    if (xnForzatureDaInserire)
                    {
                        // A newly created Forzature becomes the declaration's first child.
                        xnDenuncia.InsertBefore(xnForzature, xnDenuncia.FirstChild);
                    }

                    // Saves next to the loaded file with "_Forz" before the extension, so
                    // C:\dati\flusso.xml becomes C:\dati\flusso_Forz.xml. A name that already ends
                    // in _forz.xml, compared in lower case, is overwritten in place. Because the
                    // environment path then switches to the saved file, each later Forza call
                    // loads and extends the same copy.
                    string forzatoSavePath = String.Empty;
                    if (!ix.Ambiente.File_CheckControlliEstesiPath.ToLower().EndsWith("_forz.xml"))
                    {
                        forzatoSavePath = String.Format("{0}\\{1}_Forz{2}", Path.GetDirectoryName(ix.Ambiente.File_CheckControlliEstesiPath), Path.GetFileNameWithoutExtension(ix.Ambiente.File_CheckControlliEstesiPath), Path.GetExtension(ix.Ambiente.File_CheckControlliEstesiPath));
                    }
                    else
                    {
                        forzatoSavePath = ix.Ambiente.File_CheckControlliEstesiPath;
                    }
                    doc.Save(forzatoSavePath);

                    forzatura = File.Exists(forzatoSavePath);
                    if (forzatura) ix.Ambiente.File_CheckControlliEstesiPath = forzatoSavePath;
                }
                else
                {
                    // No match is reported by throwing into the catch below, so it is logged the
                    // same way as any other failure.
                    throw new Exception(String.Format("Non è stato possibile rintracciare nel flusso alcuna denuncia a fronte della seguente chiave: {0}", ChiaveXPathDenuncia));
                }
            }
            catch (Exception ex)
            {
                // DumpException walks the inner exceptions, so the logged message carries the
                // whole chain.
                ix.AddMessaggioConTimestamp(GravitaMessaggio.Errore, false, ExceptionDumper.DumpException(ex));
                ix.Ambiente.RitornoProgramma = RitorniProgramma.Errori;
            }
            return forzatura;
        }

        /// <summary>
        /// Returns an empty string, so formatting an error as text shows nothing.
        /// </summary>
        public override string ToString()
        {
            return String.Empty;
        }
    }

    /// <summary>
    /// Root of the validation log: an Inizio element, the error entries, then a Fine element.
    /// </summary>
    [XmlRoot("Elaborazione")]
    public class LogVal
    {
        [XmlElement("Inizio")]
        public string Inizio { get; set; }
        [XmlElement("Errore")]
        public List<LogValErrore> Errori { get; set; }
        /// <summary>
        /// Kept out of XML serialization, and left unchanged by Clear and Restore.
        /// </summary>
        [XmlIgnore]
        public List<string> CodiciErroriForzati { get; set; }
        [XmlElement("Fine")]
        public string Fine { get; set; }

        public LogVal() : base() 
        {
            Errori = new List<LogValErrore>();
            CodiciErroriForzati = new List<string>();
        }

        public void Clear() 
        {
            Inizio = String.Empty; 
            Errori.Clear();
            Fine = String.Empty;
        }

        /// <summary>
        /// Rebuilds the log by hand with XDocument instead of XmlSerializer, taking Errore elements
        /// at any depth. The Inizio and Fine elements must exist under the root, because a missing
        /// one makes Element return null and reading its Value throws.
        /// </summary>
        public void Restore(string fileName)
        {
            Clear();
            XDocument doc = XDocument.Load(fileName);
            Inizio = doc.Root.Element("Inizio").Value;

            foreach (XElement xe in doc.Root.Descendants("Errore"))
            {
                LogValErrore e = new LogValErrore();

                // Missing attributes become empty strings through AttributeValue, not null.
                e.iderr = AttributeValue(xe,"iderr");
                e.gravita = AttributeValue(xe,"gravita");
                e.contesto = AttributeValue(xe,"contesto");
                e.AnnoMeseDenuncia = AttributeValue(xe,"AnnoMeseDenuncia");
                e.CFAzienda = AttributeValue(xe,"CFAzienda");
                e.Matricola = AttributeValue(xe,"Matricola");
                e.CFLavoratore = AttributeValue(xe,"CFLavoratore");
                e.riga = AttributeValue(xe,"riga");
                e.pos = AttributeValue(xe,"pos");
                // Msg is read only when exactly one Msg child exists; with none or several it
                // stays null.
                if (xe.Elements("Msg").Count() == 1)
                {
                    e.Msg = xe.Elements("Msg").ElementAt(0).Value;
                }
                // XElement.Value joins the text of all descendants, so this also includes the text
                // of child elements such as Msg.
                if (!(String.IsNullOrEmpty(e.riga) || String.IsNullOrEmpty(e.pos)))
                {
                    e.ErroreValidazione = xe.Value;
                }

                // Keys are read from lowercase chiave elements at any depth, and each must carry a
                // valore attribute. Arguments are read the same way from arg elements, and each
                // must carry DatoErrato.
                foreach (XElement ce in xe.Descendants("chiave"))
                {
                    LogValChiave c = new LogValChiave();
                    c.valore = ce.Attribute("valore").Value;
                    c.Value = ce.Value;
                    e.Chiavi.Add(c);
                }
                foreach (XElement ae in xe.Descendants("arg"))
                {
                    LogValArg a = new LogValArg();
                    a.DatoErrato = ae.Attribute("DatoErrato").Value;
                    a.Value = ae.Value;
                    e.Argomenti.Add(a);
                }

                Errori.Add(e);
            }
            Fine = doc.Root.Element("Fine").Value;
        }

        /// <summary>
        /// Returns an empty string instead of null when the attribute is absent.
        /// </summary>
        private string AttributeValue(XElement e, string attrName)
        {
            string s = String.Empty;
            if (e.Attribute(attrName) != null)
            {
                s = e.Attribute(attrName).Value;
            }

            return s;
        }
    }

    /// <summary>
    /// One row of the position lookup table. The element names match the column names that
    /// CCPosContributiva.Restore reads.
    /// </summary>
    [XmlRoot(ElementName="PosContributiva")]
    public class RecordCCPosContributiva {
        [XmlElement("Matricola")]
        public string Matricola { get; set; }
        [XmlElement("AnnoMese")]
        public string AnnoMese { get; set; }
        [XmlElement("CSC")]
        public string CSC { get; set; }
        [XmlElement("StringaCA")]
        public string StringaCA { get; set; }
        [XmlElement("SedeCompetente")]
        public string SedeCompetente { get; set; }
        [XmlElement("RaccUL")]
        public string RaccUL { get; set; }
        [XmlElement("CodiceFiscaleAzienda")]
        public string CodiceFiscaleAzienda { get; set; }
        [XmlElement("DataInizioAttivita")]
        public string DataInizioAttivita { get; set; }
        [XmlElement("DataPrelievoCarContrPC")]
        public string DataPrelievoCarContrPC { get; set; }
        [XmlElement("DataVariazioneStato")]
        public string DataVariazioneStato { get; set; }
        [XmlElement("TipoCessazione")]
        public string TipoCessazione { get; set; }
        [XmlElement("PresenzaSospensioni")]
        public string PresenzaSospensioni { get; set; }
        [XmlElement("PeriodiInterruzione")]
        public string PeriodiInterruzione { get; set; }
        [XmlElement("UnitaProduttive")]
        public string UnitaProduttive { get; set; }
    }

    [XmlRoot(ElementName = "DocumentElement")]
    public class CCPosContributiva : List<RecordCCPosContributiva>
    {
        /// <summary>
        /// Loads rows through DataSet.ReadXml, which infers the table layout from the file, and
        /// keeps them only when exactly one table results; otherwise the list stays empty after
        /// Clear. Each column named below must exist in that table, or the indexer throws. DBNull
        /// cells become empty strings through Convert.ToString.
        /// </summary>
        public void Restore(string fileName)
        {
            Clear();

            DataSet ds = new DataSet();
            ds.ReadXml(fileName);
            if (ds.Tables.Count == 1)
            {
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    Add(new RecordCCPosContributiva {
                            Matricola = Convert.ToString(dr["Matricola"]),
                            AnnoMese = Convert.ToString(dr["AnnoMese"]),
                            CSC = Convert.ToString(dr["CSC"]),
                            StringaCA = Convert.ToString(dr["StringaCA"]),
                            SedeCompetente = Convert.ToString(dr["SedeCompetente"]),
                            RaccUL = Convert.ToString(dr["RaccUL"]),
                            CodiceFiscaleAzienda = Convert.ToString(dr["CodiceFiscaleAzienda"]),
                            DataInizioAttivita = Convert.ToString(dr["DataInizioAttivita"]),
                            DataPrelievoCarContrPC = Convert.ToString(dr["DataPrelievoCarContrPC"]),
                            DataVariazioneStato = Convert.ToString(dr["DataVariazioneStato"]),
                            TipoCessazione = Convert.ToString(dr["TipoCessazione"]),
                            PresenzaSospensioni = Convert.ToString(dr["PresenzaSospensioni"]),
                            PeriodiInterruzione = Convert.ToString(dr["PeriodiInterruzione"]),
                            UnitaProduttive = Convert.ToString(dr["UnitaProduttive"]),
                        });
                }
            }
        }
    }

    public static class ExceptionDumper
    {
        /// <summary>
        /// Exception.ToString already includes the inner chain, and the loop then appends each
        /// inner exception again after a CRLF and a dashed line. For example, one outer exception
        /// with one inner one gives the outer text, then a separator, then the inner text.
        /// </summary>
        public static string DumpException(Exception ex)
        {
            string exData = ex.ToString();
            Exception innerEx = ex.InnerException;
            while (innerEx != null)
            {
                exData += "\r\n";
                exData += "-------------------------------";
                exData += innerEx.ToString();
                innerEx = innerEx.InnerException;
            }
            return exData;
        }
    }

    /// <summary>
    /// One row of the second lookup table, mapped the same way as RecordCCPosContributiva.
    /// </summary>
    [XmlRoot(ElementName = "PosSportSpet")]
    public class RecordCCEnpals
    {
        [XmlElement("CodiceGruppo")]
        public string CodiceGruppo { get; set; }
        [XmlElement("NumeroAttivita")]
        public string NumeroAttivita { get; set; }
        [XmlElement("Periodo")]
        public string Periodo { get; set; }
        [XmlElement("Denominazione")]
        public string Denominazione { get; set; }
        [XmlElement("CodiceCategoria")]
        public string CodiceCategoria { get; set; }
    }
    [XmlRoot(ElementName = "NewDataSet")]
    public class CCEnpals : List<RecordCCEnpals>
    {
        /// <summary>
        /// Follows the same loading rule as CCPosContributiva.Restore: rows are kept only when
        /// ReadXml yields exactly one table, and each of the five columns read below must exist in
        /// it.
        /// </summary>
        public void Restore(string fileName)
        {
            Clear();
            DataSet ds = new DataSet();
            ds.ReadXml(fileName);
            if (ds.Tables.Count == 1)
            {
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    Add(new RecordCCEnpals
                    {
                        CodiceGruppo = Convert.ToString(dr["CodiceGruppo"]),
                        NumeroAttivita = Convert.ToString(dr["NumeroAttivita"]),
                        Periodo = Convert.ToString(dr["Periodo"]),
                        Denominazione = Convert.ToString(dr["Denominazione"]),
                        CodiceCategoria = Convert.ToString(dr["CodiceCategoria"]),
                    });
                }
            }
            
        }
    }
}
