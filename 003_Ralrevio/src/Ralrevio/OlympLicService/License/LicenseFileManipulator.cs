/*
 * Stores signed licenses as indented UTF-8 JSON files in the folder of the running assembly and
 * checks them. A permanent license is saved under its license number with the .license extension,
 * and a temporary one with .lictemp. Single-file reads go through ReadLicenseFromFileCore, which
 * reports a missing or unreadable file through a result message instead of throwing. VerifyLicense
 * first has the LicenseClient verify a license, then checks its expiry date and its reactivation
 * deadline, and returns the first problem it finds. ReadAllLicenses loads every .license file and
 * passes licenses the client reports as InvalidHardwareIdOrProduct to the caller-supplied
 * reactivation delegate before verifying them. Stored and new licenses are compared by date and
 * count attributes read from their JSON data.
 */
using Ralrevio.LicenseCommon.Helpers;
using Ralrevio.LicenseCommon.Messaging;
using Ralrevio.LicenseCommon.Results;
using Ralrevio.LicenseCommon.ServerMessaging;
using Ralrevio.Licenses.Check;
using Ralrevio.Licenses.Client;
using Ralrevio.Licenses.Client.Services;
using Ralrevio.Licenses.Utils;
using Ralrevio.Licenses.Utils.Helpers;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.Licenses.Utils.Services;
using OlympLicService.Properties;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace Ralrevio.OlympLicService.License
{
    /// <summary>
    /// Manipuluje so súbormi s licenciami lokálne v počítači.
    /// </summary>
    internal class LicenseFileManipulator
    {
        /// <summary>
        /// Metóda pre overovanie licencie.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        /// <returns></returns>
        public delegate LicenseServiceResult<GetLicenseResponseData> Reactivation(string licenseNumber);

        /// <summary>
        /// Day count passed to CheckLicenseTime along with the Expires date; a Warning state from
        /// that helper makes VerifyLicense return ExpiredTemporarilyValid.
        /// </summary>
        private const int DAYS_TO_EXPIRATION = 7;
        /// <summary>
        /// Day count passed to CheckLicenseTime along with the reactivation deadline; its Warning
        /// state yields ReactivationNeeded.
        /// </summary>
        private const int DAYS_TO_REACTIVATION = 7;
        /// <summary>
        /// Days after LastChecked that make up the reactivation deadline; the same number is also
        /// shown in the ReactivationNeeded message.
        /// </summary>
        private const int DAYS_REACTIVATION_LIMIT = 30;

        /// <summary>
        /// Used by VerifyLicense and RenewLicenseIfIsInvalid to verify licenses.
        /// </summary>
        private LicenseClient _client;

        // Metóda, ktorá slúži na opätovné overenie licencie z licenčného servera.
        private Reactivation _reactivationMethod;

        /// <summary>
        /// Recomputed on each access from the executing assembly's location, so license files sit
        /// next to the service binary. Every path below joins this folder, a backslash and the
        /// license number.
        /// </summary>
        private string LicenseFolder => Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

        /// <summary>
        /// Konštruktor.
        /// </summary>
        /// <param name="licServerUrl">Url licenčného servera.</param>
        /// <param name="proxy">Podporuje sa moderná kofiguračná notácia pre nastavenia proxy serveru "užívateľ:!obfuscate!heslo@serverproxy:čísloPortu".</param>
        /// <param name="reactivationMethod">Metóda reaktivácie.</param>
        public LicenseFileManipulator(LicenseServerUrl licServerUrl, string proxy, Reactivation reactivationMethod)
        {
            // Both checks run before anything is stored, so an instance never holds a null
            // delegate for RenewLicenseIfIsInvalid to call.
            Check.NotNull(licServerUrl, nameof(licServerUrl));
            Check.NotNull(reactivationMethod, nameof(reactivationMethod));

            _reactivationMethod = reactivationMethod;
            _client = new LicenseClient(BaseResources.ApplicationId, BaseResources.PassPhrase, licServerUrl.Url, proxy,
                new DsaSignatory(),
                new HardwareInfoService());
        }

        /// <summary>
        /// Validuje danú licenciu a vráti výsledok validácie.
        /// </summary>
        /// <param name="license">Licencia.</param>
        /// <returns></returns>
        public LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>
            VerifyLicense(SignedLicense<string> license)
        {
            // The client's verdict comes first, and the date checks below run only for a Valid
            // license.
            LicenseEnums.eLicenseVerificationResult result = _client.VerifyLicense(license);
            if (result == LicenseEnums.eLicenseVerificationResult.Valid)
            {
                // Expiration is checked before reactivation, so when both apply only the
                // expiration result is returned. Null from either step means that step found
                // nothing.
                var expireRes = VerifyExpiration(license);
                if (expireRes == null)
                {
                    var reactivationRes = VerifyReactivation(license);
                    if (reactivationRes == null)
                    {
                        return new LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>(result);
                    }
                    else { return reactivationRes; }
                }
                else { return expireRes; }
            }

            // Every non-Valid verdict gets its message from GetVerifyLicenseResultMessage, which
            // returns an empty Message for verdicts it does not list.
            var msg = GetVerifyLicenseResultMessage(result);
            return new LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>(result, msg);
        }

        private LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>
            VerifyExpiration(SignedLicense<string> license)
        {
            // A license without Expires has no end date, so the check is skipped.
            if (license.License.Expires.HasValue)
            {
                var expTimeChk = LicenseCurrentTimeProvider.CheckLicenseTime(license.License.Expires.Value, DAYS_TO_EXPIRATION);
                // Only the Warning state produces a result here; every other state reaches the
                // null return, so VerifyLicense goes on to the reactivation check.
                if (expTimeChk.State == LicenseTimeCheckState.Warning)
                {
                    var msg = new Message()
                    {
                        MessageText = LicenseResultMessages.TemporarilyOkText,
                        Tip = LicenseResultMessages.TemporarilyOkTip,
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                    };
                    // The verdict says the license is temporarily valid, while its message carries
                    // Error severity.
                    return new LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>(LicenseEnums.eLicenseVerificationResult.ExpiredTemporarilyValid, msg);
                }
            }

            return null;
        }

        private LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>
            VerifyReactivation(SignedLicense<string> license)
        {
            // The deadline is LastChecked plus 30 days, so a license last checked on day D is due
            // on day D + 30. CheckLicenseTime then judges that deadline against the current time
            // using the 7-day window.
            DateTime maxTime = license.License.LastChecked.AddDays(DAYS_REACTIVATION_LIMIT);

            LicenseTimeCheckResult reactTimeCheck =
                LicenseCurrentTimeProvider.CheckLicenseTime(maxTime, DAYS_TO_REACTIVATION);
            if (reactTimeCheck.State == LicenseTimeCheckState.Warning)
            {
                // The message shows the 30-day limit and the deadline formatted as dd.MM.yyyy.
                var msg = new Message()
                {
                    MessageText = string.Format(LicenseResultMessages.VerificationReactivationNeeded,
                        DAYS_REACTIVATION_LIMIT, maxTime.ToString("dd.MM.yyyy")),
                    MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                };
                return new LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>(LicenseEnums.eLicenseVerificationResult.ReactivationNeeded, msg);
            }
            else if (reactTimeCheck.State == LicenseTimeCheckState.Expired)
            {
                // Past the deadline the verdict becomes ReactivationExpired, and the message shows
                // only the deadline date.
                var msg = new Message()
                {
                    MessageText = string.Format(LicenseResultMessages.VerificationAfterReactivationLimit,
                        maxTime.ToString("dd.MM.yyyy")),
                    MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                };
                return new LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>(LicenseEnums.eLicenseVerificationResult.ReactivationExpired, msg);
            }

            return null;
        }

        private LicenseServiceResult<SignedLicense<string>> ReadLicenseFromFileCore(string licFile)
        {
            try
            {
                // A missing file is reported with the LicenseNotFound message and null data.
                if (File.Exists(licFile))
                {
                    string licText = File.ReadAllText(licFile, Encoding.UTF8);
                    var license = JsonConvert.DeserializeObject<SignedLicense<string>>(licText);
                    return new LicenseServiceResult<SignedLicense<string>>(license);
                }
                else
                {
                    var msg = GetVerifyLicenseResultMessage(LicenseEnums.eLicenseVerificationResult.LicenseNotFound);
                    return new LicenseServiceResult<SignedLicense<string>>(null, msg);
                }
            }
            catch
            {
                // Any failure while reading or deserializing, such as malformed JSON or an I/O
                // error, is reported with the InvalidSignature message and null data.
                var msg = GetVerifyLicenseResultMessage(LicenseEnums.eLicenseVerificationResult.InvalidSignature);
                return new LicenseServiceResult<SignedLicense<string>>(null, msg);
            }
        }

        /// <summary>
        /// Čita a vráti licenciu z lokálneho súboru.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        /// <returns></returns>
        public LicenseServiceResult<SignedLicense<string>> ReadLicenseFromFile(string licenseNumber)
        {
            // The license number becomes the file name; for example, number 123 maps to the
            // assembly folder plus \123.license.
            var file = $"{LicenseFolder}\\{licenseNumber}.license";

            return ReadLicenseFromFileCore(file);
        }

        /// <summary>
        /// Vráti zoznam informací o uložených licenciách.
        /// </summary>
        /// <returns></returns>
        public List<LicenseInfo> ReadAllLicenses()
        {
            var folderInfo = new DirectoryInfo(LicenseFolder);

            // The query is lazy and runs at ToList. It has no try block, so a file that cannot be
            // read or parsed lets its exception leave ReadAllLicenses.
            return folderInfo.EnumerateFiles("*.license")
                .Select(f =>
                {
                    string licText = File.ReadAllText(f.FullName, Encoding.UTF8);
                    return JsonConvert.DeserializeObject<SignedLicense<string>>(licText);
                })
                .Select(lic =>
                {
                    // A license may be replaced by a reactivated one before VerifyLicense runs, so
                    // the reported verdict concerns the license actually returned. The client's
                    // VerifyLicense therefore runs twice per file.
                    var checkedLicense = RenewLicenseIfIsInvalid(lic);
                    return new LicenseInfo(checkedLicense, VerifyLicense(checkedLicense));
                })
                .ToList();
        }

        private SignedLicense<string> RenewLicenseIfIsInvalid(SignedLicense<string> lic)
        {
            var res = lic;
            var verificationResult = _client.VerifyLicense(lic);
            // Only InvalidHardwareIdOrProduct triggers the reactivation delegate; other verdicts
            // keep the license as read. The renewed license is returned but not written to disk
            // here.
            if (verificationResult == LicenseEnums.eLicenseVerificationResult.InvalidHardwareIdOrProduct)
            {
                res = _reactivationMethod(lic.License.LicenseNumber).ResponseData.SignedLicense;
            }

            return res;
        }

        /// <summary>
        /// Uloží licenciu do lokálneho súboru.
        /// </summary>
        /// <param name="license">Licencia.</param>
        public void SaveLicenseToFile(SignedLicense<string> license)
        {
            string licenseText = JsonConvert.SerializeObject(license, Formatting.Indented);

            var file = $"{LicenseFolder}\\{license.License.LicenseNumber}.license";
            // File.WriteAllText replaces any existing file with the same license number.
            File.WriteAllText(file, licenseText, Encoding.UTF8);
        }

        /// <summary>
        /// Vymaže licenciu z lokálneho súboru.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        /// <returns></returns>
        public bool DeleteLicense(string licenseNumber)
        {
            var file = $"{LicenseFolder}\\{licenseNumber}.license";

            return DeleteLicenseCore(file);
        }

        public bool DeleteLicenseCore(string licFile)
        {
            if (File.Exists(licFile))
            {
                try
                {
                    // The attributes are reset to Normal first because File.Delete throws on a
                    // read-only file.
                    File.SetAttributes(licFile, FileAttributes.Normal);
                    File.Delete(licFile);
                }
                catch
                {
                    return false;
                }
            }
            // A file that does not exist counts as deleted, so deleting twice also returns true.
            return true;
        }

        /// <summary>
        /// Čita a vráti dočasnú licenciu z lokálneho súboru.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        /// <returns></returns>
        public LicenseServiceResult<SignedLicense<string>> ReadTempLicenseFromFile(string licenseNumber)
        {
            var file = $"{LicenseFolder}\\{licenseNumber}.lictemp";

            var licResult = ReadLicenseFromFileCore(file);
            // When CheckTempLicense rejects a temp license, its data is cleared but the result
            // object is still returned, so callers must test ResponseData for null.
            if ((licResult?.ResponseData != null) && !CheckTempLicense(licResult))
            {
                licResult.ResponseData = null;
            }

            return licResult;
        }

        private bool CheckTempLicense(LicenseServiceResult<SignedLicense<string>> newLicResult)
        {
            // Compares the temp license with the stored .license file of the same number. When
            // there is no readable stored license, the temp license is accepted.
            var file = $"{LicenseFolder}\\{newLicResult.ResponseData.License.LicenseNumber}.license";

            var licResult = ReadLicenseFromFileCore(file);
            if (licResult?.ResponseData != null)
            {
                DateTime newDate = JsonHelper.GetJsonAttributeValue<DateTime>(newLicResult.ResponseData.License?.Data, Resources.attributeBalikPlatnost);
                DateTime actDate = JsonHelper.GetJsonAttributeValue<DateTime>(licResult.ResponseData.License?.Data, Resources.attributeBalikPlatnost);
                int newMaxIns = JsonHelper.GetJsonAttributeValue<int>(newLicResult.ResponseData.License?.Data, Resources.attributePocetVyplat);
                int actMaxIns = JsonHelper.GetJsonAttributeValue<int>(licResult.ResponseData.License?.Data, Resources.attributePocetVyplat);
                // Accepts the temp license when the stored date is not later than its date, or
                // when the stored count is higher than its count. Example: a later stored date,
                // with stored count 3 against temp count 5, gives false.
                return (actDate <= newDate) || (actMaxIns > newMaxIns);
            }

            return true;
        }

        /// <summary>
        /// Uloží dočasnú licenciu do lokálneho súboru.
        /// </summary>
        /// <param name="license">Licencia.</param>
        public void SaveTempLicenseToFile(SignedLicense<string> license)
        {
            string licenseText = JsonConvert.SerializeObject(license, Formatting.Indented);

            // Same format as SaveLicenseToFile but with the .lictemp extension, so a temporary and
            // a permanent file for one number can exist side by side.
            var file = $"{LicenseFolder}\\{license.License.LicenseNumber}.lictemp";
            File.WriteAllText(file, licenseText, System.Text.Encoding.UTF8);
        }

        /// <summary>
        /// Vymaže dočasnú licenciu z lokálneho súboru.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        /// <returns></returns>
        public bool DeleteTempLicense(string licenseNumber)
        {
            var file = $"{LicenseFolder}\\{licenseNumber}.lictemp";

            return DeleteLicenseCore(file);
        }

        /// <summary>
        /// Vráti informáciu, či je daná licencia nižšia, než existujúca (je ukradnutá).
        /// Porovnáva sa dátum platnosti a počet podporovaných inštalácií.
        /// </summary>
        /// <param name="newLicense">Licencia.</param>
        public bool IsLowerLicense(SignedLicense<string> newLicense)
        {
            var existLicResult = ReadLicenseFromFile(newLicense.License.LicenseNumber);
            // A missing or unreadable stored file leaves ResponseData null, which the next check
            // treats as having no existing license.
            SignedLicense<string> actLic = existLicResult.ResponseData;

            // Nie je lokálna licencia, žiadna ukradnutá licencia nemôže byť.
            if (actLic == null)
            {
                return false;
            }

            DateTime newDate = JsonHelper.GetJsonAttributeValue<DateTime>(newLicense.License?.Data, Resources.attributeBalikPlatnost);
            DateTime actDate = JsonHelper.GetJsonAttributeValue<DateTime>(actLic.License?.Data, Resources.attributeBalikPlatnost);

            int newMaxIns = JsonHelper.GetJsonAttributeValue<int>(newLicense.License?.Data, Resources.attributePocetVyplat);
            int actMaxIns = JsonHelper.GetJsonAttributeValue<int>(actLic.License?.Data, Resources.attributePocetVyplat);

            // Both conditions must hold: the new date is not earlier than the stored one, and the
            // new installation count is smaller. Example: equal dates with stored 5 and new 3 give
            // true, while stored 3 and new 5 give false.
            return (actDate <= newDate) && (actMaxIns > newMaxIns);
        }

        public bool IsLicenseExpired(SignedLicense<string> license)
        {
            // When prenajom reads as 0, paidTo is 13 months after the package date; for any other
            // value it is the package date itself.
            int prenajom = JsonHelper.GetJsonAttributeValue<int>(license.License?.Data, Resources.attributePrenajom);
            DateTime balikPlatnost = JsonHelper.GetJsonAttributeValue<DateTime>(license.License?.Data, Resources.attributeBalikPlatnost);
            DateTime paidTo = prenajom == 0 ? balikPlatnost.AddMonths(13) : balikPlatnost;

            LicenseDateCheckResult actDateResult = LicenseDateChecker.CheckLicenseDate(paidTo, string.Empty, string.Empty);

            // An Unknown date state counts as expired, just like Expired; any other state returns
            // false.
            return actDateResult.State == eLicenseDateState.Expired || actDateResult.State == eLicenseDateState.Unknown;
        }

        /// <summary>
        /// Vráti správu pre danú návratovú hodnotu.
        /// </summary>
        /// <param name="result">Návratová hodnota.</param>
        /// <returns></returns>
        public Message GetVerifyLicenseResultMessage(LicenseEnums.eLicenseVerificationResult result)
        {
            // Only five verdicts have texts, and InvalidSignature also gets the reactivation tip.
            // Any other verdict gets an empty Message.
            switch (result)
            {
                case LicenseEnums.eLicenseVerificationResult.NoLicense:
                    return new Message() { MessageText = LicenseResultMessages.VerificationNoLicense, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                case LicenseEnums.eLicenseVerificationResult.InvalidSignature:
                    return new Message()
                    {
                        MessageText = LicenseResultMessages.VerificationInvalidSignature,
                        Tip = LicenseResultMessages.VerificationReactivationTip,
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                    };
                case LicenseEnums.eLicenseVerificationResult.Expired:
                    return new Message()
                    { MessageText = LicenseResultMessages.VerificationExpired, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                case LicenseEnums.eLicenseVerificationResult.InvalidHardwareIdOrProduct:
                    return new Message()
                    { MessageText = LicenseResultMessages.VerificationInvalidHardwareId, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                case LicenseEnums.eLicenseVerificationResult.LicenseNotFound:
                    return new Message()
                    { MessageText = LicenseResultMessages.VerificationLicenseNotFound, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                default:
                    return new Message();
            }
        }
    }
}
