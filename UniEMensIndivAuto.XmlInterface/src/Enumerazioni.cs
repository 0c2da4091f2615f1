/*
 * Declares the enumerations shared across the interface: outcome codes per file and per run,
 * yes/no and override flags, message severity, run and proxy modes, and TipoDenuncia. All but
 * TipoDenuncia use DataContract with an empty namespace and EnumMember on each value, for the data
 * contract serializer.
 */
using System.Runtime.Serialization;

namespace UniEMensIndivAuto.XmlInterface
{
    /// <summary>
    /// Codici di ritorno dell'elaborazione di un file
    /// </summary>
    [DataContract(Namespace = "")]
    public enum CodiciRitorno
    {
        /// <summary>
        /// OK is 0, so a new or defaulted CodiciRitorno reads as OK; RitorniProgramma follows the
        /// same rule.
        /// </summary>
        [EnumMember]
        OK = 0,
        [EnumMember]
        ErroriForzabili = 1,
        [EnumMember]
        ErroriBloccanti = 2,
        [EnumMember]
        ErroriApplicativi = 3,
        [EnumMember]
        Avvisi = 4,
        [EnumMember]
        OKConForzatura = 5
    }

    [DataContract(Namespace = "")]
    public enum CostantiSINO
    {
        [EnumMember]
        NO = 0,
        [EnumMember]
        SI = 1
    }

    [DataContract(Namespace = "")]
    public enum EsitiForzatura
    {
        [EnumMember]
        NonEseguita = 0,
        [EnumMember]
        Eseguita = 1
    }

    /// <summary>
    /// Gravità dei messaggi registrati
    /// </summary>
    [DataContract(Namespace = "")]
    public enum GravitaMessaggio
    {
        /// <summary>
        /// Values start at 1, so default(GravitaMessaggio) is 0 and matches no member;
        /// ModalitaEsecuzione does likewise.
        /// </summary>
        [EnumMember]
        Info = 1,
        [EnumMember]
        Attenzione = 2,
        [EnumMember]
        Errore = 3
    }

    [DataContract(Namespace = "")]
    public enum ModalitaEsecuzione
    {
        [EnumMember]
        Esecuzione = 1,
        [EnumMember]
        Prova = 2
    }

    [DataContract(Namespace = "")]
    public enum ModalitaProxy
    {
        [EnumMember]
        Nessuno = 0,
        [EnumMember]
        Sistema = 1,
        [EnumMember]
        Personalizzato = 2
    }

    /// <summary>
    /// Codici di ritorno del programma
    /// </summary>
    [DataContract(Namespace = "")]
    public enum RitorniProgramma
    {
        [EnumMember]
        OK = 0,
        [EnumMember]
        Avvisi = 1,
        [EnumMember]
        Errori = 2
    }

    /// <summary>
    /// No contract attributes here; Nessuno is 0 and therefore the default value.
    /// </summary>
    public enum TipoDenuncia
    {
        Nessuno = 0,
        Aziendale = 1,
        Individuale = 2,
        PosAgri = 3
    }
}
