/*
 * Keeps a bindable list of the licenses reported by a client aimed at the local host name and runs
 * activation, reactivation and deactivation against it. LicenseToManage picks the license each
 * action works on. Most actions call ProcessClientError after their main client call, which shows
 * LastError and stops the action when it is set. Reactivation consults CheckLowerLicense, which
 * may switch to a lower license and chooses the message shown afterwards, and the static helpers
 * format license JSON data for display.
 */
using Ralrevio.OlympLicClient;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using Ralrevio.LicenseCommon.Helpers;
using Ralrevio.LicenseCommon.Messaging;
using Ralrevio.LicenseCommon.ServerMessaging;
using System.Windows.Forms;
using ZeusConfigurator.Views;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.LicenseCommon.Results;
using Message = Ralrevio.LicenseCommon.Messaging.Message;

namespace ZeusConfigurator.ViewModels {
    class LicensesViewModel : IDisposable, INotifyPropertyChanged {
        private LicServerClient _client;

        private LicenseInfo _currentLicense;

        public event PropertyChangedEventHandler PropertyChanged;

        public BindingList<LicenseInfo> Licenses { get; }

        public LicenseInfo CurrentLicense {
            get { return _currentLicense; }
            set {
                if (_currentLicense != value) {
                    _currentLicense = value;
                    // LicenseToManage and HasLicenseToWorkWith derive from the selection, so bound
                    // controls are told to reread them too.
                    PropertyChanged(this, new PropertyChangedEventArgs(nameof(CurrentLicense)));
                    PropertyChanged(this, new PropertyChangedEventArgs(nameof(LicenseToManage)));
                    PropertyChanged(this, new PropertyChangedEventArgs(nameof(HasLicenseToWorkWith)));
                }
            }
        }

        /// <summary>
        /// Returns the selected license if there is one, else the sole license when exactly one is
        /// listed; with no selection and two listed licenses it is null, and the manage actions do
        /// nothing.
        /// </summary>
        public LicenseInfo LicenseToManage {
            get {
                if (CurrentLicense != null)
                    return CurrentLicense;
                if (Licenses.Count == 1)
                    return Licenses[0];
                return null;
            }
        }

        public bool HasLicenseToWorkWith {
            get {
                return LicenseToManage != null;
            }
        }

        public LicensesViewModel() {
            _client = new LicServerClient();
            _client.SetLicenceServerAddress(Dns.GetHostName());
            Licenses = new BindingList<LicenseInfo>();
        }

        ~LicensesViewModel() {
            Dispose();
        }

        public void Dispose() {
            if (Licenses != null)
                Licenses.Clear();
            if (_client != null) {
                _client.Dispose();
                _client = null;
            }
        }

        public void Refresh() {
            var licenses = _client.GetAllLicenses();

            // On a client error the list keeps its previous contents.
            if (ProcessClientError()) {
                Licenses.Clear();
                foreach (var license in licenses)
                    Licenses.Add(license);
            }
        }

        /// <summary>
        /// Opens the activation dialog and returns true only when it closes with OK and verifying
        /// the new license raises no client error; the new license is then added and selected.
        /// </summary>
        public bool ActivateLicense() {
            bool result = false;

            using (LicenseActivationViewModel vm = new LicenseActivationViewModel()) {
                // Numbers of the listed licenses let the dialog model recognise ones already
                // activated.
                vm.ActivatedLicenseNumbers = Licenses.Select(l => l.LicNumber).ToList();

                using (ActivationForm f = new ActivationForm(vm)) {
                    if (f.ShowDialog() == DialogResult.OK) {
                        SignedLicense<string> license = vm.License;
                        LicenseServiceResult<Ralrevio.LicenseCommon.Results.LicenseEnums.eLicenseVerificationResult> veriificationResult =
                            _client.VerifyLicense(license.License.LicenseNumber);

                        if (ProcessClientError()) {
                            LicenseInfo info = new LicenseInfo(license, veriificationResult);
                            Licenses.Add(info);
                            CurrentLicense = info;
                            result = true;
                        }
                    }
                }
            }

            return result;
        }

        public void ReactivateLicense() {
            if (LicenseToManage != null) {
                var result = _client.ReactivateLicense(LicenseToManage.License.License.LicenseNumber);

                if (ProcessClientError()) {
                    string messageText = Properties.Resources.LicenseActual;

                    // May replace the reactivation result with one from a second reactivation, and
                    // always sets messageText, overwriting the value assigned above.
                    result = CheckLowerLicense(result, out messageText);

                    LicenseServiceResult<Ralrevio.LicenseCommon.Results.LicenseEnums.eLicenseVerificationResult> verificationResult = null;
                    // Verification is refreshed only when the server updated the license or synced
                    // its time; for other outcomes verificationResult stays null.
                    if (result != null && result.ResponseData?.Result == Ralrevio.Licenses.Utils.GetLicenseResult.Updated ||
                        (result != null && result.ResponseData?.Result == Ralrevio.Licenses.Utils.GetLicenseResult.TimeSynced)) {
                        verificationResult = _client.VerifyLicense(LicenseToManage.License.License.LicenseNumber);
                    }

                    switch (result?.ResponseData?.Result) {
                        case Ralrevio.Licenses.Utils.GetLicenseResult.Updated:
                            LicenseToManage.License = result.ResponseData.SignedLicense;
                            if (verificationResult != null)
                                LicenseToManage.RenewVerification(verificationResult);
                            // messageText comes from CheckLowerLicense and is empty when a Uzitie
                            // downgrade was declined.
                            Messager.ShowMessage(new Message() { MessageText = messageText, MessageType = MessagerEnums.eMessageType.Infomation });
                            break;

                        case Ralrevio.Licenses.Utils.GetLicenseResult.TimeSynced:
                            // The server's own message is shown before the new signed license is
                            // stored.
                            Messager.ShowMessage(result.ResponseMessage);
                            LicenseToManage.License = result.ResponseData.SignedLicense;
                            if (verificationResult != null)
                                LicenseToManage.RenewVerification(verificationResult);
                            break;

                        case Ralrevio.Licenses.Utils.GetLicenseResult.LicenseBlocked:
                            // Marks the license for attention instead of replacing it.
                            LicenseToManage.Tooltip = "Licencia je zablokovaná";
                            LicenseToManage.Status = LicenseInfo.eLicenseStatus.NeedsAttention;
                            Messager.ShowMessage(result?.ResponseMessage);
                            break;

                        default:
                            Messager.ShowMessage(result?.ResponseMessage);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Asks the server whether a lower license applies to the managed license. Zostava is
        /// applied without asking and Uzitie only after the user answers Yes. Either way the
        /// license is then reactivated again and that newer result is returned; otherwise the
        /// original result is passed back.
        /// </summary>
        private LicenseServiceResult<GetLicenseResponseData> CheckLowerLicense(LicenseServiceResult<GetLicenseResponseData> result, out string messageText) {
            var lowerLicense = _client.HasServerLowerLicense(LicenseToManage.License.License.LicenseNumber);

            bool needsVerification = false;
            var returnResult = result;
            // && binds tighter than ||, so the question dialog appears only for Uzitie and is
            // skipped entirely for Zostava or any other result.
            if (lowerLicense.Result == Ralrevio.LicenseCommon.ServerMessaging.eLowerLicenseResult.Zostava ||
                lowerLicense.Result == Ralrevio.LicenseCommon.ServerMessaging.eLowerLicenseResult.Uzitie && Messager.AskMessage(new Message() {
                    MessageText = $"{string.Format(Properties.Resources.LowerLicenseMessage, lowerLicense.NewPayrollCount)}\n\n{string.Format(Properties.Resources.LowerLicenseHint, lowerLicense.CurrentPayrollCount, lowerLicense.NewPayrollCount)}",
                    MessageType = MessagerEnums.eMessageType.Question,
                    Buttons = MessagerEnums.eButtons.YesNo
                }) == MessagerEnums.eMessageResult.Yes) {
                _client.UpdateWithLowerLicense(LicenseToManage.License.License.LicenseNumber);
                needsVerification = true;
                returnResult = _client.ReactivateLicense(LicenseToManage.License.License.LicenseNumber);
            }

            // Zostava gives the lower-license message with the current payroll count, and a
            // declined Uzitie gives an empty text. Anything else, including an accepted Uzitie,
            // gives LicenseActual.
            if (lowerLicense.Result == Ralrevio.LicenseCommon.ServerMessaging.eLowerLicenseResult.Zostava)
                messageText = string.Format(Properties.Resources.LicenseUpdatedWithLowerMessage, lowerLicense.CurrentPayrollCount);
            else if (lowerLicense.Result == Ralrevio.LicenseCommon.ServerMessaging.eLowerLicenseResult.Uzitie && !needsVerification)
                messageText = string.Empty;
            else
                messageText = Properties.Resources.LicenseActual;

            return returnResult;
        }

        public void DeactivateLicense() {
            if (LicenseToManage != null) {
                var result = _client.DeactivateLicense(LicenseToManage.License.License.LicenseNumber);
                if (ProcessClientError()) {
                    // An already deactivated license counts as success, so it still leaves the
                    // list; any other outcome shows the server message.
                    if (result?.ResponseData?.Result == Ralrevio.Licenses.Utils.LicenseDeactivationResult.OK ||
                        result?.ResponseData?.Result == Ralrevio.Licenses.Utils.LicenseDeactivationResult.AlreadyDeactivated)
                        Licenses.Remove(LicenseToManage);
                    else
                        Messager.ShowMessage(result?.ResponseMessage);
                }
            }
        }

        public void DeactivateAllLicenses() {
            // Deactivates every license the server lists, ignoring each result and LastError and
            // leaving the Licenses list as it is.
            foreach (var l in _client.GetAllLicenses()) {
                _client.DeactivateLicense(l.License.License.LicenseNumber);
            }
        }

        public void ServerStoped() {
            _client.CloseClient(true);
        }

        private bool ProcessClientError() {
            if (!string.IsNullOrEmpty(_client.LastError)) {
                Messager.ShowMessage(new Message() { MessageText = $"{Properties.Resources.ServerError}\n\n{_client.LastError}", MessageType = MessagerEnums.eMessageType.Error });
                return false;
            }

            return true;
        }

        public static string GetLicenseCaption(License<string> license) {
            // A null license passes null data to the JSON lookup.
            return JsonHelper.GetJsonAttributeValue<string>(license?.Data, Properties.Resources.attributeNazov);
        }

        public static string GetLicenseDetails(License<string> license) {
            string zakCislo = JsonHelper.GetJsonAttributeValue<string>(license?.Data, Properties.Resources.attributeZakCislo);
            int pocetVyplat = JsonHelper.GetJsonAttributeValue<int>(license?.Data, Properties.Resources.attributePocetVyplat);
            var platnost = JsonHelper.GetJsonAttributeValue<DateTime>(license?.Data, Properties.Resources.attributeBalikPlatnost);
            int typ = JsonHelper.GetJsonAttributeValue<int>(license?.Data, Properties.Resources.attributePrenajomSoftveru);
            // When the attributePrenajomSoftveru value is 0, the displayed validity moves one year
            // later, so a stored 15.03 of one year shows as 15.03 of the next.
            if (typ == 0) {
                platnost = platnost.AddYears(1);
            }

            // Builds three lines, each with a bold label, with the date formatted as
            // day.month.year.
            return $"<b>{Properties.Resources.captionZakCislo}:</b> {zakCislo}\n" +
                   $"<b>{Properties.Resources.captionBalikPlatnost}:</b> {platnost:dd.MM.yyyy}\n" +
                   $"<b>{Properties.Resources.captionPocetVyplat}:</b> {pocetVyplat}";
        }
    }
}
