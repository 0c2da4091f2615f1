/*
 * Serves two small control collections from a temp folder through an HttpListener at the
 * configured UrlServerControlli address and checks that DownloadControlli fetches both indexes and
 * every listed file into the right local folders. A second test calls Index.DownloadAll directly
 * with a file URI and an index entry that climbs out of the target folder, expecting an
 * IOException and no file written.
 */
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Threading;
using Xunit;

namespace UniEMensIndivAuto.XmlInterface.Tests
{
    public class DownloadControlliTests
    {
        /// <summary>
        /// Builds an Index.xml with one name per group; the XML name is a parameter, and VersCtrl
        /// lets the two collections be told apart.
        /// </summary>
        private static string IndexXml(string versCtrl, string xml)
        {
            return "<Dati><Versione><VersCtrl>" + versCtrl + "</VersCtrl><VersProt>1.0</VersProt><VersSFTW>1.0.0</VersSFTW></Versione>" +
                   "<Elenco><FilesXSD><Nome>a.xsd</Nome></FilesXSD><FilesXML><Nome>" + xml + "</Nome></FilesXML><FilesXSLT><Nome>a.xslt</Nome></FilesXSLT></Elenco></Dati>";
        }

        /// <summary>
        /// Lays out a collection as the server holds it: Index.xml plus XML, XSD and XSLT
        /// subfolders with one file each; the XML file's content is the version, so a download into
        /// the wrong collection shows in the asserts.
        /// </summary>
        private static void ScriviCollezione(string dir, string versCtrl, string xml)
        {
            foreach (string g in new string[] { "XML", "XSD", "XSLT" })
            {
                Directory.CreateDirectory(Path.Combine(dir, g));
            }
            File.WriteAllText(Path.Combine(dir, "Index.xml"), IndexXml(versCtrl, xml));
            File.WriteAllText(Path.Combine(Path.Combine(dir, "XML"), "a.xml"), "<a>" + versCtrl + "</a>");
            File.WriteAllText(Path.Combine(Path.Combine(dir, "XSD"), "a.xsd"), "<xs:schema xmlns:xs=\"http://www.w3.org/2001/XMLSchema\"/>");
            File.WriteAllText(Path.Combine(Path.Combine(dir, "XSLT"), "a.xslt"), "<xsl:stylesheet version=\"1.0\" xmlns:xsl=\"http://www.w3.org/1999/XSL/Transform\"/>");
        }

        [Fact]
        public void ScaricaIndiciEFileDelleDueCollezioni()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            string server = Path.Combine(dir, "server");
            ScriviCollezione(Path.Combine(server, "Controlli"), "3.1", "a.xml");
            ScriviCollezione(Path.Combine(server, "ControlliEMens"), "2.7", "a.xml");

            // the server named by UrlServerControlli in App.config: serves the folder "server"
            string baseUrl = ConfigurationManager.AppSettings["UrlServerControlli"];
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(baseUrl);
            listener.Start();
            Thread t = new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        HttpListenerContext c = listener.GetContext();
                        // The URL path without its leading slash is taken relative to server; with
                        // a base ending right after the port, /Controlli/Index.xml maps to
                        // server/Controlli/Index.xml.
                        string f = Path.Combine(server, c.Request.Url.AbsolutePath.TrimStart('/'));
                        if (File.Exists(f))
                        {
                            byte[] data = File.ReadAllBytes(f);
                            c.Response.OutputStream.Write(data, 0, data.Length);
                        }
                        else
                        {
                            // A 404 makes WebClient.DownloadFile throw a WebException, so a file
                            // that is not on disk fails the download.
                            c.Response.StatusCode = 404;
                        }
                        c.Response.Close();
                    }
                }
                catch (Exception)
                {
                    // listener stopped
                }
            });
            // A background thread cannot keep the test process alive; listener.Stop in finally
            // makes GetContext throw and ends the loop.
            t.IsBackground = true;
            t.Start();
            try
            {
                UniEMensIndivAutoInterface xi = new UniEMensIndivAutoInterface();
                xi.Ambiente.MessaggiVerbosi = CostantiSINO.SI;
                xi.Ambiente.PercorsoFileTemporanei = Path.Combine(dir, "lavoro");
                xi.Ambiente.ImpostaPercorsi();
                xi.Ambiente.DownloadControlli();

                // Both indexes were replaced by the downloaded ones, which carry the versions
                // written by ScriviCollezione.
                Assert.Equal("3.1", xi.Ambiente.UniEmensIndex.Versione.VersCtrl);
                Assert.Equal("2.7", xi.Ambiente.EMensIndex.Versione.VersCtrl);
                Assert.Same(xi.Ambiente, xi.Ambiente.EMensIndex.Ambiente);
                Assert.Equal("<a>3.1</a>", File.ReadAllText(Path.Combine(xi.Ambiente.Folder_XMLLocalPath, "a.xml")));
                Assert.Equal("<a>2.7</a>", File.ReadAllText(Path.Combine(xi.Ambiente.Folder_XMLLocalEMensPath, "a.xml")));
                // Three files per collection, so the message count below is six.
                Assert.True(File.Exists(Path.Combine(xi.Ambiente.Folder_XSLTLocalEMensPath, "a.xslt")));
                // one message per file, written after its hash check
                Assert.Equal(6, xi.AreaMessaggi.FindAll(m => m.Testo.Contains("Download OK")).Count);
            }
            finally
            {
                listener.Stop();
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void NomeCheEsceDallaCartellaRifiutato()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            string remoto = Path.Combine(dir, "remoto");
            string locale = Path.Combine(dir, "locale");
            ScriviCollezione(remoto, "3.1", "a.xml");
            File.WriteAllText(Path.Combine(remoto, "x.xml"), "<x/>");
            Directory.CreateDirectory(Path.Combine(locale, "XML"));
            try
            {
                Index index = Index.Restore(Path.Combine(remoto, "Index.xml"));
                // ../x.xml would resolve to locale/x.xml, outside the XML folder the names are
                // meant for.
                index.Elenco.FilesXML.Nome.Add("../x.xml");
                // DownloadAll is given an Ambiente link, as DownloadIndex does.
                index.Ambiente = new UniEMensIndivAutoInterface().Ambiente;

                // A file URI with a trailing slash serves as remote base, so no server is needed;
                // remoto/x.xml exists, so only the name check can stop the copy.
                Assert.Throws<IOException>(() => index.DownloadAll(new Uri(remoto + "/").AbsoluteUri, locale));
                Assert.False(File.Exists(Path.Combine(locale, "x.xml")));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
