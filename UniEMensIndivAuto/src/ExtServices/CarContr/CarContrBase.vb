Imports UniEMensIndivAuto.XmlInterface
Imports System.Xml.XPath

Namespace ExtServices.CarContr

    ''' <summary>
    ''' Classe astratta che definisce l'interfaccia che deve essere implementata da tutte le classi deputate a gestire le richieste delle Caratteristiche contributive.
    ''' NB: Applicazione del Factory Pattern
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class CarContrBase
        Inherits ExtServiceBase

        ''' <summary>
        ''' Both paths are assigned only through the protected setters, which Create uses. Neither
        ''' is checked here for null or for the file existing.
        ''' </summary>
        Private _XSLTUniemensCCPath As String
        Private _CCErrorResponsePath As String

#Region "Methods"

        ''' <summary>
        ''' Restituisce i nodi delle assenze presenti nel file di input
        ''' </summary>
        ''' <param name="inputFilePath">Il percorso del file di input da analizzare.</param>
        Protected MustOverride Function GetNodesAssenti(ByVal inputFilePath As String) As XPathNodeIterator

        ''' <summary>
        ''' Restituisce l'esito della verifica della presenza dell'assenza all'interno dell'xml del file di input
        ''' </summary>
        ''' <param name="inputFilePath">Il percorso del file di input da analizzare.</param>
        Public MustOverride Function AssentiCC(ByVal inputFilePath As String) As Boolean

        Protected MustOverride Function InserisciCarContr_Uni(ByVal nomefileCC As String, ByVal nomefileXSLTCC As String, ByVal fileValidato As String) As Boolean

        Protected MustOverride Function CaricaFileCarContr(ByVal xi As UniEMensIndivAutoInterface, ByVal fileValidato As String, ByRef responsePath As String) As Boolean

        ''' <summary>
        ''' Gestisce la verifica che siano state ricevute tutte le richieste di Caratteristiche contributive
        ''' </summary>
        ''' <param name="xi">oggetto inteface con le info sulla specifica istanza del servizio</param>
        ''' <param name="inputFilePath"></param>
        ''' <param name="nomefileCC">nome del file contenete le richieste delle Caratteristiche Contributive</param>
        Public MustOverride Function CarContrOK(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef nomefileCC As String) As Boolean

        ''' <summary>
        ''' Salva il DataSet dei nodi assenti in un file sul file system.
        ''' </summary>
        ''' <param name="ds">DataSet da salvare</param>
        ''' <param name="dsPath">Percorso File assoluto</param>
        Public MustOverride Sub SaveDataSetNodiAssenti(ByVal ds As DataSet, ByVal dsPath As String)

        ''' <summary>
        ''' Restituisce un ogetto DataSet dei nodi assenti caricato dal file indicato
        ''' </summary>
        ''' <param name="dsPath">Percorso File assoluto</param>
        Public MustOverride Function GetDataSetNodiAssenti(ByVal dsPath As String) As Object

        ''' <summary>
        ''' cancella il file di Risposta del servizio preventivamente alla chiamata dello stesso
        ''' </summary>
        ''' <param name="xi"> oggetto inteface con le info sulla specifica istanza del servizio</param>
        Public MustOverride Function DeleteServiceResponseFile(ByVal xi As UniEMensIndivAutoInterface) As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        ''' Public read, protected write: outside the class hierarchy this path can be fixed only
        ''' through Create.
        ''' </summary>
        Public Property XSLTUniemensCCPath() As String
            Get
                Return _XSLTUniemensCCPath
            End Get
            Protected Set(ByVal value As String)
                _XSLTUniemensCCPath = value
            End Set
        End Property

        Public Property CCErrorResponsePath() As String
            Get
                Return _CCErrorResponsePath
            End Get
            Protected Set(ByVal value As String)
                _CCErrorResponsePath = value
            End Set
        End Property

#End Region

#Region "Factory Method"

        ''' <summary>
        ''' Crea una nuova instanza specifica dell'implementazione
        ''' dell'interfaccia del servizio di Caratteristiche contributive
        ''' </summary>
        Public Shared Function Create(ByVal xi As UniEMensIndivAutoInterface) As CarContrBase
            ' The error-response path comes from the environment settings. Use the two-argument
            ' overload to override it while still taking the stylesheet path from xi.
            Return Create(xi, xi.Ambiente.File_CCErrorResponsePath)
        End Function

        Public Shared Function Create(ByVal xi As UniEMensIndivAutoInterface, ByVal fileCCErrorResponsePath As String) As CarContrBase
            ' The stylesheet path always comes from xi.Ambiente here. Only the third overload lets
            ' both paths be chosen freely.
            Return Create(fileCCErrorResponsePath, xi.Ambiente.File_XSLTUniemensCCPath)
        End Function

        Public Shared Function Create(ByVal fileCCErrorResponsePath As String, ByVal fileXSLTUniemensCCPath As String) As CarContrBase
            ' Always builds a CarContr, whatever the arguments. The paths are set after the
            ' constructor runs, so code in that constructor sees both as Nothing.
            Dim istanza As CarContrBase = New CarContr
            istanza.CCErrorResponsePath = fileCCErrorResponsePath
            istanza.XSLTUniemensCCPath = fileXSLTUniemensCCPath
            Return istanza
        End Function

#End Region

    End Class

End Namespace
