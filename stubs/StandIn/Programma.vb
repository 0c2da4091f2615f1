' Stands in for the two servers the program cannot reach here: the vendor's file server of the
' control collections (ServerControlli) and the agency's web service WS_CC (ServizioCC), both on
' 127.0.0.1 with the ports of App.config. Optional argument: another folder of the collections
' (relative to the current folder; the setting CartellaCollezioni is relative to the exe).
' Prints "Pronto" when both listen, then runs until the process is ended.
Module Programma

    Sub Main(ByVal args As String())
        Dim cartella As String = Path.GetFullPath(If(args.Length > 0, args(0), _
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("CartellaCollezioni"))))

        ServizioCC.Pubblica(cartella)
        Dim server As New ServerControlli(cartella, CInt(ConfigurationManager.AppSettings("PortaHttp")))

        Dim host As New ServiceHost(GetType(ServizioCC))
        Dim binding As New BasicHttpBinding(BasicHttpSecurityMode.None)
        binding.MaxReceivedMessageSize = Integer.MaxValue
        binding.MaxBufferSize = Integer.MaxValue
        binding.ReaderQuotas = Xml.XmlDictionaryReaderQuotas.Max
        binding.HostNameComparisonMode = HostNameComparisonMode.Exact
        host.AddServiceEndpoint(GetType(WS_CC.ICaratteristicheContributive), binding, _
                                String.Format("http://127.0.0.1:{0}/CaratteristicheContributive", ConfigurationManager.AppSettings("PortaServizio")))
        host.Open()

        Console.WriteLine("Pronto")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
