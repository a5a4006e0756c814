/*
 * A single message for the user: its text, its kind, an optional tip, link and caption, and which
 * buttons to offer. It holds no logic.
 */
namespace Ralrevio.LicenseCommon.Messaging
{
    /// <summary>
    /// Správa pre používateľa.
    /// </summary>
    public class Message
    {
        public string MessageText { get; set; }

        public MessagerEnums.eMessageType MessageType { get; set; }

        public string Tip { get; set; }

        public string Link { get; set; }

        public string Caption { get; set; }

        public MessagerEnums.eButtons Buttons { get; set; }
    }
}
