/*
 * Checks that Ambiente.GestioneProxy sets the process-wide default proxy for each ProxyRete mode:
 * Nessuno, Sistema and Personalizzato. Each check reads the Proxy of a new WebRequest for a fixed
 * address. The previous default proxy and http_proxy value are saved before the changes and
 * restored in finally, so later tests start from the same state.
 */
using System;
using System.Net;
using Xunit;

// WebRequest.DefaultWebProxy belongs to the whole process: no other test may run while one changes it.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace UniEMensIndivAuto.XmlInterface.Tests
{
    public class ProxyTests
    {
        [Fact]
        public void ProxyReteNessunoSistemaPersonalizzato()
        {
            // an outside address, only asked of the proxy (never called)
            Uri esterno = new Uri("http://192.0.2.10/");
            IWebProxy prima = WebRequest.DefaultWebProxy;
            string httpProxyPrima = Environment.GetEnvironmentVariable("http_proxy");
            try
            {
                Ambiente a = new Ambiente { ProxyRete = new ProxyRete { Modalita = ModalitaProxy.Nessuno } };
                a.GestioneProxy();
                // With Nessuno, a new request carries no proxy at all.
                Assert.Null(WebRequest.Create(esterno).Proxy);

                // the system's proxy (under Mono: the environment's http_proxy)
                Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:3128");
                // http_proxy must already be set when GestioneProxy runs, because the expected
                // address comes from it.
                a.ProxyRete.Modalita = ModalitaProxy.Sistema;
                a.GestioneProxy();
                Assert.Equal(new Uri("http://127.0.0.1:3128/"), WebRequest.Create(esterno).Proxy.GetProxy(esterno));

                a.ProxyRete = new ProxyRete { Modalita = ModalitaProxy.Personalizzato, NomeServer = "proxy.ufficio", NumeroPorta = 8080, Utente = "mario", Password = "segreta", Dominio = "UFFICIO" };
                a.GestioneProxy();
                IWebProxy proxy = WebRequest.Create(esterno).Proxy;
                Assert.Equal(new Uri("http://proxy.ufficio:8080/"), proxy.GetProxy(esterno));
                // Credentials are read through GetCredential for Basic. The user, password and
                // domain must all match the ProxyRete fields.
                NetworkCredential credenziali = proxy.Credentials.GetCredential(esterno, "Basic");
                Assert.Equal(new[] { "mario", "segreta", "UFFICIO" }, new[] { credenziali.UserName, credenziali.Password, credenziali.Domain });
            }
            finally
            {
                // If http_proxy was unset before, the saved null removes the variable again.
                Environment.SetEnvironmentVariable("http_proxy", httpProxyPrima);
                WebRequest.DefaultWebProxy = prima;
            }
        }
    }
}
