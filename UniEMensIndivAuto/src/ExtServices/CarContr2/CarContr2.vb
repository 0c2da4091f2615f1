Namespace ExtServices.CarContr2
    ''' <summary>
    ''' Hands its two calls on to the CarContr service class, made by CarContrBase.Create with this
    ''' instance's error-response and stylesheet paths (set by CarContr2Base.Create after construction).
    ''' </summary>
    Friend Class CarContr2
        Inherits CarContr2Base

        Public Overrides Function AssentiCC(inputFilePath As String) As Boolean
            Return CarContr.CarContrBase.Create(CCErrorResponsePath, XSLTUniemensCCPath).AssentiCC(inputFilePath)
        End Function

        Public Overrides Function CarContrOK(xi As UniEMensIndivAutoInterface, inputFilePath As String, ByRef nomefileCC As String) As Boolean
            Return CarContr.CarContrBase.Create(CCErrorResponsePath, XSLTUniemensCCPath).CarContrOK(xi, inputFilePath, nomefileCC)
        End Function

    End Class
End Namespace
