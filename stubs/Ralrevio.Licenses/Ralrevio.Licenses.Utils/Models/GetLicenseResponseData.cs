// Stand-in for the maker's licensing SDK: the licence server's answer to a licence request.
namespace Ralrevio.Licenses.Utils.Models
{
    public class GetLicenseResponseData
    {
        public GetLicenseResult Result { get; set; }

        public SignedLicense<string> SignedLicense { get; set; }
    }
}
