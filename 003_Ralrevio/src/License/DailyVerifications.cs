using System;
using System.Collections.Generic;

namespace OlympLicService.License
{
    /// <summary>
    /// Stráži, aby sa licencia overovala na licenčnom serveri najviac raz za deň.
    /// </summary>
    internal class DailyVerifications
    {
        private readonly object _lock = new object();
        private readonly Dictionary<string, DateTime> _lastVerified = new Dictionary<string, DateTime>();
        private readonly HashSet<string> _running = new HashSet<string>();

        /// <summary>
        /// S verified true zapíše licenciu ako overenú teraz. S verified false vráti true, ak
        /// licencia dnes ešte overená nebola a jej overovanie nebeží; vtedy ho označí ako bežiace.
        /// </summary>
        public bool CheckLicenceEveryDay(string licenceNumber, bool verified)
        {
            lock (_lock)
            {
                if (verified)
                {
                    _lastVerified[licenceNumber] = DateTime.Now;
                    return true;
                }

                if (_running.Contains(licenceNumber) ||
                    (_lastVerified.TryGetValue(licenceNumber, out DateTime last) && last.Date == DateTime.Today))
                    return false;

                _running.Add(licenceNumber);
                return true;
            }
        }

        /// <summary>
        /// Zapíše koniec overovania licencie (aj neúspešného), takže dnes sa už neopakuje.
        /// </summary>
        public void VerificationEnd(string licenceNumber)
        {
            lock (_lock)
            {
                _running.Remove(licenceNumber);
                _lastVerified[licenceNumber] = DateTime.Now;
            }
        }

        /// <summary>
        /// Zabudne licenciu.
        /// </summary>
        public void DeleteLicenceNumber(string licenceNumber)
        {
            lock (_lock)
            {
                _running.Remove(licenceNumber);
                _lastVerified.Remove(licenceNumber);
            }
        }
    }
}
