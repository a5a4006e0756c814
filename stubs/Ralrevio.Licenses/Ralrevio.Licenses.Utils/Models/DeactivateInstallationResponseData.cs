// Stand-in for the maker's licensing SDK: the licence server's answer to a deactivation request.
namespace Ralrevio.Licenses.Utils.Models
{
    public class DeactivateInstallationResponseData
    {
        public LicenseDeactivationResult Result { get; set; }
    }
}
