// Stand-in for the maker's licensing SDK: a licence as signed by the licence server (plain JSON model).
namespace Ralrevio.Licenses.Utils.Models
{
    public class SignedLicense<T>
    {
        public License<T> License { get; set; }
    }
}
