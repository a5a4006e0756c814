using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Ralrevio.OlympLicService.PayrollChecking
{
    internal static class Security
    {
        // Mono makes the user's data-protection key on its first use; two threads doing that at once
        // each make their own, and data protected with the lost key cannot be unprotected.
        private static readonly object protectionLock = new object();

        public static string CalculateHash(string data)
        {
            MD5 md5 = MD5.Create();
            // ASCII turns every non-ASCII character into '?', so distinct inputs that differ only
            // there hash the same.
            byte[] plainTextBytes = Encoding.ASCII.GetBytes(data);
            byte[] hash = md5.ComputeHash(plainTextBytes);
            StringBuilder sb = new StringBuilder();
            foreach (byte b in hash)
                sb.Append(b.ToString("X2"));
            return sb.ToString();
        }

        public static byte[] ProtectData(string data, string entropy)
        {
            byte[] uglyData = Encoding.UTF8.GetBytes(data);
            byte[] uglyEntropy = Encoding.ASCII.GetBytes(entropy);
            // CurrentUser scope ties the result to the account running the process; data protected
            // under one account cannot be unprotected under another.
            lock (protectionLock)
                return ProtectedData.Protect(uglyData, uglyEntropy, DataProtectionScope.CurrentUser);
        }

        public static string UnprotectData(byte[] data, string entropy)
        {
            // Entropy must be the exact same string used to protect, or Unprotect throws a
            // CryptographicException.
            byte[] uglyEntropy = Encoding.ASCII.GetBytes(entropy);
            byte[] uglyData;
            lock (protectionLock)
                uglyData = ProtectedData.Unprotect(data, uglyEntropy, DataProtectionScope.CurrentUser);
            return Encoding.UTF8.GetString(uglyData);
        }
    }
}
