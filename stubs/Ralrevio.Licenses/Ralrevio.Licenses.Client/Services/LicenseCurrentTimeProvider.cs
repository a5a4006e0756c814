// Stand-in for the maker's licensing SDK: checks a licence's time limits against the machine's clock.
using System;

namespace Ralrevio.Licenses.Client.Services
{
    public enum LicenseTimeCheckState
    {
        Valid,
        Warning,
        Expired
    }

    public class LicenseTimeCheckResult
    {
        public LicenseTimeCheckState State { get; set; }
    }

    public static class LicenseCurrentTimeProvider
    {
        /// <summary>The proxy for the time requests; the stand-in asks no server and only keeps it.</summary>
        public static string Proxy { get; private set; }

        public static void SetProxy(string proxy)
        {
            Proxy = proxy;
        }

        /// <summary>
        /// Expired past the limit, Warning within warningDays before it, Valid before that.
        /// </summary>
        public static LicenseTimeCheckResult CheckLicenseTime(DateTime limit, int warningDays)
        {
            DateTime now = DateTime.Now;
            LicenseTimeCheckState state;
            if (now > limit)
                state = LicenseTimeCheckState.Expired;
            else if (now > limit.AddDays(-warningDays))
                state = LicenseTimeCheckState.Warning;
            else
                state = LicenseTimeCheckState.Valid;

            return new LicenseTimeCheckResult() { State = state };
        }
    }
}
