// Stand-in for the maker's licensing SDK: the results of a licence request to the licence server.
namespace Ralrevio.Licenses.Utils
{
    public enum GetLicenseResult
    {
        OK,
        Unsuccessful,
        CannotGetLicense,
        LicenseNotFound,
        LicenseBlocked,
        InvalidLicenseNumber,
        InstallationCountOverflow,
        InstallationLimitReached,
        InstallationBlocked,
        LicenceAlreadyActivated,
        LicenceHasExpired,
        Updated,
        TimeSynced
    }
}
