namespace Ralrevio.LicenseCommon.ServerMessaging
{
    /// <summary>
    /// Nižšia licencia na serveri: Zostava sa prevezme automaticky, Uzitie čaká na potvrdenie, Ziadne nie je.
    /// </summary>
    public enum eLowerLicenseResult
    {
        Ziadne,
        Zostava,
        Uzitie
    }

    public class LowerLicenseInfo
    {
        public eLowerLicenseResult Result { get; set; }

        public int CurrentPayrollCount { get; set; }

        public int NewPayrollCount { get; set; }
    }
}
