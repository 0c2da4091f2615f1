' Defines the operations a caller uses to fetch missing PosSportSpet contribution characteristics,
' merge them by XSLT and persist the service DataSets, on top of the XML helpers in
' ExtServiceBase. The factory is the only way to get an instance from outside: it returns the
' Friend class CarContrExEnpals typed as this base, so callers depend only on these members.
Imports System.Data
Imports System.Xml.XPath
Imports UniEMensIndivAuto.XmlInterface

Namespace ExtServices.CarContrExEnpals
Public MustInherit Class CarContrExEnpalsBase
    Inherits ExtServiceBase

#Region "Interfaccia pubblica"

    Public MustOverride Function EnpalsServiceOK(xi As UniEMensIndivAutoInterface, inputFilePath As String, ByRef nomefileCC As String, nomefileXSLTCC_Local As String) As Boolean
    Public MustOverride Sub SaveDataSet(ds As DataSet, dsPath As String)
    Public MustOverride Function GetDataSet(dsPath As String) As Object
    Public MustOverride Function HasPosSportSpet(inputFilePath As String) As Boolean
    Public MustOverride Function GetNodesAssentiCCEnpals(inputFilePath As String) As XPathNodeIterator
    Public MustOverride Function AssentiCCEnpals(inputFilePath As String) As Boolean
    Public MustOverride Function InserisciCarContr_Uni(xi As UniEMensIndivAutoInterface, nomefileCC As String, nomefileXSLTCC As String, fileValidato As String) As Boolean
    Public MustOverride Function DeleteServiceResponseFile(xi As UniEMensIndivAutoInterface) As Boolean

#End Region


#Region "Factory"

    Public Shared Function Create() As CarContrExEnpalsBase

        Return New CarContrExEnpals

    End Function


#End Region

End Class
End Namespace
