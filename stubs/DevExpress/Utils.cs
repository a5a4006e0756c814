// Stand-in for DevExpress WinForms controls: appearances, tooltips, image collections and look and feel.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False, Default }
    public enum HorzAlignment { Default, Near, Center, Far }
    public enum VertAlignment { Default, Top, Center, Bottom }
    public enum AnchorAlignment { Default, Left, Top, Right, Bottom }
    public enum Trimming { Default, None, Character, Word, EllipsisCharacter, EllipsisWord, EllipsisPath }

    public class AppearanceOptions
    {
        public bool UseBackColor { get; set; }
        public bool UseBorderColor { get; set; }
        public bool UseForeColor { get; set; }
        public bool UseFont { get; set; }
        public bool UseTextOptions { get; set; }
    }

    public class TextOptions
    {
        public Trimming Trimming { get; set; }
    }

    public class AppearanceObject
    {
        public Color BackColor { get; set; }
        public Color BorderColor { get; set; }
        public Color ForeColor { get; set; }
        public Font Font { get; set; }
        public AppearanceOptions Options { get; } = new AppearanceOptions();
        public TextOptions TextOptions { get; } = new TextOptions();

        // The first appearance that uses a value gives it, else the fallback.
        internal static Color Back(Color fallback, params AppearanceObject[] a) => a.FirstOrDefault(x => x != null && x.Options.UseBackColor)?.BackColor ?? fallback;
        internal static Color Fore(Color fallback, params AppearanceObject[] a) => a.FirstOrDefault(x => x != null && x.Options.UseForeColor)?.ForeColor ?? fallback;
        internal static Font GetFont(Font fallback, params AppearanceObject[] a) => a.FirstOrDefault(x => x != null && x.Options.UseFont && x.Font != null)?.Font ?? fallback;
    }

    public class ToolTipItem
    {
        public string Text { get; set; }
    }

    public class SuperToolTip
    {
        public List<ToolTipItem> Items { get; } = new List<ToolTipItem>();
    }

    public class ToolTipControlInfo
    {
        public ToolTipControlInfo(object @object, string text) { Object = @object; Text = text; }
        public object Object { get; set; }
        public string Text { get; set; }
        public SuperToolTip SuperTip { get; set; }
    }

    public class ToolTipControllerGetActiveObjectInfoEventArgs : EventArgs
    {
        public ToolTipControllerGetActiveObjectInfoEventArgs(Control control, Point position) { SelectedControl = control; ControlMousePosition = position; }
        public Control SelectedControl { get; }
        public Point ControlMousePosition { get; }
        public ToolTipControlInfo Info { get; set; }
    }

    public delegate void ToolTipControllerGetActiveObjectInfoEventHandler(object sender, ToolTipControllerGetActiveObjectInfoEventArgs e);

    /// <summary>Asks GetActiveObjectInfo for the object under the mouse of a control and shows its tip.</summary>
    public class ToolTipController : Component
    {
        private ToolTip _tip;
        private object _shown;

        public ToolTipController() { }
        public ToolTipController(IContainer container) { container?.Add(this); }

        public event ToolTipControllerGetActiveObjectInfoEventHandler GetActiveObjectInfo;

        internal void MouseMoved(Control control, Point position)
        {
            var args = new ToolTipControllerGetActiveObjectInfoEventArgs(control, position);
            GetActiveObjectInfo?.Invoke(this, args);
            if (args.Info == null) { Hide(control); return; }
            if (Equals(args.Info.Object, _shown)) return;
            // A SuperToolTip with items wins over the plain Text, and its item texts are joined
            // one per line into a plain WinForms tip; DevExpress instead draws a super tip as
            // separate formatted items.
            string text = args.Info.SuperTip != null && args.Info.SuperTip.Items.Count > 0
                ? string.Join("\n", args.Info.SuperTip.Items.Select(i => i.Text)) : args.Info.Text;
            if (string.IsNullOrEmpty(text)) { Hide(control); return; }
            if (_tip == null) _tip = new ToolTip();
            _shown = args.Info.Object;
            // The tip shows at once, 12 pixels right of and 16 below the mouse; this stub waits
            // for no initial delay, unlike the DevExpress controller, which waits its InitialDelay
            // before showing a tip.
            _tip.Show(text, control, position.X + 12, position.Y + 16);
        }

        internal void Hide(Control control)
        {
            _shown = null;
            _tip?.Hide(control);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _tip?.Dispose();
            base.Dispose(disposing);
        }
    }

    /// <summary>Designer-serialized image data; the resources here hold none.</summary>
    [Serializable]
    public class ImageCollectionStreamer { }

    public class ImageCollectionImages : List<Image>
    {
        private readonly Dictionary<int, string> _keys = new Dictionary<int, string>();
        public void SetKeyName(int index, string name) { _keys[index] = name; }
    }

    public class ImageCollection : Component, ISupportInitialize
    {
        public ImageCollection() { }
        public ImageCollection(IContainer container) { container?.Add(this); }

        public Size ImageSize { get; set; } = new Size(16, 16);
        public ImageCollectionStreamer ImageStream { get; set; }
        public ImageCollectionImages Images { get; } = new ImageCollectionImages();

        public void InsertImage(Image image, string name, Type resourceType, int index)
        {
            Images.Insert(Math.Min(index, Images.Count), image);
            Images.SetKeyName(Math.Min(index, Images.Count - 1), name);
        }

        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace DevExpress.LookAndFeel
{
    public enum LookAndFeelStyle { Flat, UltraFlat, Style3D, Office2003, WindowsXP, Skin }

    public class UserLookAndFeel
    {
        public LookAndFeelStyle Style { get; set; } = LookAndFeelStyle.Skin;
        public bool UseDefaultLookAndFeel { get; set; } = true;
    }
}
