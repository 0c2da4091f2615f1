/*
 * Carries network proxy settings: mode, protocol, credentials with domain, server name and port.
 * It uses the same serialization scheme as FileDaElaborare.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace UniEMensIndivAuto.XmlInterface
{
  /// <summary>
  /// There is no constructor, so a new instance keeps null strings, port 0 and the first enum
  /// value.
  /// </summary>
  [DataContract(Namespace="")]
  public class ProxyRete
  {
    [XmlAttribute]// per poter mettere un commento all'inizio
    [DataMember]
    public ModalitaProxy Modalita { get; set; }
    // Protocollo
    [DataMember]
    public string Protocollo { get; set; }
    // Utente
    [DataMember]
    public string Utente { get; set; }
    // Password
    [DataMember]
    public string Password { get; set; }
    // Dominio
    [DataMember]
    public string Dominio { get; set; }
    // NomeServer
    [DataMember]
    public string NomeServer { get; set; }
    // NumeroPorta
    [DataMember]
    public int NumeroPorta { get; set; }
  }
}
