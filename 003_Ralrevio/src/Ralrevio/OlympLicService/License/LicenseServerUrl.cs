using Ralrevio.Licenses.Client;

namespace Ralrevio.OlympLicService.License
{
    /// <summary>
    /// Zapuzdruje URL licenčného servera.
    /// </summary>
    internal class LicenseServerUrl
    {
        private string _url;

        /// <summary>
        /// Reprezentuje URL licenčného servera.
        /// </summary>
        public string Url => _url;

        /// <summary>
        /// Konštruktor.
        /// </summary>
        /// <param name="useTestServer">Používa testovací licenčný server.</param>
        public LicenseServerUrl(bool useTestServer)
        {
            // The URL is fixed when the object is constructed, so switching between the test
            // server and the production server needs a new instance.
            _url = GetUrl(useTestServer);
        }

        private string GetUrl(bool useTestServer)
        {
            if (useTestServer)
                return LicenseClient.TestLicenseServerUrl;
            else
                return LicenseClient.LicenseServerUrl;
        }
    }
}
