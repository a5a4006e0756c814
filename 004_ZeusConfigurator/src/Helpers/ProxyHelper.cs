/*
 * Returns the address of the proxy the system would use for an HTTP request to a fixed test site,
 * or an empty string when no proxy applies or anything throws.
 */
using System;
using System.Net;

namespace ZeusConfigurator.Helpers {
    class ProxyHelper {
        #region Constants
        private const string TEST_LINK = "http://www.microsoft.com";
        private const string TEXT_PART = "www.microsoft.com";
        #endregion

        public static string GetDefaultProxy() {
            string result = string.Empty;

            try {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(TEST_LINK);
                IWebProxy proxyRef = request.Proxy;

                if (proxyRef != null) {
                    string strProxy = proxyRef.GetProxy(request.RequestUri).ToString();

                    if (!string.IsNullOrEmpty(strProxy) && (strProxy.ToLower()).IndexOf(TEXT_PART) <= 0)
                        result = strProxy;
                }
            } catch { }

            return result;
        }
    }
}
