namespace Ralrevio.LicenseCommon.ServerMessaging
{
    /// <summary>
    /// Licencia, ktorej sa požiadavka týka.
    /// </summary>
    public class BasicLicenseInfo
    {
        public string LicenseNumber { get; set; }

        public string InstallationName { get; set; }
    }
}
