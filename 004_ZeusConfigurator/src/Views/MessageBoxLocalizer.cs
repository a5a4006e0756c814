/*
 * Replaces the Yes and No button captions of DevExpress message boxes with fixed texts and leaves
 * every other string to the default localizer.
 */
using DevExpress.XtraEditors.Controls;

namespace ZeusConfigurator.Views {
    class MessageBoxLocalizer : Localizer {
        public override string GetLocalizedString(StringId id) {
            switch (id) {
                case StringId.XtraMessageBoxYesButtonText:
                    return "Áno";
                case StringId.XtraMessageBoxNoButtonText:
                    return "Nie";

            }

            return base.GetLocalizedString(id);
        }
    }
}
