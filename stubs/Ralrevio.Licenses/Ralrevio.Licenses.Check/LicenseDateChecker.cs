// Stand-in for the maker's licensing SDK: checks a licence's paid-to date against the machine's clock.
using System;

namespace Ralrevio.Licenses.Check
{
    public enum eLicenseDateState
    {
        Unknown,
        Valid,
        Expired
    }

    public class LicenseDateCheckResult
    {
        public eLicenseDateState State { get; set; }
    }

    public static class LicenseDateChecker
    {
        /// <summary>
        /// Unknown for no date (DateTime.MinValue), Expired when the date has passed, Valid otherwise.
        /// </summary>
        public static LicenseDateCheckResult CheckLicenseDate(DateTime date, string validMessage, string expiredMessage)
        {
            if (date == DateTime.MinValue)
                return new LicenseDateCheckResult() { State = eLicenseDateState.Unknown };

            return new LicenseDateCheckResult()
            {
                State = date.Date < DateTime.Today ? eLicenseDateState.Expired : eLicenseDateState.Valid
            };
        }
    }
}
