/*
 * Payroll counts for the companies of one license. After the default constructor the list is
 * empty, never null.
 */
using System.Collections.Generic;

namespace Ralrevio.LicenseCommon.ServerMessaging
{
    /// <summary>
    /// Počty výplat firiem jednej licencie; CurrentCompanyCode je firma, ktorá ich posiela.
    /// </summary>
    public class PayrollInfos
    {
        public string LicenseNumber { get; set; }

        public string CurrentCompanyCode { get; set; }

        public List<PayrollInfo> PayrollInformation { get; set; } = new List<PayrollInfo>();

        public PayrollInfos()
        {
        }

        /// <summary>
        /// Copies the list but not its items: both objects share the same PayrollInfo instances, so
        /// changing one item shows in both. A null source throws.
        /// </summary>
        public PayrollInfos(PayrollInfos source)
        {
            LicenseNumber = source.LicenseNumber;
            CurrentCompanyCode = source.CurrentCompanyCode;
            PayrollInformation = new List<PayrollInfo>(source.PayrollInformation);
        }
    }
}
