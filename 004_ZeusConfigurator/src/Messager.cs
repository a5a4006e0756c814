/*
 * Turns the messaging library's Message objects into WinForms message boxes, mapping its button,
 * icon and result enums onto the WinForms ones. ShowMessage only displays a message, while
 * AskMessage also returns the user's choice. Both do nothing for a null message or empty text, and
 * both add the Tip below the text when one is set.
 */
using System;
using System.Windows.Forms;
using Ralrevio.LicenseCommon.Messaging;
using Message = Ralrevio.LicenseCommon.Messaging.Message;

namespace ZeusConfigurator
{
    class Messager
    {
        public static void ShowMessage(Message message)
        {
            if ((message != null) && (!string.IsNullOrEmpty(message.MessageText)))
            {
                // With a Tip, the text is followed by a line of 76 dashes and then "Tip: ..." on
                // the next line. Without a Tip, only the text is shown.
                MessageBox.Show(
                    string.IsNullOrEmpty(message.Tip) ? message.MessageText : string.Format("{0}\n{1}\nTip: {2}", message.MessageText, new String('-', 76), message.Tip),
                    message.Caption,
                    GetMessageButtons(message.Buttons),
                    GetMessageIcon(message.MessageType)
                );
            }
        }

        public static MessagerEnums.eMessageResult AskMessage(Message message)
        {
            // A null message or empty text returns None without showing anything, so callers
            // cannot tell it apart from an unmapped answer.
            if ((message != null)&&(!string.IsNullOrEmpty(message.MessageText)))
            {
                // Here the tip is separated by a blank line instead of the dash line that
                // ShowMessage uses.
                var result = MessageBox.Show(string.IsNullOrEmpty(message.Tip) ? message.MessageText : string.Format("{0}\n\nTip: {1}", message.MessageText, message.Tip), message.Caption, GetMessageButtons(message.Buttons), GetMessageIcon(message.MessageType));
                return GetMessageResult(result);
            }
            else
                return MessagerEnums.eMessageResult.None;
        }

        static MessageBoxButtons GetMessageButtons(MessagerEnums.eButtons buttons)
        {
            // Only YesNo is mapped. Every other value falls back to a single OK button.
            if (buttons == MessagerEnums.eButtons.YesNo)
                return MessageBoxButtons.YesNo;
            else
                return MessageBoxButtons.OK;
        }

        static MessageBoxIcon GetMessageIcon(MessagerEnums.eMessageType icon)
        {
            switch (icon)
            {
                // Error maps to the exclamation icon, not the error icon. Unlisted types show no
                // icon.
                case MessagerEnums.eMessageType.Error:
                    return MessageBoxIcon.Exclamation;
                case MessagerEnums.eMessageType.Infomation:
                    return MessageBoxIcon.Information;
                case MessagerEnums.eMessageType.Stop:
                    return MessageBoxIcon.Stop;
                case MessagerEnums.eMessageType.Question:
                    return MessageBoxIcon.Question;
                default:
                    return MessageBoxIcon.None;
            }
        }

        static MessagerEnums.eMessageResult GetMessageResult(DialogResult result)
        {
            switch (result)
            {
                case DialogResult.OK: return MessagerEnums.eMessageResult.OK;
                case DialogResult.Yes: return MessagerEnums.eMessageResult.Yes;
                case DialogResult.No: return MessagerEnums.eMessageResult.No;
                // Cancel, Abort and any other result become None.
                default:
                    return MessagerEnums.eMessageResult.None;
            }
        }

    }
}
