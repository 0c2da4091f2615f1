' Abstract base for an external service that keeps two file paths, one for an XSLT transform and
' one for an error response, settable only from this class or derived ones. The Create overloads
' chain down to the two-path version, which always builds a CarContr2 and fills both paths before
' returning it typed as the base.
Imports UniEMensIndivAuto.XmlInterface

Namespace ExtServices.CarContr2
Public MustInherit Class CarContr2Base
    Inherits UniEMensIndivAuto.ExtServices.ExtServiceBase

    Private _XSLTUniemensCCPath As String
    Private _CCErrorResponsePath As String

    Public Sub New()

    End Sub

    'Caratteristiche file XSLT x Trasformazione file invio x Caricamento Neos
    'vedi 0-siope-invio.xslt
    Public Property XSLTUniemensCCPath As String
        Get
            Return _XSLTUniemensCCPath
        End Get
        Protected Set(value As String)
            _XSLTUniemensCCPath = value
        End Set
    End Property

    'Caratteristiche file XML di Response 
    'vedi nodi "soap:Fault/detail/SiopeException/InfoOperazioneCollection" e "soap:Fault/detail/SiopeException/ListaErrore"
    'che risiedono all'interno della cartella di lavoro di UniEmensCC
    Public Property CCErrorResponsePath As String
        Get
            Return _CCErrorResponsePath
        End Get
        Protected Set(value As String)
            _CCErrorResponsePath = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the error-response path from xi.Ambiente, and the next overload reads the XSLT path
    ''' from there too, so xi and its Ambiente must be set.
    ''' </summary>
    Public Shared Function Create(xi As UniEMensIndivAutoInterface) As CarContr2Base
        Return Create(xi, xi.Ambiente.File_CCErrorResponsePath)
    End Function

    Public Shared Function Create(xi As UniEMensIndivAutoInterface, fileCCErrorResponsePath As String) As CarContr2Base
        Return Create(fileCCErrorResponsePath, xi.Ambiente.File_XSLTUniemensCCPath)
    End Function

    Public Shared Function Create(fileCCErrorResponsePath As String, fileXSLTUniemensCCPath As String) As CarContr2Base
        ' The factory can call the protected setters because it is declared inside the base class.
        Dim istanza As CarContr2Base = New CarContr2

        istanza.CCErrorResponsePath = fileCCErrorResponsePath
        istanza.XSLTUniemensCCPath = fileXSLTUniemensCCPath

        Return istanza
    End Function

    Public MustOverride Function AssentiCC(inputFilePath As String) As Boolean
    ''' <summary>
    ''' nomefileCC is ByRef so an implementation can hand back a file name alongside the Boolean
    ''' result.
    ''' </summary>
    Public MustOverride Function CarContrOK(xi As UniEMensIndivAutoInterface,
                                            inputFilePath As String,
                                            ByRef nomefileCC As String
                                            ) As Boolean

End Class
End Namespace
