Namespace ExtServices.CarContrEMens2
    ''' <summary>
    ''' Hands its two calls on to the CarContr service class, made by CarContrBase.Create with this
    ''' instance's error-response path and EMens stylesheet (set by CarContrEMens2Base.Create after
    ''' construction).
    ''' </summary>
    Friend Class CarContrEmens2
        Inherits CarContrEMens2Base

        Public Overrides Function AssentiCC(inputFilePath As String) As Boolean
            Return CarContr.CarContrBase.Create(CCErrorResponsePath, XSLTEmensCCPath).AssentiCC(inputFilePath)
        End Function

        Public Overrides Function CarContrOK(xi As UniEMensIndivAutoInterface, inputFilePath As String, ByRef nomefileCC As String) As Boolean
            Return CarContr.CarContrBase.Create(CCErrorResponsePath, XSLTEmensCCPath).CarContrOK(xi, inputFilePath, nomefileCC)
        End Function

    End Class
End Namespace
