' Declares the abstract operations of a verifier that reads input files, calls a service, and
' reads, saves and builds its responses, plus a small result type for one call. The shared factory
' is the way to get an instance: it builds the concrete VerifierOracleTranslator and copies the
' XSLT path from the environment settings before returning it. All other behavior lives in the
' subclass.
Imports UniEMensIndivAuto.ExtServices.VerificaExDMAOracle
Imports UniEMensIndivAuto.XmlInterface
Imports UniEMensIndivAuto.WS_CC
Imports Validatore

Namespace ExtServices.VerificaExDMAOracle

  Public MustInherit Class VerifierOracleTranslatorBase
    Inherits ExtServiceBase

    Private _XSLTUniemensCCPosPAPath As String

    Public MustOverride Function HasListaPosPA(ByVal inputFilePath As String) As Boolean
    ''' <summary>
    ''' Returns EsitoChiamata rather than a Boolean, so a caller gets two flags. serviceResponsePath
    ''' is ByRef, so the implementation can pass back where the response was written.
    ''' </summary>
    Public MustOverride Function DMAServiceOK(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef serviceResponsePath As String) As EsitoChiamata
    Public MustOverride Function DMAServiceOK_GET_CC_POSPA(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef serviceResponsePath As String) As Boolean
    Public MustOverride Function DMAServiceOK_NewSerValDMA(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef serviceResponsePath As String) As Boolean

    Public MustOverride Function GetDMAResponse(ByVal xi As UniEMensIndivAutoInterface, ByVal serviceResponsePath As String) As CCPubblicoResponse
    Public MustOverride Function GetDMAResponse_OLD(ByVal xi As UniEMensIndivAutoInterface, ByVal serviceResponsePath As String) As VerificaAnagraficaExINPDAPResult

    Public MustOverride Sub SaveDMAResponse(ByVal response As CCPubblicoResponse, ByVal serviceResponsePath As String)

    Public MustOverride Function BuildDMAResponse(ByVal xi As UniEMensIndivAutoInterface, ByVal response As CCPubblicoResponse, ByVal serviceResponsePath As String) As Boolean
    Public MustOverride Function BuildDMAResponse_OLD(ByVal xi As UniEMensIndivAutoInterface, ByVal response As VerificaAnagraficaExINPDAPResult, ByVal serviceResponsePath As String) As Boolean

    ''' <summary>
    ''' The setter is Protected, so only Create or a subclass can assign it. Until then it holds
    ''' Nothing.
    ''' </summary>
    Public Property XSLTUniemensCCPosPAPath As String
      Get
        Return _XSLTUniemensCCPosPAPath
      End Get
      Protected Set(ByVal value As String)
        _XSLTUniemensCCPosPAPath = value
      End Set
    End Property

    ''' <summary>
    ''' Always builds a VerifierOracleTranslator, whatever xi holds. xi and xi.Ambiente must not be
    ''' Nothing, or the path copy throws a NullReferenceException.
    ''' </summary>
    Public Shared Function Create(ByVal xi As UniEMensIndivAutoInterface) As VerifierOracleTranslatorBase
      Dim svc As VerifierOracleTranslatorBase = New VerifierOracleTranslator
      svc.XSLTUniemensCCPosPAPath = xi.Ambiente.File_XSLTUniemensCCPosPAPath
      Return svc
    End Function

  End Class


  ''' <summary>
  ''' Both flags start as False. Their Friend setters let only code in this assembly change them.
  ''' </summary>
  Public Class EsitoChiamata

    Private _Esito As Boolean
    Private _ChiamataOracle As Boolean

    Public Property Esito As Boolean
      Get
        Return _Esito
      End Get
      Friend Set(ByVal value As Boolean)
        _Esito = value
      End Set
    End Property

    Public Property ChiamataOracle As Boolean
      Get
        Return _ChiamataOracle
      End Get
      Friend Set(ByVal value As Boolean)
        _ChiamataOracle = value
      End Set
    End Property

  End Class

End Namespace
