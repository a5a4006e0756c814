/*
 * The envelope for every client request and every service reply: a type plus the content as JSON
 * text. LicServerClient serializes and encrypts the whole envelope before sending it.
 */
namespace Ralrevio.LicenseCommon.ServerMessaging
{
    /// <summary>
    /// Požiadavka klienta licenčnej služby alebo odpoveď služby; Message nesie JSON text obsahu.
    /// </summary>
    public class LicServerMessage
    {
        /// <summary>
        /// Newtonsoft.Json writes these values as numbers by default, so reordering or inserting
        /// members changes what both sides read.
        /// </summary>
        public enum eMessageType
        {
            ActivationRequest,
            ActivationReply,
            ReactivationRequest,
            ReactivationReply,
            DeactivationRequest,
            DeactivationReply,
            VerifyRequest,
            VerifyReply,
            GetLic,
            GetLicReply,
            GetAllLics,
            GetAllLicsReply,
            IsLowerLic,
            IsLowerLicReply,
            SetLowerLic,
            GetForestVersion,
            GetForestVersionReply,
            SetTestServer,
            UpdatePayrolInfo,
            GetPayrollInfo,
            GetPayrollInfoReply,
            GetAllPayrolInfo,
            GetAllPayrollInfoReply,
            SynchronizePayroll,
            SetBlockedCompany,
            GetAllClients,
            GetAllClientsReply,
            SetProxyDefault,
            SetProxyManual,
            SetDiscovery,
            Goodbye
        }

        public eMessageType MessageType { get; set; }

        /// <summary>
        /// Null for requests without content, such as GetAllClients. When a reply's Message is
        /// null, LicServerClient.Send returns its fallback.
        /// </summary>
        public string Message { get; set; }
    }
}
