// Stand-in for the maker's licensing SDK: the client of the maker's licence server, which always refuses.
using Ralrevio.LicenseCommon.Results;
using Ralrevio.Licenses.Utils;
using Ralrevio.Licenses.Utils.Helpers;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.Licenses.Utils.Services;

namespace Ralrevio.Licenses.Client
{
    /// <summary>
    /// The maker's licence server cannot be had: this client opens no connection, holds no key and
    /// grants nothing. Every request is refused and no licence passes verification.
    /// </summary>
    public class LicenseClient
    {
        /// <summary>Addresses in the reserved .invalid domain: they name no reachable host.</summary>
        public const string LicenseServerUrl = "https://licenses.ralrevio.invalid/api/";
        public const string TestLicenseServerUrl = "https://licenses-test.ralrevio.invalid/api/";

        private readonly DsaSignatory _signatory;

        public LicenseClient(string applicationId, string passPhrase, string url, string proxy,
            DsaSignatory signatory, HardwareInfoService hardwareInfo)
        {
            Check.NotNull(signatory, nameof(signatory));
            Check.NotNull(hardwareInfo, nameof(hardwareInfo));
            _signatory = signatory;
        }

        /// <summary>Activation or reactivation: the licence server cannot be reached, so no licence is given.</summary>
        public GetLicenseResponseData GetLicense(string licenseNumber, string installationName)
        {
            return new GetLicenseResponseData() { Result = GetLicenseResult.CannotGetLicense };
        }

        /// <summary>Deactivation: the licence server cannot be reached, so nothing is deactivated.</summary>
        public DeactivateInstallationResponseData Deactivate(string licenseNumber)
        {
            return new DeactivateInstallationResponseData() { Result = LicenseDeactivationResult.Unsuccessful };
        }

        /// <summary>Local check of a stored licence's signature; the signatory accepts none.</summary>
        public LicenseEnums.eLicenseVerificationResult VerifyLicense(SignedLicense<string> license)
        {
            if (license?.License == null)
                return LicenseEnums.eLicenseVerificationResult.NoLicense;

            return _signatory.Verify(license)
                ? LicenseEnums.eLicenseVerificationResult.Valid
                : LicenseEnums.eLicenseVerificationResult.InvalidSignature;
        }
    }
}
