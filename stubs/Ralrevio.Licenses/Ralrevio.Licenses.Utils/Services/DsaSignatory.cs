// Stand-in for the maker's licensing SDK: the signatory that checks the licence server's signature.
using Ralrevio.Licenses.Utils.Models;

namespace Ralrevio.Licenses.Utils.Services
{
    /// <summary>
    /// Holds no key: the maker's public key is not to be had, so no licence is ever accepted.
    /// </summary>
    public class DsaSignatory
    {
        public bool Verify<T>(SignedLicense<T> license) => false;
    }
}
