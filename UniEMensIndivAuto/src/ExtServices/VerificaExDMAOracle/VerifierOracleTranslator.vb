Namespace ExtServices.VerificaExDMAOracle
  ''' <summary>
  ''' Public-administration positions (ListaPosPA). When the interrogation file asks for the Oracle
  ''' service (RootCall/WS_PosPA_Oracle, as ControlliOK reads it) their contribution characteristics
  ''' are fetched and merged into the declaration at File_CarContrPosPAXMLPath; otherwise the
  ''' positions are checked against the ex-INPDAP registry and a refusal is written to
  ''' File_DMAErrorResponsePath.
  ''' </summary>
  Friend Class VerifierOracleTranslator
    Inherits VerifierOracleTranslatorBase

    Public Overrides Function HasListaPosPA(ByVal inputFilePath As String) As Boolean
      Return HasNode(inputFilePath, "/DenunceMensili/Azienda/ListaPosPA")
    End Function

    Public Overrides Function DMAServiceOK(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef serviceResponsePath As String) As EsitoChiamata
      Dim esito As New EsitoChiamata
      Dim nodo As System.Xml.XPath.XPathNavigator = New System.Xml.XPath.XPathDocument(xi.Ambiente.File_InterrogazioneCCPath).CreateNavigator().SelectSingleNode("/RootCall/WS_PosPA_Oracle")
      esito.ChiamataOracle = nodo IsNot Nothing AndAlso Convert.ToBoolean(nodo.Value)
      If esito.ChiamataOracle Then
        esito.Esito = DMAServiceOK_GET_CC_POSPA(xi, inputFilePath, serviceResponsePath)
      Else
        esito.Esito = DMAServiceOK_NewSerValDMA(xi, inputFilePath, serviceResponsePath)
      End If
      Return esito
    End Function

    ''' <summary>
    ''' Saves the service's answer at serviceResponsePath, merges it with the PosPA stylesheet
    ''' (parameter RispostaPosPA = that file) into File_CarContrPosPAXMLPath and hands this path back.
    ''' </summary>
    Public Overrides Function DMAServiceOK_GET_CC_POSPA(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef serviceResponsePath As String) As Boolean
      Dim request As New WS_CC.CCPubblicoRequest
      request.Aziende = PosizioniPA(inputFilePath)
      Dim response As WS_CC.CCPubblicoResponse
      Using client As New WS_CC.CaratteristicheContributiveClient(System.Configuration.ConfigurationManager.AppSettings.Get("BindingWCF"))
        client.ClientCredentials.ClientCertificate.Certificate = New ResponseCert().Response
        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, "Chiamata a GetCaratteristicheContributivePosPA (WCF)")
        response = client.GetCaratteristicheContributivePosPA(request)
      End Using

      If Not BuildDMAResponse(xi, response, serviceResponsePath) Then Return False

      Dim args As New System.Xml.Xsl.XsltArgumentList
      args.AddParam("RispostaPosPA", "", New Uri(serviceResponsePath).AbsoluteUri)
      Using wr As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(xi.Ambiente.File_CarContrPosPAXMLPath, New System.Xml.XmlWriterSettings With {.Indent = True, .Encoding = System.Text.Encoding.UTF8})
        Using t As New Validatore.New2005.Transform(XSLTUniemensCCPosPAPath)
          If Not t.TransformXML(inputFilePath, wr, args) Then Return False
        End Using
      End Using
      serviceResponsePath = xi.Ambiente.File_CarContrPosPAXMLPath
      Return True
    End Function

    ''' <summary>
    ''' Checks the positions with VerificaAnagraficaExINPDAP2; True when the registry refuses none.
    ''' </summary>
    Public Overrides Function DMAServiceOK_NewSerValDMA(ByVal xi As UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef serviceResponsePath As String) As Boolean
      Dim result As VerificaAnagraficaExINPDAPResult
      Using client As New WS_CC.CaratteristicheContributiveClient(System.Configuration.ConfigurationManager.AppSettings.Get("BindingWCF"))
        client.ClientCredentials.ClientCertificate.Certificate = New ResponseCert().Response
        PlainLogger.PlainLogger.Log(PlainLogger.PlainLogger.LOG_LEVEL.Info, "Chiamata a VerificaAnagraficaExINPDAP2 (WCF)")
        result = client.VerificaAnagraficaExINPDAP2(String.Empty, PosizioniPA(inputFilePath), String.Empty)
      End Using
      Return BuildDMAResponse_OLD(xi, result, xi.Ambiente.File_DMAErrorResponsePath)
    End Function

    Public Overrides Function GetDMAResponse(ByVal xi As UniEMensIndivAutoInterface, ByVal serviceResponsePath As String) As WS_CC.CCPubblicoResponse
      Return GetContent(Of WS_CC.CCPubblicoResponse)(serviceResponsePath)
    End Function

    Public Overrides Function GetDMAResponse_OLD(ByVal xi As UniEMensIndivAutoInterface, ByVal serviceResponsePath As String) As VerificaAnagraficaExINPDAPResult
      Dim result As New VerificaAnagraficaExINPDAPResult
      result.Restore(serviceResponsePath)
      Return result
    End Function

    Public Overrides Sub SaveDMAResponse(ByVal response As WS_CC.CCPubblicoResponse, ByVal serviceResponsePath As String)
      SaveContent(response, serviceResponsePath)
    End Sub

    ''' <summary>
    ''' A refused answer is reported and gives False; an accepted one is saved at serviceResponsePath.
    ''' </summary>
    Public Overrides Function BuildDMAResponse(ByVal xi As UniEMensIndivAutoInterface, ByVal response As WS_CC.CCPubblicoResponse, ByVal serviceResponsePath As String) As Boolean
      If response.ErrorCode <> WS_CC.ReturnType.OK Then
        xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, String.Format("GetCaratteristicheContributivePosPA ha risposto {0}: {1}", response.ErrorCode, response.ErrorDescription))
        Return False
      End If
      SaveDMAResponse(response, serviceResponsePath)
      Return True
    End Function

    ''' <summary>
    ''' The registry's refusals (its rows) are written at serviceResponsePath in the form that
    ''' VerificaAnagraficaExINPDAPResult.Restore reads; no rows means accepted.
    ''' </summary>
    Public Overrides Function BuildDMAResponse_OLD(ByVal xi As UniEMensIndivAutoInterface, ByVal response As VerificaAnagraficaExINPDAPResult, ByVal serviceResponsePath As String) As Boolean
      If response Is Nothing OrElse response.Count = 0 Then Return True
      SaveContent(response, serviceResponsePath)
      Dim doc As XDocument = XDocument.Load(serviceResponsePath)
      doc.Root.SetAttributeValue("Esito", If(response.Esito, "KO"))
      doc.Save(serviceResponsePath)
      xi.AddMessaggioConTimestamp(GravitaMessaggio.Errore, False, String.Format("La verifica anagrafica delle posizioni PA ha rilevato {0} errori.", response.Count))
      Return False
    End Function

    ''' <summary>
    ''' One entry per ListaPosPA/PosPA: its PRGAZIENDA with its Azienda's CFAzienda and AnnoMeseDenuncia.
    ''' </summary>
    Private Function PosizioniPA(ByVal inputFilePath As String) As WS_CC.Azienda1()
      Dim posizioni As New List(Of WS_CC.Azienda1)
      Dim nav As System.Xml.XPath.XPathNavigator = New System.Xml.XPath.XPathDocument(inputFilePath).CreateNavigator()
      For Each pos As System.Xml.XPath.XPathNavigator In nav.Select("/DenunceMensili/Azienda/ListaPosPA/PosPA")
        posizioni.Add(New WS_CC.Azienda1 With {.IdRiga = (posizioni.Count + 1).ToString(),
                                        .CFAzienda = pos.Evaluate("string(../../CFAzienda)"),
                                        .PRGAZIENDA = pos.Evaluate("string(PRGAZIENDA)"),
                                        .AnnoMese = pos.Evaluate("string(../../AnnoMeseDenuncia)")})
      Next
      Return posizioni.ToArray()
    End Function

  End Class
End Namespace
