using Newtonsoft.Json;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.OlympLicService.PayrollChecking;

namespace OlympLicService.License
{
    /// <summary>
    /// Drží aktívne podpísané licencie v registroch, odkiaľ ich čítajú inštalácie Olympu.
    /// </summary>
    internal class OlympSynchro
    {
        internal const string REGISTRY_ROOT = @"Software\Ralrevio\Olymp";
        internal const string LICENSES_KEY = "Licenses";

        /// <summary>
        /// Zapíše licenciu (JSON) pod jej číslom; pre žiadnu licenciu nerobí nič.
        /// </summary>
        public void AktivateLicense(SignedLicense<string> license)
        {
            if (license?.License == null)
                return;

            // false: kľúč je čitateľný pre všetkých, aby ho inštalácie Olympu prečítali
            using (var registry = new RegistryManager(REGISTRY_ROOT, false))
                registry.UpdateValue<string>(LICENSES_KEY, license.License.LicenseNumber, JsonConvert.SerializeObject(license), true);
        }

        /// <summary>
        /// Odstráni licenciu; pre žiadnu licenciu nerobí nič.
        /// </summary>
        public void DeaktivateLicense(SignedLicense<string> license)
        {
            if (license?.License == null)
                return;

            using (var registry = new RegistryManager(REGISTRY_ROOT, false))
                registry.DeleteValue(LICENSES_KEY, license.License.LicenseNumber);
        }
    }
}
