/*
 * Tests ForzaturaElaborazioni.GestisciForzatura on a tiny declaration with two workers, AAA and
 * BBB, and a log built from Errore elements. Esecuzione sets up a run's state by writing the
 * checked file and the log and reading the log into an EsitoElaborazione; each test then adds a
 * Forzatura request whose EsitoControlliEstesi names the errors to force. The cases are a request
 * taken back from a stored job file, an error without Msg next to a warning, and two refusals: a
 * missing Cod. Errore key and an error whose declaration is absent.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml;
using Xunit;

namespace UniEMensIndivAuto.XmlInterface.Tests
{
    /// <summary>
    /// The rules of ForzaturaElaborazioni.GestisciForzatura and LogValErrore.Forza.
    /// </summary>
    public class ForzaturaTests
    {
        /// <summary>
        /// Two declarations told apart by CFLavoratore; their Qualifica1 to Qualifica3 joined with
        /// commas give the Qualifica keys the tests use, 1,F,D for AAA and 2,P,D for BBB.
        /// </summary>
        private const string Denuncia =
            "<DenunceMensili><Azienda><AnnoMeseDenuncia>2024-01</AnnoMeseDenuncia><PosContributiva><Matricola>1234567890</Matricola>" +
            "<DenunciaIndividuale><CFLavoratore>AAA</CFLavoratore><Qualifica1>1</Qualifica1><Qualifica2>F</Qualifica2><Qualifica3>D</Qualifica3><TipoContribuzione /></DenunciaIndividuale>" +
            "<DenunciaIndividuale><CFLavoratore>BBB</CFLavoratore><Qualifica1>2</Qualifica1><Qualifica2>P</Qualifica2><Qualifica3>D</Qualifica3><TipoContribuzione /></DenunciaIndividuale>" +
            "</PosContributiva></Azienda></DenunceMensili>";

        /// <summary>
        /// A gravita 2 entry whose keys point at one declaration; conCodice false drops the Cod.
        /// Errore key, the case the refusal test expects to end in a warning.
        /// </summary>
        private static string Errore(string cf, string qualifica, bool conCodice) =>
            "<Errore iderr=\"E002\" gravita=\"2\" contesto=\"DenunciaIndividuale\"><Msg>m " + cf + "</Msg>" +
            (conCodice ? "<chiave valore=\"Cod. Errore\">E002</chiave>" : "") +
            "<chiave valore=\"AnnoMeseDenuncia\">2024-01</chiave><chiave valore=\"Matricola\">1234567890</chiave>" +
            "<chiave valore=\"CFLavoratore\">" + cf + "</chiave><chiave valore=\"Qualifica\">" + qualifica + "</chiave>" +
            "<chiave valore=\"TipoContribuzione\"></chiave><arg DatoErrato=\"Contributo\">9</arg></Errore>";

        private static string Log(params string[] errori) => "<Elaborazione><Inizio>i</Inizio>" + string.Concat(errori) + "<Fine>f</Fine></Elaborazione>";

        /// <summary>A run's state: the checked file and the current errors (read from the log as ControlliOK's caller does).</summary>
        private static UniEMensIndivAutoInterface Esecuzione(string dir, string log, out EsitoElaborazione ee)
        {
            // Every call rewrites the same checked file and log.xml under dir, so a later call's
            // content replaces an earlier one's.
            var xi = new UniEMensIndivAutoInterface();
            // one folder down: without MONO_IOMAP, the backslash in Forza's save path puts the _Forz copy beside this folder, still inside dir
            Directory.CreateDirectory(Path.Combine(dir, "w"));
            xi.Ambiente.File_CheckControlliEstesiPath = Path.Combine(dir, "w", "ditta_CC.xml");
            File.WriteAllText(xi.Ambiente.File_CheckControlliEstesiPath, Denuncia);
            File.WriteAllText(Path.Combine(dir, "log.xml"), log);
            // RC ErroriForzabili marks the run as stopped on forcible errors; the requests below
            // carry this same VersCtrl.
            ee = new EsitoElaborazione { NomeFile = "ditta.xml", VersCtrl = "UE2024.01", RC = CodiciRitorno.ErroriForzabili };
            ee.EsitoControlliEstesi.Restore(Path.Combine(dir, "log.xml"));
            return xi;
        }

        private static string Testi(UniEMensIndivAutoInterface xi) => string.Join("\n", xi.AreaMessaggi.Select(m => m.Testo));

        [Fact]
        public void RichiestaRilettaDalFileDiLavoro_ForzaAncheConChiaveVuota()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            try
            {
                EsitoElaborazione ee;
                var primo = Esecuzione(dir, Log(Errore("BBB", "2,P,D", true)), out ee);
                // the empty TipoContribuzione key comes back from the job file as null, from the log as ""
                // the caller copies the written-back outcome into the request and runs the same job file again
                primo.ForzaturaElaborazioni.Add(new Forzatura { NomeFile = "DITTA.xml", VersCtrlPrimaEsecuzione = ee.VersCtrl, EsitoControlliEstesi = ee.EsitoControlliEstesi });
                string job = Path.Combine(dir, "job.xml");
                // Store and Restore send the request through the job file, as a second run would
                // read it.
                UniEMensIndivAutoInterface.Store(job, primo);
                var xi = UniEMensIndivAutoInterface.Restore(job);
                // Both Interface links are XmlIgnore, so they are unset after Restore and are set
                // again by hand.
                xi.ForzaturaElaborazioni.Interface = xi;
                xi.Ambiente.Interface = xi;
                var corrente = Esecuzione(dir, Log(Errore("BBB", "2,P,D", true)), out ee);
                // File_CheckControlliEstesiPath is XmlIgnore too, so the restored instance takes
                // the path just rewritten by the second Esecuzione.
                xi.Ambiente.File_CheckControlliEstesiPath = corrente.Ambiente.File_CheckControlliEstesiPath;

                Assert.True(xi.ForzaturaElaborazioni.GestisciForzatura(ee), Testi(xi));

                Assert.Equal(EsitiForzatura.Eseguita, xi.ForzaturaElaborazioni[0].Esito);
                Assert.Equal(new[] { "E002" }, ee.EsitoControlliEstesi.CodiciErroriForzati);
                // Forcing switches the working path to a _Forz copy of the checked file.
                Assert.EndsWith("ditta_CC_Forz.xml", xi.Ambiente.File_CheckControlliEstesiPath);
                var doc = new XmlDocument();
                doc.LoadXml(File.ReadAllText(xi.Ambiente.File_CheckControlliEstesiPath));
                // Single proves that only BBB is marked forced with E002, and AAA is not.
                var forzate = doc.SelectNodes("//DenunciaIndividuale[@Forzato='1' and Forzature/Forzatura='E002']/CFLavoratore");
                Assert.Equal("BBB", forzate.Cast<XmlNode>().Single().InnerText);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void ErroreSenzaMsgForzatoAccantoAdUnAvviso()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            try
            {
                EsitoElaborazione ee;
                // Same code E002 but gravita 1, aimed at AAA.
                string avviso = Errore("AAA", "1,F,D", true).Replace("gravita=\"2\"", "gravita=\"1\"");
                // BBB's error has its Msg removed; it is still forced, and E002 appears once in
                // the forced codes.
                var xi = Esecuzione(dir, Log(Errore("BBB", "2,P,D", true).Replace("<Msg>m BBB</Msg>", ""), avviso), out ee);
                xi.ForzaturaElaborazioni.Add(new Forzatura { NomeFile = "ditta.xml", VersCtrlPrimaEsecuzione = "UE2024.01", EsitoControlliEstesi = ee.EsitoControlliEstesi });

                Assert.True(xi.ForzaturaElaborazioni.GestisciForzatura(ee), Testi(xi));
                Assert.Equal(new[] { "E002" }, ee.EsitoControlliEstesi.CodiciErroriForzati);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void ErroreSenzaCodiceODenunciaAssente_NonForzato()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            try
            {
                // no "Cod. Errore" key: warning, nothing forced
                EsitoElaborazione ee;
                var xi = Esecuzione(dir, Log(Errore("AAA", "1,F,D", false)), out ee);
                xi.ForzaturaElaborazioni.Add(new Forzatura { NomeFile = "ditta.xml", VersCtrlPrimaEsecuzione = "UE2024.01", EsitoControlliEstesi = ee.EsitoControlliEstesi });
                Assert.False(xi.ForzaturaElaborazioni.GestisciForzatura(ee));
                Assert.Equal(RitorniProgramma.Avvisi, xi.Ambiente.RitornoProgramma);
                Assert.Contains("mancanza dell'informazione sul Codice Errore", Testi(xi));
                // The search covers subfolders too, so a copy placed beside or inside w would be
                // found.
                Assert.Empty(Directory.GetFiles(dir, "*Forz*", SearchOption.AllDirectories));

                // the request matches but the checked file holds no such declaration: Errori, kept when a later error is not in the request
                EsitoElaborazione richiesta;
                // Only the outcome is kept as the request; the returned interface is dropped and
                // the next call rewrites its files.
                Esecuzione(dir, Log(Errore("CCC", "1,F,D", true)), out richiesta);
                xi = Esecuzione(dir, Log(Errore("CCC", "1,F,D", true), Errore("BBB", "2,P,D", true)), out ee);
                xi.ForzaturaElaborazioni.Add(new Forzatura { NomeFile = "ditta.xml", VersCtrlPrimaEsecuzione = "UE2024.01", EsitoControlliEstesi = richiesta.EsitoControlliEstesi });
                Assert.False(xi.ForzaturaElaborazioni.GestisciForzatura(ee));
                Assert.Equal(RitorniProgramma.Errori, xi.Ambiente.RitornoProgramma);
                // The request is marked NonEseguita when nothing could be forced.
                Assert.Equal(EsitiForzatura.NonEseguita, xi.ForzaturaElaborazioni[0].Esito);
                Assert.Contains("Non è stato possibile rintracciare nel flusso alcuna denuncia", Testi(xi));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
