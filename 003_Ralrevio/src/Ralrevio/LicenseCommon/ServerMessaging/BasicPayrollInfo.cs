namespace Ralrevio.LicenseCommon.ServerMessaging
{
    /// <summary>
    /// Počty výplat licencie za mesiac: pre danú firmu a pre ostatné firmy.
    /// </summary>
    public class BasicPayrollInfo
    {
        public string LicenseNumber { get; set; }

        public string CompanyCode { get; set; }

        public int Month { get; set; }

        public int PayrollCountCurrent { get; set; }

        public int PayrollCountOther { get; set; }

        public bool IsBlocked { get; set; }
    }
}
