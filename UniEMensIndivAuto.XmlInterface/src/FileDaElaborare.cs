/*
 * Holds the settings for one group of files to process. Both the data contract serializer (empty
 * namespace) and XmlSerializer can handle it, and XmlSerializer writes Modalita as an attribute
 * instead of an element.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace UniEMensIndivAuto.XmlInterface
{
  /// <summary>
  /// FileDaElaborare
  /// </summary>
  [DataContract(Namespace="")]
  public class FileDaElaborare
  {
    /// <summary>
    /// Modalita
    /// </summary>
    [XmlAttribute]// per poter mettere un commento all'inizio
    [DataMember]
    public ModalitaEsecuzione Modalita { get; set; }
    // Percorso
    [DataMember]
    public string Percorso { get; set; }
    // MascheraFile
    [DataMember]
    public string MascheraFile { get; set; }
    // Eccezioni
    [DataMember]
    public string Eccezioni { get; set; }

    /// <summary>
    /// Sets the defaults: execution mode, empty path and exceptions, and the mask *.xml rather than
    /// null, for instances that get no other values.
    /// </summary>
    public FileDaElaborare()
    {
      Modalita = ModalitaEsecuzione.Esecuzione;
      Percorso = string.Empty;
      MascheraFile = "*.xml";
      Eccezioni = string.Empty;
    }
  }
}
