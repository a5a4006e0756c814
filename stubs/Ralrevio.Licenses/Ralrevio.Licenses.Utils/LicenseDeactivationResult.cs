// Stand-in for the maker's licensing SDK: the results of a deactivation request to the licence server.
namespace Ralrevio.Licenses.Utils
{
    public enum LicenseDeactivationResult
    {
        OK,
        Unsuccessful,
        InstallationNotFound,
        AlreadyDeactivated
    }
}
