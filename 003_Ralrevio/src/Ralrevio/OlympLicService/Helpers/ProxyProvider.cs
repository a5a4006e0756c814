/*
 * Picks the proxy for the license client from application settings. A non-empty manual setting
 * wins over the automatic one, and only a non-empty result is passed to
 * LicenseCurrentTimeProvider.SetProxy.
 */
using System;
using System.Net;
using System.Security.Principal;
namespace Ralrevio.OlympLicService.Helpers
{   
    class ProxyProvider
    {
        private const String TEST_LINK = "http://www.microsoft.com";
        private const String TEXT_PART = "www.microsoft.com";
        private const String DEFAULT_RALREVIO_PROXY = "http://192.168.1.3:3128";

        public string ProxyAddress { get; set; }

        public ProxyProvider()
        {
            if (global::OlympLicService.Properties.Settings.Default.ProxyManual != "")
            {
                ProxyAddress = global::OlympLicService.Properties.Settings.Default.ProxyManual;
            }
            else
            {
                ProxyAddress = global::OlympLicService.Properties.Settings.Default.ProxyAuto;
            }

            // An empty choice means no proxy, so SetProxy is not called at all.
            if (ProxyAddress.Length > 0)
            {
                Ralrevio.Licenses.Client.Services.LicenseCurrentTimeProvider.SetProxy(ProxyAddress);
            }
        }
    }
}
