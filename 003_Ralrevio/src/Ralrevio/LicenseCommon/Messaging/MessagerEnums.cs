/*
 * The enums used by user messages: the kind of message, which buttons to show, and the answer
 * chosen. None is the answer's default value.
 */
namespace Ralrevio.LicenseCommon.Messaging
{
    public static class MessagerEnums
    {
        public enum eMessageType
        {
            Error,
            Infomation,
            Question,
            Stop
        }

        public enum eButtons
        {
            OK,
            YesNo
        }

        public enum eMessageResult
        {
            None,
            OK,
            Yes,
            No
        }
    }
}
