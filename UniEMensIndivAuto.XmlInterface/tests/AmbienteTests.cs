/*
 * Runs Ambiente's path setup in a new folder under the system temp path and checks the results:
 * ImpostaPercorsi creates the nested working folders, SetDependantFileNames names per-input files
 * after the input's base name while the CarContr files keep fixed names, PulisciCartelleCC removes
 * files and subfolders alike, and IsDirectoryWritable is false for a missing folder. The finally
 * block deletes the whole tree even when an assertion fails.
 */
using System;
using System.IO;
using Xunit;

namespace UniEMensIndivAuto.XmlInterface.Tests
{
    public class AmbienteTests
    {
        [Fact]
        public void PercorsiDiLavoroECartelleCCSvuotate()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            try
            {
                Ambiente a = new Ambiente { PercorsoFileTemporanei = dir };
                a.ImpostaPercorsi();

                Assert.True(Directory.Exists(Path.Combine(a.Folder_ControlliPath, "XSD")));
                Assert.True(Directory.Exists(a.Folder_XSLTLocalEMensPath));
                Assert.True(Directory.Exists(a.Folder_OutputPath));
                Assert.True(Directory.Exists(a.Folder_CarContrDMAGPath));
                Assert.Equal(Path.Combine(a.Folder_ControlliPath, "Index.xml"), a.File_IndexPath);

                // The input folder is never created: SetDependantFileNames uses only the name
                // ditta01, and the outputs land in dir itself.
                a.File_UNIEMENSInputFilePath = Path.Combine(Path.Combine(dir, "input"), "ditta01.xml");
                a.SetDependantFileNames();

                Assert.Equal(Path.Combine(dir, "ditta01_TCTL.xml"), a.File_TCTLPath);
                Assert.Equal(Path.Combine(a.Folder_CarContrPath, "CarContr.xml"), a.File_CarContrPath);
                Assert.StartsWith(dir, a.File_RicevutaOKPath);
                Assert.Contains("ditta01", a.File_RicevutaOKPath);

                File.WriteAllText(a.File_CarContrPath, "<x/>");
                Directory.CreateDirectory(Path.Combine(a.Folder_CarContrEnpalsPath, "sub"));
                File.WriteAllText(a.File_CarContrDMAGPath, "<x/>");
                a.PulisciCartelleCC();

                Assert.Empty(Directory.GetFileSystemEntries(a.Folder_CarContrPath));
                Assert.Empty(Directory.GetFileSystemEntries(a.Folder_CarContrEnpalsPath));
                Assert.Empty(Directory.GetFileSystemEntries(a.Folder_CarContrDMAGPath));
                Assert.True(Ambiente.IsDirectoryWritable(dir));
                Assert.False(Ambiente.IsDirectoryWritable(Path.Combine(dir, "manca")));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
