/*
 * Outcomes of a license verification. LicenseInfo.RenewVerification maps Valid to a valid status,
 * ExpiredTemporarilyValid and ReactivationNeeded to a warning, and every other value to needs
 * attention.
 */
namespace Ralrevio.LicenseCommon.Results
{
    public static class LicenseEnums
    {
        /// <summary>
        /// Výsledok overenia licencie.
        /// </summary>
        public enum eLicenseVerificationResult
        {
            Valid,
            ExpiredTemporarilyValid,
            ReactivationNeeded,
            ReactivationExpired,
            Expired,
            NoLicense,
            LicenseNotFound,
            InvalidSignature,
            InvalidHardwareIdOrProduct
        }
    }
}
