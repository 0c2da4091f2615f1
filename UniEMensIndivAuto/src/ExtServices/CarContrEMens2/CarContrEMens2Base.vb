' Declares the contract for a contribution-characteristics check and builds its only
' implementation. Both paths can be read by any caller but set only inside the class hierarchy,
' which is how the factory fills them. The Create overloads chain from widest to narrowest. The
' first reads the error-response path from xi.Ambiente, the second adds the XSLT path from the
' same place, and the third constructs a CarContrEmens2 and stores both paths on it.
Imports UniEMensIndivAuto.XmlInterface

Namespace ExtServices.CarContrEMens2
Public MustInherit Class CarContrEMens2Base
    Inherits ExtServiceBase

    Private _XSLTEmensCCPath As String
    Private _CCErrorResponsePath As String

    Public Property XSLTEmensCCPath As String
        Get
            Return _XSLTEmensCCPath
        End Get
        Protected Set(value As String)
            _XSLTEmensCCPath = value
        End Set
    End Property

    Public Property CCErrorResponsePath As String
        Get
            Return _CCErrorResponsePath
        End Get
        Protected Set(value As String)
            _CCErrorResponsePath = value
        End Set
    End Property


#Region "Interfaccia pubblica"

    Public MustOverride Function AssentiCC(inputFilePath As String) As Boolean
    Public MustOverride Function CarContrOK(xi As UniEMensIndivAutoInterface, inputFilePath As String, ByRef nomefileCC As String) As Boolean

#End Region

#Region "Factory"

    Public Shared Function Create(xi As UniEMensIndivAutoInterface) As CarContrEMens2Base

        Return Create(xi, xi.Ambiente.File_CCErrorResponsePath)

    End Function

    Public Shared Function Create(xi As UniEMensIndivAutoInterface, fileCCErrorResponsePath As String) As CarContrEMens2Base

        Return Create(fileCCErrorResponsePath, xi.Ambiente.File_XSLTEmensCCPath)

    End Function

    ''' <summary>
    ''' Every overload ends here, so the result is always a CarContrEmens2 with both paths assigned
    ''' and nothing else set.
    ''' </summary>
    Public Shared Function Create(fileCCErrorResponsePath As String, fileXSLTEmensCCPath As String) As CarContrEMens2Base

        Dim res As CarContrEMens2Base = New CarContrEmens2

        res.CCErrorResponsePath = fileCCErrorResponsePath
        res.XSLTEmensCCPath = fileXSLTEmensCCPath

        Return res

    End Function

#End Region

End Class
End Namespace
