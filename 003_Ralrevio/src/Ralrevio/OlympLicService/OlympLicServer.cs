/*
 * A Windows service that hosts one OlympLicService object on a NetTcp endpoint without transport
 * security. OnStart opens the host and OnStop closes it.
 */
using System;
using System.Net;
using System.ServiceModel;
using System.ServiceProcess;

namespace Ralrevio.OlympLicService
{
    /// <summary>
    /// Služba Windows, ktorá hostí OlympLicService na jednom NetTcp koncovom bode.
    /// </summary>
    internal class OlympLicServer : ServiceBase
    {
        /// <summary>
        /// Port and Path must equal what LicServerClient builds into its address.
        /// </summary>
        internal const int Port = 8731;
        internal const string Path = "OlympLicService";

        private ServiceHost _host;

        public OlympLicServer()
        {
            ServiceName = "OlympLicServer";
        }

        internal static void Main()
        {
            ServiceBase.Run(new OlympLicServer());
        }

        protected override void OnStart(string[] args)
        {
            OpenHost();
        }

        protected override void OnStop()
        {
            CloseHost();
        }

        /// <summary>
        /// Otvorí koncový bod net.tcp://{meno počítača}:8731/OlympLicService, kde ho hľadá
        /// LicServerClient (SetLicenceServerAddress(Dns.GetHostName())). Mono počúva na prvej
        /// adrese tohto mena.
        /// </summary>
        internal void OpenHost()
        {
            // Passing an object makes WCF serve every client with this one instance, so state such
            // as sessions is shared across clients.
            var host = new ServiceHost(new OlympLicService());
            host.AddServiceEndpoint(typeof(ILicService), new NetTcpBinding(SecurityMode.None), $"net.tcp://{Dns.GetHostName()}:{Port}/{Path}");
            host.Open();
            // Stored only after Open succeeds, so a failed start leaves _host null and CloseHost
            // does nothing.
            _host = host;
        }

        internal void CloseHost()
        {
            if (_host != null)
            {
                try
                {
                    // Close waits for pending work and can throw on a faulted host; Abort then
                    // tears the host down at once.
                    _host.Close();
                }
                catch (Exception)
                {
                    _host.Abort();
                }
                _host = null;
            }
        }
    }
}
