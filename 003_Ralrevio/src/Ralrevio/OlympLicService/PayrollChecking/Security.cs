using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Ralrevio.OlympLicService.PayrollChecking
{
    internal static class Security
    {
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
            return ProtectedData.Protect(uglyData, uglyEntropy, DataProtectionScope.CurrentUser);
        }

        public static string UnprotectData(byte[] data, string entropy)
        {
            // Entropy must be the exact same string used to protect, or Unprotect throws a
            // CryptographicException.
            byte[] uglyEntropy = Encoding.ASCII.GetBytes(entropy);
            byte[] uglyData = ProtectedData.Unprotect(data, uglyEntropy, DataProtectionScope.CurrentUser);
            return Encoding.UTF8.GetString(uglyData);
        }
    }
}
