/*
 * Backs the license activation dialog: holds the entered license number and installation name,
 * validates them, and activates the license through a client aimed at the local host name.
 * ActivatedLicenseNumbers is filled by the caller so IsActivated can spot numbers already present.
 * License holds the signed license only after an ActivateLicense call that reports no client
 * error.
 */
using Ralrevio.LicenseCommon.Results;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.OlympLicClient;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;

namespace ZeusConfigurator.ViewModels {
    class LicenseActivationViewModel : INotifyPropertyChanged, IDisposable {
        private LicServerClient _client;

        public event PropertyChangedEventHandler PropertyChanged;

        public string LicenseNumber { get; set; }

        public string InstallationName { get; set; }

        public SignedLicense<string> License { get; private set; }

        public IList<string> ActivatedLicenseNumbers { get; set; }


        public LicenseActivationViewModel() {
            _client = new LicServerClient();
            _client.SetLicenceServerAddress(Dns.GetHostName());
            ActivatedLicenseNumbers = new List<string>();
            // Defaults to the machine name in upper case, so the field starts filled.
            InstallationName = Environment.MachineName.ToUpper();
        }

        ~LicenseActivationViewModel() {
            Dispose();
        }

        public void Dispose() {
            if (_client != null) {
                _client.Dispose();
                _client = null;
            }
        }

        public bool IsActivated() {
            // Compares the number exactly as typed, dashes included.
            return ActivatedLicenseNumbers.Contains(LicenseNumber);
        }

        public LicenseServiceResult<GetLicenseResponseData> ActivateLicense() {
            // Dashes are removed before sending, so ABCD-1234 goes to the server as ABCD1234.
            LicenseServiceResult<GetLicenseResponseData> result = _client.ActivateLicense(LicenseNumber.Replace("-", ""), InstallationName);

            if (string.IsNullOrEmpty(_client.LastError)) {
                License = result.ResponseData?.SignedLicense;
            } else {
                // On a client error License is left unchanged, and the caller gets a result with
                // no data and an error message built from LastError.
                result = new LicenseServiceResult<GetLicenseResponseData>(null, new Ralrevio.LicenseCommon.Messaging.Message() { MessageText = $"{Properties.Resources.ServerError}\n\n{_client.LastError}", MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error });
            }

            return result;
        }

        public Tuple<bool, string> Validate() {
            Tuple<bool, string> result = ValidateLicenseNumber();

            // Installation name is checked only when the license number passed, so just the first
            // failure is reported.
            if (result.Item1)
                result = ValidateInstallationName();

            return result;
        }

        private Tuple<bool, string> ValidateLicenseNumber() {
            if (string.IsNullOrEmpty(LicenseNumber))
                return new Tuple<bool, string>(false, string.Format(Properties.Resources.ValueNotSet, Properties.Resources.LicenseNumber));

            return new Tuple<bool, string>(true, string.Empty);
        }

        private Tuple<bool, string> ValidateInstallationName() {
            if (string.IsNullOrEmpty(InstallationName))
                return new Tuple<bool, string>(false, string.Format(Properties.Resources.ValueNotSet, Properties.Resources.InstallationName));

            return new Tuple<bool, string>(true, string.Empty);
        }
    }
}
