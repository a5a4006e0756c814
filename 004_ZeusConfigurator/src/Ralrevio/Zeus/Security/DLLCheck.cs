/*
 * Checks, before the configurator starts, that six library files beside the executable match fixed
 * MD5 digests. CheckDLL tests them in order and stops at the first missing or mismatching file. On
 * failure it shows one stop dialog and returns false, which makes Program exit. KontrolujFileHash
 * judges a single file, and ComputeFileHash produces the Base64 digest it compares.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Reflection;
using System.Windows.Forms;

namespace Ralrevio.Zeus.Security
{
    /// <summary>
    /// Trieda kontrolujue Hash nahodenych dll
    /// </summary>
    class DLLCheck
    {
        /// <summary>
        /// Each constant is a Base64-encoded MD5 digest compared as a string with ComputeFileHash's
        /// output, so a rebuilt library needs its constant updated to pass.
        /// </summary>
        private const string HASH_Ralrevio_Licenses_Client = "+vq5NLa5H99EuBciF0Altw==";
        private const string HASH_Ralrevio_Licenses_Check = "mDanCbI7mFTuw7aXxSafHQ==";
        private const string HASH_Ralrevio_Licenses_Utils = "cK+BXBA1aCmGc/hcwXu8Pw==";
        private const string HASH_Ralrevio_Licenses_LicenseTypes = "jw6X31CfkHYg9i5zgACRKA==";
        private const string HASH_LicenseCommon = "3R0r+k0n4wiacARm8ULe2A==";
        private const string HASH_OlympLicClient = "azkdkti1fTnHKFzTh8V9VA==";

        /// <summary>
        /// Vykoná kontrolu odtlačkov nahraných dll
        /// </summary>
        /// <returns></returns>
        // ReSharper disable once InconsistentNaming
        public static bool CheckDLL()
        {
            // Files are looked up in the folder of the executing assembly, not the current working
            // directory.
            string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // The && chain short-circuits, so after the first failure the remaining files are not
            // read.
            var ok = KontrolujFileHash(Path.Combine(path, "Ralrevio.Licenses.Check.dll"), HASH_Ralrevio_Licenses_Check);
            ok = ok && KontrolujFileHash(Path.Combine(path, "Ralrevio.Licenses.Client.dll"), HASH_Ralrevio_Licenses_Client);
            ok = ok && KontrolujFileHash(Path.Combine(path, "Ralrevio.Licenses.Utils.dll"), HASH_Ralrevio_Licenses_Utils);
            ok = ok && KontrolujFileHash(Path.Combine(path, "Ralrevio.Licenses.LicenseTypes.dll"), HASH_Ralrevio_Licenses_LicenseTypes);
            ok = ok && KontrolujFileHash(Path.Combine(path, "LicenseCommon.dll"), HASH_LicenseCommon);
            ok = ok && KontrolujFileHash(Path.Combine(path, "OlympLicClient.dll"), HASH_OlympLicClient);

            // One dialog covers any failure and does not say which file failed.
            if (!ok)
                MessageBox.Show(
                    "Niektoré komponenty licenčného servera neboli správne nainštalované. " +
                    "Zopakujte inštaláciu a spustite program znovu.",
                    "Olymp - licenčný server",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Stop);

            return ok;
        }

        /// <summary>
        /// Vykoná kontrolu odtlačku konkrétnej dll so zadaným hashom
        /// </summary>
        /// <param name="fileName">názov dll</param>
        /// <param name="hash">Hash dll</param>
        /// <returns></returns>
        private static bool KontrolujFileHash(string fileName, string hash)
        {
            // Any exception, such as a locked or unreadable file, counts as a failed check.
            try
            {
                // A null or empty expected hash skips the check and passes.
                if (string.IsNullOrEmpty(hash) == false)
                {
                    if (File.Exists(fileName) == false)
                        return false;

                    if (ComputeFileHash(fileName) != hash)
                        return false;
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Hashes the whole file, opened read-only, and encodes the 16-byte digest as Base64, the
        /// same form as the constants.
        /// </summary>
        private static string ComputeFileHash(string filename)
        {
            MD5 md5 = MD5.Create();
            using (FileStream stream = new FileStream(filename, FileMode.Open, FileAccess.Read))
            {
                return Convert.ToBase64String (md5.ComputeHash(stream));
            }
        }
    }
}
