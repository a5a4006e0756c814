/*
 * One company's payroll count for one month, with the computer that reported it, when it was
 * recorded, and whether the company is blocked.
 */
using System;

namespace Ralrevio.LicenseCommon.ServerMessaging
{
    /// <summary>
    /// Počet výplat jednej firmy za mesiac.
    /// </summary>
    public class PayrollInfo
    {
        public string CompanyCode { get; set; }

        public string CompanyName { get; set; }

        public string ComputerName { get; set; }

        public int Month { get; set; }

        public int PayrollCount { get; set; }

        public DateTime Timestamp { get; set; }

        public bool Blocked { get; set; }
    }
}
