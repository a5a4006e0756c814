// Stand-in for DevExpress WinForms controls: form, button, message box, localizer and wait panel.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Controls
{
    public enum BorderStyles { Default, NoBorder, Simple, Flat, HotFlat, UltraFlat, Style3D, Office2003 }

    public enum StringId
    {
        XtraMessageBoxOkButtonText, XtraMessageBoxCancelButtonText, XtraMessageBoxYesButtonText,
        XtraMessageBoxNoButtonText, XtraMessageBoxAbortButtonText, XtraMessageBoxRetryButtonText,
        XtraMessageBoxIgnoreButtonText
    }

    /// <summary>Gives the texts of the message box buttons; Active is used by every XtraMessageBox.</summary>
    public class Localizer
    {
        private static Localizer _active;

        public static Localizer Active
        {
            get { return _active ?? (_active = new Localizer()); }
            set { _active = value; }
        }

        public virtual string GetLocalizedString(StringId id)
        {
            // The English default: the text after "XtraMessageBox" and before "ButtonText".
            string name = id.ToString();
            return name.Substring(14, name.Length - 24);
        }
    }
}

namespace DevExpress.XtraEditors
{
    public enum TileItemBorderVisibility { Auto, Always, Never }
    public enum TileItemContentAlignment { Default, TopLeft, TopCenter, TopRight, MiddleLeft, MiddleCenter, MiddleRight, BottomLeft, BottomCenter, BottomRight }

    /// <summary>
    /// An ordinary WinForms Form in this stub, while DevExpress's XtraForm paints its title bar and
    /// borders with the active skin.
    /// </summary>
    public class XtraForm : Form { }

    /// <summary>A flat button drawn with its normal, hovered and disabled appearances.</summary>
    public class SimpleButton : Button
    {
        private bool _hovered;

        public SimpleButton()
        {
            // .NET's bindings follow a source's INotifyPropertyChanged, Mono's do not: the button does it here.
            DataBindings.CollectionChanged += (s, e) =>
            {
                if (e.Action == CollectionChangeAction.Add && e.Element is Binding b && b.DataSource is INotifyPropertyChanged source)
                    source.PropertyChanged += (o, a) => { if (a.PropertyName == b.BindingMemberInfo.BindingField) b.ReadValue(); };
            };
        }

        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public AppearanceObject AppearanceDisabled { get; } = new AppearanceObject();
        public AppearanceObject AppearanceHovered { get; } = new AppearanceObject();
        public BorderStyles ButtonStyle { get; set; }
        /// <summary>
        /// ApplyAppearance never reads LookAndFeel, so skin settings have no effect here, whereas
        /// in DevExpress it chooses the skin the button is painted with.
        /// </summary>
        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        private void ApplyAppearance()
        {
            FlatStyle = ButtonStyle == BorderStyles.UltraFlat || ButtonStyle == BorderStyles.Flat || ButtonStyle == BorderStyles.Simple
                ? FlatStyle.Flat : FlatStyle.Standard;
            var state = !Enabled ? AppearanceDisabled : _hovered ? AppearanceHovered : null;
            BackColor = AppearanceObject.Back(SystemColors.Control, state, Appearance);
            ForeColor = AppearanceObject.Fore(SystemColors.ControlText, state, Appearance);
            var border = state != null && state.Options.UseBorderColor ? state : Appearance;
            if (border.Options.UseBorderColor) FlatAppearance.BorderColor = border.BorderColor;
            FlatAppearance.MouseOverBackColor = BackColor;
        }

        protected override void OnCreateControl() { ApplyAppearance(); base.OnCreateControl(); }
        protected override void OnEnabledChanged(EventArgs e) { ApplyAppearance(); base.OnEnabledChanged(e); }
        protected override void OnMouseEnter(EventArgs e) { _hovered = true; ApplyAppearance(); base.OnMouseEnter(e); }
        protected override void OnMouseLeave(EventArgs e) { _hovered = false; ApplyAppearance(); base.OnMouseLeave(e); }
    }

    /// <summary>A message box whose button texts come from Localizer.Active.</summary>
    public static class XtraMessageBox
    {
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon,
            MessageBoxDefaultButton defaultButton, DefaultBoolean allowHtmlText)
        {
            // the buttons' results in their order, read from the name, e.g. YesNoCancel
            var results = System.Text.RegularExpressions.Regex.Matches(buttons.ToString(), "OK|[A-Z][a-z]+").Cast<System.Text.RegularExpressions.Match>()
                .Select(m => (DialogResult)Enum.Parse(typeof(DialogResult), m.Value)).ToArray();

            using (var form = new XtraForm { Text = caption, FormBorderStyle = FormBorderStyle.FixedDialog, MaximizeBox = false, MinimizeBox = false,
                ShowInTaskbar = false, StartPosition = FormStartPosition.CenterScreen, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink })
            {
                var table = new TableLayoutPanel { AutoSize = true, ColumnCount = 2, Padding = new Padding(12) };
                Icon sysIcon = GetIcon(icon);
                if (sysIcon != null)
                    table.Controls.Add(new PictureBox { Image = sysIcon.ToBitmap(), Size = new Size(32, 32), Margin = new Padding(0, 0, 12, 0) }, 0, 0);
                // With allowHtmlText True this stub only strips <b> and </b> and shows plain text
                // in a Label, while DevExpress renders the HTML formatting, bold included.
                string shown = allowHtmlText == DefaultBoolean.True ? text?.Replace("<b>", "").Replace("</b>", "") : text;
                table.Controls.Add(new Label { Text = shown, AutoSize = true, MaximumSize = new Size(420, 0) }, 1, 0);
                var panel = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.LeftToRight, Anchor = AnchorStyles.Right, Margin = new Padding(0, 12, 0, 0) };
                foreach (var result in results)
                    panel.Controls.Add(new Button { Text = Localizer.Active.GetLocalizedString(GetStringId(result)), DialogResult = result, Width = 80 });
                table.Controls.Add(panel, 0, 1);
                table.SetColumnSpan(panel, 2);
                form.Controls.Add(table);

                int index = defaultButton == MessageBoxDefaultButton.Button3 ? 2 : defaultButton == MessageBoxDefaultButton.Button2 ? 1 : 0;
                var accept = (Button)panel.Controls[Math.Min(index, results.Length - 1)];
                form.AcceptButton = accept;
                form.Shown += (s, e) => accept.Focus();
                if (Array.IndexOf(results, DialogResult.Cancel) >= 0)
                    form.CancelButton = (Button)panel.Controls[Array.IndexOf(results, DialogResult.Cancel)];
                var answer = form.ShowDialog();
                return answer == DialogResult.Cancel && form.CancelButton == null ? DialogResult.None : answer;
            }
        }

        private static StringId GetStringId(DialogResult result)
        {
            return (StringId)Enum.Parse(typeof(StringId), "XtraMessageBox" + result + "ButtonText");
        }

        private static Icon GetIcon(MessageBoxIcon icon)
        {
            switch (icon)
            {
                case MessageBoxIcon.Error: return SystemIcons.Error;
                case MessageBoxIcon.Warning: return SystemIcons.Warning;
                case MessageBoxIcon.Question: return SystemIcons.Question;
                case MessageBoxIcon.Information: return SystemIcons.Information;
                default: return null;
            }
        }
    }
}

namespace DevExpress.XtraWaitForm
{
    /// <summary>A wait panel: a moving bar over its caption and description.</summary>
    public class ProgressPanel : Control
    {
        private readonly Timer _timer = new Timer { Interval = 80 };
        private int _step;

        public ProgressPanel()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint, true);
            _timer.Tick += (s, e) => { _step = (_step + 1) % 20; Invalidate(); };
        }

        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public int BarAnimationElementThickness { get; set; } = 2;
        public BorderStyles BorderStyle { get; set; }
        public string Caption { get; set; } = "";
        public string Description { get; set; } = "";

        protected override void OnVisibleChanged(EventArgs e)
        {
            _timer.Enabled = Visible;
            base.OnVisibleChanged(e);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            var g = e.Graphics;
            var back = AppearanceObject.Back(SystemColors.Control, Appearance);
            if (back.A > 0) using (var b = new SolidBrush(back)) g.FillRectangle(b, ClientRectangle);
            if (BorderStyle != BorderStyles.NoBorder)
                g.DrawRectangle(SystemPens.ControlDark, 0, 0, Width - 1, Height - 1);
            // the bar: a short piece moving along a line under the texts
            int barY = Height - 12, width = Width - 24, piece = width / 4;
            using (var pen = new Pen(SystemColors.Highlight, Math.Max(1, BarAnimationElementThickness)))
                g.DrawLine(pen, 12 + (width - piece) * _step / 19, barY, 12 + (width - piece) * _step / 19 + piece, barY);
            var fore = AppearanceObject.Fore(SystemColors.ControlText, Appearance);
            using (var bold = new Font(Font.FontFamily, Font.Size + 2, FontStyle.Bold))
            using (var brush = new SolidBrush(fore))
            {
                g.DrawString(Caption, bold, brush, 12, 8);
                g.DrawString(Description, Font, brush, 12, 12 + bold.Height);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _timer.Dispose();
            base.Dispose(disposing);
        }
    }
}
