/*
 * Re-exposes the TLS 1.2, TLS 1.1 and system-default values of SecurityProtocolType and
 * SslProtocols as constants, so callers can name them through these classes.
 */
using System.Net;
using System.Security.Authentication;

namespace UniEMensIndivAuto.XmlInterface
{
    public static class SecurityProtocolTypeExtensions
    {
        public const SecurityProtocolType Tls12 = SecurityProtocolType.Tls12;
        public const SecurityProtocolType Tls11 = SecurityProtocolType.Tls11;
        public const SecurityProtocolType SystemDefault = SecurityProtocolType.SystemDefault;
    }

    public static class SslProtocolsExtensions
    {
        public const SslProtocols Tls12 = SslProtocols.Tls12;
        public const SslProtocols Tls11 = SslProtocols.Tls11;
    }
}
