/*
 * Round-trips a job interface file. The test writes a small job XML to a fresh temporary folder
 * and checks it with IsValid against the test's base directory. It then restores it into the
 * object model and adds the fields a run fills in. Next it stores the result and validates and
 * restores the output again. Finally it confirms that an unknown element makes validation fail
 * with a message naming it. The folder and both files are removed in finally, whether or not an
 * assertion fails.
 */
using System;
using System.IO;
using Xunit;

namespace UniEMensIndivAuto.XmlInterface.Tests
{
    public class JobFileTests
    {
        private const string JobFile =
            "<UniEMensIndivAutoInterface>" +
            "<Ambiente><VersioneProtocolloInterfaccia>1.0</VersioneProtocolloInterfaccia><PercorsoFileTemporanei>/tmp</PercorsoFileTemporanei>" +
            "<SeparaPercorsiOutput>SI</SeparaPercorsiOutput><MessaggiVerbosi>NO</MessaggiVerbosi><EchoMessaggiSuConsole>NO</EchoMessaggiSuConsole>" +
            "<ProxyRete Modalita=\"Nessuno\" /></Ambiente>" +
            "<FileDaElaborare Modalita=\"Prova\"><Percorso>/dati</Percorso><MascheraFile>*.xml</MascheraFile><Eccezioni /></FileDaElaborare>" +
            "<ForzaturaElaborazioni><Forzatura NomeFile=\"ditta01.xml\"><VersCtrlPrimaEsecuzione>3.1</VersCtrlPrimaEsecuzione>" +
            "<EsitoControlliEstesi><Inizio>i</Inizio><Errore iderr=\"E1\" gravita=\"2\"><Msg>m</Msg><Chiave Nome=\"Cod. Errore\">E1</Chiave></Errore><Fine>f</Fine></EsitoControlliEstesi>" +
            "</Forzatura></ForzaturaElaborazioni>" +
            "</UniEMensIndivAutoInterface>";

        [Fact]
        public void FileDiInterfacciaLettoERiscrittoRestaValido_SezioneErrataRifiutata()
        {
            // A GUID folder name keeps each run apart, so files left by an earlier failed run
            // cannot collide with this one.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            try
            {
                string startup = AppDomain.CurrentDomain.BaseDirectory;
                string input = Path.Combine(dir, "job.xml");
                File.WriteAllText(input, JobFile);
                string messaggi;

                Assert.True(UniEMensIndivAutoInterface.IsValid(input, startup, out messaggi));
                UniEMensIndivAutoInterface xi = UniEMensIndivAutoInterface.Restore(input);
                Assert.Null(xi.Ambiente.PercorsoOutput);
                Assert.Equal(CostantiSINO.SI, xi.Ambiente.SeparaPercorsiOutput);
                Assert.Equal("E1", xi.ForzaturaElaborazioni[0].EsitoControlliEstesi.Errori[0].Chiavi[0].Value);

                // what a run adds before writing the file back
                xi.Ambiente.Interface = xi;
                xi.Ambiente.File_UNIEMENSInputFilePath = "/dati/ditta01.xml";
                xi.AddMessaggioConTimestamp(testo: "Applicazione avviata");
                xi.EsitiElaborazione.Add(new EsitoElaborazione { NomeFile = "ditta01.xml", RC = CodiciRitorno.ErroriForzabili, VersCtrl = "3.1" });
                xi.Riepilogo.TimeStampInizio = DateTime.Now;
                string output = Path.Combine(dir, "job_out.xml");
                UniEMensIndivAutoInterface.Store(output, xi);

                // Passing messaggi as the assertion message makes a failing check report the
                // validator's own text.
                Assert.True(UniEMensIndivAutoInterface.IsValid(output, startup, out messaggi), messaggi);
                Assert.Equal(CodiciRitorno.ErroriForzabili, UniEMensIndivAutoInterface.Restore(output).EsitiElaborazione[0].RC);

                // Only one unknown element is inserted into otherwise valid text, so the failure
                // below can come from nothing else. The input path is overwritten and reused.
                File.WriteAllText(input, JobFile.Replace("<MessaggiVerbosi>", "<Sconosciuto /><MessaggiVerbosi>"));
                Assert.False(UniEMensIndivAutoInterface.IsValid(input, startup, out messaggi));
                Assert.Contains("Sconosciuto", messaggi);
            }
            finally
            {
                // The recursive delete also removes job.xml and job_out.xml.
                Directory.Delete(dir, true);
            }
        }
    }
}
