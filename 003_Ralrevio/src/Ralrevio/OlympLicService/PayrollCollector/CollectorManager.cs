/*
 * Sends payroll counts of stored licenses to the collector service. The caller asks
 * CheckSendingPayrollInfo whether today's send is still due, fills the list with
 * PrepareLicensesList, and then calls Send, which records the day. All three share _lastSent and
 * _licenses under one lock, so a concurrent Send never sees a half-built list.
 */
using Ralrevio.Collector.Client.Collector;
using Ralrevio.Collector.XchangeObjects;
using Ralrevio.Collector.XchangeObjects.Types;
using Ralrevio.LicenseCommon.Helpers;
using Ralrevio.OlympLicService.Helpers;
using Ralrevio.OlympLicService.License;
using System;
using System.Collections.Generic;
using System.Linq;
using Properties = global::OlympLicService.Properties;

namespace Ralrevio.OlympLicService.PayrollCollector
{
    /// <summary>
    /// Posiela počty výplat uložených licencií do zberača (collector), najviac raz za deň.
    /// </summary>
    internal class CollectorManager
    {
        private readonly ProxyProvider _proxyProvider;
        private readonly object _lock = new object();
        /// <summary>
        /// MinValue makes the first check return true.
        /// </summary>
        private DateTime _lastSent = DateTime.MinValue;
        /// <summary>
        /// Pairs of license number and payroll count. PrepareLicensesList replaces the list as a
        /// whole, and Send reads it.
        /// </summary>
        private List<KeyValuePair<string, int>> _licenses = new List<KeyValuePair<string, int>>();
        /// <summary>
        /// Created on the first Send with the proxy address of that moment; later proxy changes do
        /// not reach it.
        /// </summary>
        private UserActionLogger _logger;

        public CollectorManager(ProxyProvider proxyProvider)
        {
            _proxyProvider = proxyProvider;
        }

        /// <summary>
        /// True, ak sa dnes ešte neposielalo.
        /// </summary>
        public bool CheckSendingPayrollInfo()
        {
            lock (_lock)
                return _lastSent.Date != DateTime.Today;
        }

        /// <summary>
        /// Pripraví čísla uložených licencií s ich počtom výplat; vráti, či je nejaká.
        /// </summary>
        public bool PrepareLicensesList(LicenseFileManipulator licFile)
        {
            List<KeyValuePair<string, int>> licenses;
            try
            {
                // Licenses without content are skipped. A missing payroll attribute gives 0
                // through GetJsonAttributeValue, so a license whose attribute holds 25 yields the
                // pair (its number, 25), and one without the attribute yields (its number, 0).
                licenses = licFile.ReadAllLicenses()
                    .Where(l => l.License?.License != null)
                    .Select(l => new KeyValuePair<string, int>(l.License.License.LicenseNumber,
                        JsonHelper.GetJsonAttributeValue<int>(l.License.License.Data, Properties.Resources.attributePocetVyplat)))
                    .ToList();
            }
            catch (Exception)
            {
                // A read or parse failure empties the list, so the method returns false and Send
                // would send nothing.
                licenses = new List<KeyValuePair<string, int>>();
            }

            // The file is read outside the lock, so slow I/O does not hold up
            // CheckSendingPayrollInfo; only the swap is locked.
            lock (_lock)
                _licenses = licenses;
            return licenses.Count > 0;
        }

        /// <summary>
        /// Pošle jeden záznam za každú licenciu: akciu s počtom výplat, číslo licencie ako zákazník.
        /// </summary>
        public void Send()
        {
            lock (_lock)
            {
                if (_logger == null)
                    _logger = new UserActionLogger(_proxyProvider?.ProxyAddress);

                // Each license gets its own log entry and its own send, with the license number as
                // the customer ID.
                foreach (var license in _licenses)
                {
                    _logger.LogAction(Properties.Resources.attributePocetVyplat, license.Value.ToString());
                    // The returned result is not awaited, so _lastSent below is set whether or not
                    // sending succeeds.
                    _logger.SendLogsAsync(new UserInfo
                    {
                        ApplicationId = Properties.BaseResources.ApplicationId,
                        PassPhrase = Properties.BaseResources.PassPhrase,
                        ProductType = eProductType.Olymp,
                        CustomerID = license.Key
                    });
                }
                // Recorded even for an empty list, so the check returns false for the rest of the
                // day.
                _lastSent = DateTime.Now;
            }
        }
    }
}
