/*
 * Pairs a service response's data with a message for the user. Newtonsoft.Json rebuilds it through
 * the two-argument constructor, whose parameter names match the property names.
 */
using Newtonsoft.Json;
using Ralrevio.LicenseCommon.Messaging;

namespace Ralrevio.LicenseCommon.Results
{
    /// <summary>
    /// Výsledok požiadavky na licenčnú službu: dáta a správa pre používateľa.
    /// </summary>
    public class LicenseServiceResult<T>
    {
        public T ResponseData { get; set; }

        public Message ResponseMessage { get; set; }

        /// <summary>
        /// Gives an empty Message rather than null, so callers can read ResponseMessage.MessageText
        /// without a null check.
        /// </summary>
        public LicenseServiceResult(T data) : this(data, new Message())
        {
        }

        [JsonConstructor]
        public LicenseServiceResult(T responseData, Message responseMessage)
        {
            ResponseData = responseData;
            ResponseMessage = responseMessage;
        }
    }
}
