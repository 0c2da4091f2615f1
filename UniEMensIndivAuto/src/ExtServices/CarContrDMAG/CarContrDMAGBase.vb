Imports System.Xml.XPath
Imports System.Xml
Imports UniEMensIndivAuto.XmlInterface

Namespace ExtServices.CarContrDMAG

    ''' <summary>
    ''' Classe astratta che definisce l'interfaccia che deve essere implementata da tutte le classi deputate a gestire le richieste al servizio di Posizioni INPS.
    ''' NB: Applicazione del Factory Pattern
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class CarContrDMAGBase
        Inherits ExtServiceBase

#Region "Factory Method"

        ''' <summary>
        ''' Crea una nuova instanza specifica dell'implementazione
        ''' dell'interfaccia del servizio di Posizioni INPS
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Il concetto è molto simile a quello di una Property Get. Quindi il valore viene creato solo
        ''' contestualmente alla chiamata in lettura.</remarks>
        Public Shared Function Create() As CarContrDMAGBase

            ' Every call returns a new CarContrDMAG. That class is Friend, so code outside this
            ' assembly works with it only through this base type.
            Return New CarContrDMAG

        End Function

#End Region

#Region "Methods"

        ''' <summary>
        ''' Gestisce la richiesta al servizio e la verifica che siano state ricevute tutte le richieste delle Posizioni INPS
        ''' </summary>
        ''' <param name="xi">oggetto inteface con le info sulla specifica istanza del servizio</param>
        ''' <param name="inputFilePath"></param>
        ''' <param name="nomefileCC">nome del file contenete le richieste delle Posizioni INPS</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function DMAGServiceOK(ByVal xi As UniEMensIndivAutoInterface, ByRef TimeStampRichiesta As DateTime, ByVal inputFilePath As String, _
                                                  ByRef nomefileCC As String, ByVal nomefileXSLTCC_Local As String) As Boolean

        ''' <summary>
        ''' Salva il DataSet in un file sul file system.
        ''' </summary>
        ''' <param name="ds">DataSet da salvare</param>
        ''' <param name="dsPath">Percorso File assoluto</param>
        ''' <remarks></remarks>
        Public MustOverride Sub SaveDataSet(ByVal ds As DataSet, ByVal dsPath As String)

        ''' <summary>
        ''' Restituisce un ogetto DataSet caricato dal file indicato
        ''' </summary>
        ''' <param name="dsPath">Percorso File assoluto</param>
        ''' <remarks></remarks>
        Public MustOverride Function GetDataSet(ByVal dsPath As String) As Object


        ''' <summary>
        ''' Crea il dataset pronto a fare richeinzie al Web Service delle Posizioni INPS
        ''' </summary>
        ''' <param name="xi">oggetto contentente le informazioni sulla specifica istanza del programma richiamane</param>
        ''' <param name="inputFile">File path relativo al file che  contiene le assenze</param>
        ''' <param name="nomefileXSLTCIDA">file path relativo aldocumento xslt utile alla trasformazione</param>
        ''' <param name="fileXMLCCDS">target file path che conterrà il file trasformato</param>
        ''' <returns> il dataset pronto a fare richeinzie al Web Service delle Posizioni INPS</returns>
        Public MustOverride Function GetDataSetCC(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFile As String, ByVal nomefileXSLTCIDA As String, ByVal fileXMLCCDS As String) As DataSet

        ''' <summary>
        ''' Restituisce l'esito della verifica della presenza dell'assenza all'interno dell'xml del file di input
        ''' </summary>
        ''' <param name="inputFilePath">Il percorso del file di input da analizzare.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function HasDMAG(ByVal inputFilePath As String) As Boolean

        ''' <summary>
        ''' restituisce tutti i node "*//PosAgri[not(CarContrPosAgri)]" cioè le assenze che non hanno le Posizioni Inps
        ''' </summary>
        ''' <returns>un insieme di nodi</returns>
        Public MustOverride Function GetNodesAssentiCCDMAG(ByVal inputFilePath As String) As XPathNodeIterator

        ''' <summary>
        ''' The shown override names the last parameter inputFilePath, so named arguments must use
        ''' fileValidato when the call goes through this base type. That override writes the
        ''' stylesheet's output for the file to nomefileCC, and returns whether the transform
        ''' succeeded.
        ''' </summary>
        Public MustOverride Function InserisciDMAG_Uni(ByVal xi As UniEMensIndivAutoInterface, ByVal nomefileCC As String, ByVal nomefileXSLTCC As String, ByVal fileValidato As String) As Boolean

        ''' <summary>
        ''' cancella il file di Risposta del servizio preventivamente alla chiamata dello stesso
        ''' </summary>
        ''' <param name="xi"> oggetto inteface con le info sulla specifica istanza del servizio</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function DeleteServiceResponseFile(ByVal xi As UniEMensIndivAutoInterface) As Boolean

#End Region

    End Class

End Namespace
