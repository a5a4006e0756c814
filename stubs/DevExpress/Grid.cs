// Stand-in for DevExpress WinForms controls: the grid control and its tile view.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;

namespace DevExpress.XtraGrid
{
    /// <summary>Shows the rows of its DataSource through its MainView.</summary>
    public class GridControl : Control, ISupportInitialize
    {
        public const int InvalidRowHandle = int.MinValue;
        private object _dataSource;
        private IBindingList _bound;
        private BaseView _mainView;
        internal readonly VScrollBar ScrollBar = new VScrollBar { Dock = DockStyle.Right, Visible = false };

        public GridControl()
        {
            SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
            BackColor = SystemColors.Window;
            Controls.Add(ScrollBar);
            ScrollBar.ValueChanged += (s, e) => Invalidate();
        }

        public object DataSource
        {
            get { return _dataSource; }
            set
            {
                if (_bound != null) _bound.ListChanged -= OnListChanged;
                _dataSource = value;
                _bound = List as IBindingList;
                if (_bound != null) _bound.ListChanged += OnListChanged;
                _mainView?.DataChanged(true);
            }
        }

        internal IList List => _dataSource is IListSource source ? source.GetList() : _dataSource as IList;

        public BaseView MainView
        {
            get { return _mainView; }
            set { _mainView = value; if (value != null) value.GridControl = this; }
        }

        public ToolTipController ToolTipController { get; set; }
        public List<BaseView> ViewCollection { get; } = new List<BaseView>();

        public void RefreshDataSource() { _mainView?.DataChanged(false); }

        private void OnListChanged(object sender, ListChangedEventArgs e)
        {
            _mainView?.DataChanged(e.ListChangedType == ListChangedType.Reset);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            _mainView?.Draw(e.Graphics);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            Focus();
            _mainView?.Click(e.Location);
            base.OnMouseDown(e);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            _mainView?.Hover(e.Location);
            ToolTipController?.MouseMoved(this, e.Location);
            base.OnMouseMove(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            _mainView?.Hover(new Point(-1, -1));
            ToolTipController?.Hide(this);
            base.OnMouseLeave(e);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            if (ScrollBar.Visible)
                ScrollBar.Value = Math.Max(0, Math.Min(ScrollBar.Maximum - ScrollBar.LargeChange + 1, ScrollBar.Value - e.Delta / 4));
            base.OnMouseWheel(e);
        }

        protected override void OnResize(EventArgs e) { base.OnResize(e); _mainView?.Layout(); }
        protected override void OnEnabledChanged(EventArgs e) { base.OnEnabledChanged(e); Invalidate(); }

        public void BeginInit() { }
        public void EndInit() { _mainView?.Layout(); }
    }
}

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumn
    {
        public string FieldName { get; set; }
        public string Name { get; set; }
        public bool Visible { get; set; }
        public int VisibleIndex { get; set; } = -1;
    }

    public class TileViewColumn : GridColumn { }
}

namespace DevExpress.XtraGrid.Views.Base
{
    public enum GridAnimationType { Default, NeverAnimate, AnimateAllContent, AnimateFocusedItem }

    /// <summary>
    /// Nothing in this stub shows a find panel, so AllowFindPanel has no effect; in DevExpress it
    /// lets the user open the find panel.
    /// </summary>
    public class ColumnViewOptionsFind { public bool AllowFindPanel { get; set; } = true; }
    /// <summary>
    /// AnimationType is never read here and nothing is animated, whereas DevExpress uses it to
    /// choose which view content animates.
    /// </summary>
    public class ColumnViewOptionsView { public GridAnimationType AnimationType { get; set; } }

    public class CustomDrawEventArgs : EventArgs
    {
        public CustomDrawEventArgs(Graphics graphics, Rectangle bounds, AppearanceObject appearance) { Graphics = graphics; Bounds = bounds; Appearance = appearance; }
        public Graphics Graphics { get; }
        public Rectangle Bounds { get; }
        public AppearanceObject Appearance { get; }
    }

    public delegate void CustomDrawEventHandler(object sender, CustomDrawEventArgs e);

    /// <summary>
    /// Carries no data in this stub, while DevExpress's version gives the previous and new focused
    /// row handles.
    /// </summary>
    public class FocusedRowChangedEventArgs : EventArgs
    {
    }

    public delegate void FocusedRowChangedEventHandler(object sender, FocusedRowChangedEventArgs e);

    /// <summary>A view of the grid's rows; row handles are data-source indexes (no sorting or grouping).</summary>
    public abstract class BaseView : Component, ISupportInitialize
    {
        private int _focused = GridControl.InvalidRowHandle;
        private object _focusedRow;

        public GridControl GridControl { get; set; }
        public string Name { get; set; }
        public List<GridColumn> Columns { get; } = new List<GridColumn>();
        public ColumnViewOptionsFind OptionsFind { get; } = new ColumnViewOptionsFind();
        public ColumnViewOptionsView OptionsView { get; } = new ColumnViewOptionsView();

        public event FocusedRowChangedEventHandler FocusedRowChanged;
        public event CustomDrawEventHandler CustomDrawEmptyForeground;

        internal IList List => GridControl?.List;
        public int RowCount => List?.Count ?? 0;

        public int FocusedRowHandle
        {
            get { return _focused; }
            set { SetFocus(IsValid(value) ? value : GridControl.InvalidRowHandle, false); }
        }

        private bool IsValid(int rowHandle) => rowHandle >= 0 && rowHandle < RowCount;

        private void SetFocus(int rowHandle, bool force)
        {
            int previous = _focused;
            object row = IsValid(rowHandle) ? List[rowHandle] : null;
            bool changed = previous != rowHandle || force || !ReferenceEquals(row, _focusedRow);
            _focused = rowHandle;
            _focusedRow = row;
            Layout();
            if (changed) FocusedRowChanged?.Invoke(this, new FocusedRowChangedEventArgs());
        }

        public int GetRowHandle(int dataSourceIndex) => IsValid(dataSourceIndex) ? dataSourceIndex : GridControl.InvalidRowHandle;
        public int GetDataSourceRowIndex(int rowHandle) => IsValid(rowHandle) ? rowHandle : -1;
        public int GetFocusedDataSourceRowIndex() => GetDataSourceRowIndex(_focused);

        /// <summary>A new list focuses its first row; a changed one keeps the focus within its rows.</summary>
        internal void DataChanged(bool newList)
        {
            if (newList) SetFocus(RowCount > 0 ? 0 : GridControl.InvalidRowHandle, true);
            else SetFocus(RowCount == 0 ? GridControl.InvalidRowHandle : Math.Max(0, Math.Min(_focused, RowCount - 1)), false);
            GridControl?.Invalidate();
        }

        internal object GetValue(int rowHandle, GridColumn column)
        {
            object row = List[rowHandle];
            return column?.FieldName == null ? null : TypeDescriptor.GetProperties(row)[column.FieldName]?.GetValue(row);
        }

        protected void RaiseCustomDrawEmptyForeground(CustomDrawEventArgs e) => CustomDrawEmptyForeground?.Invoke(this, e);

        internal abstract void Draw(Graphics g);
        internal abstract void Click(Point p);
        internal abstract void Hover(Point p);
        internal abstract void Layout();

        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace DevExpress.XtraGrid.Views.Tile
{
    public class TileItemElementAppearances
    {
        public AppearanceObject Normal { get; } = new AppearanceObject();
        public AppearanceObject Hovered { get; } = new AppearanceObject();
        public AppearanceObject Pressed { get; } = new AppearanceObject();
    }

    /// <summary>One part of the tile template: where a column's value is drawn.</summary>
    public class TileViewItemElement
    {
        public GridColumn Column { get; set; }
        /// <summary>
        /// Text, ImageAlignment, ImageToTextIndent and TextAlignment are not read by the stub. An
        /// element without a Column therefore draws an empty string, whereas DevExpress shows its
        /// Text, and images are drawn at the element's top-left corner, cropped to its bounds.
        /// </summary>
        public string Text { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public int AnchorIndent { get; set; } = 6;
        public AnchorAlignment AnchorAlignment { get; set; }
        public int AnchorElementIndex { get; set; } = -1;
        public TileItemContentAlignment ImageAlignment { get; set; }
        public int ImageToTextIndent { get; set; }
        public TileItemContentAlignment TextAlignment { get; set; }
        public bool StretchVertical { get; set; }
        public TileItemElementAppearances Appearance { get; } = new TileItemElementAppearances();
    }

    public class TileViewAppearances
    {
        public AppearanceObject ItemNormal { get; } = new AppearanceObject();
        public AppearanceObject ItemHovered { get; } = new AppearanceObject();
        /// <summary>
        /// Never read in this stub: no pressed state is drawn, unlike DevExpress.
        /// </summary>
        public AppearanceObject ItemPressed { get; } = new AppearanceObject();
        public AppearanceObject ItemFocused { get; } = new AppearanceObject();
    }

    public class TileViewOptionsTiles
    {
        /// <summary>
        /// Layout and drawing here read only HorizontalContentAlignment (Center or not),
        /// IndentBetweenItems, ItemBorderVisibility (Never or not), ItemSize and Padding.
        /// Orientation, VerticalContentAlignment, AllowPressAnimation and ShowGroupText are
        /// ignored. Tiles always stack in one column, where DevExpress would arrange them by
        /// Orientation.
        /// </summary>
        public bool AllowPressAnimation { get; set; } = true;
        public HorzAlignment HorizontalContentAlignment { get; set; }
        public VertAlignment VerticalContentAlignment { get; set; }
        public int IndentBetweenItems { get; set; } = 6;
        public TileItemBorderVisibility ItemBorderVisibility { get; set; }
        public Size ItemSize { get; set; } = new Size(248, 120);
        public Orientation Orientation { get; set; } = Orientation.Horizontal;
        public Padding Padding { get; set; } = new Padding(6);
        public bool ShowGroupText { get; set; } = true;
    }

    public class TileItemElementViewInfo
    {
        public Rectangle EntireElementBounds { get; internal set; }
    }

    public class TileViewItemInfo
    {
        public Rectangle Bounds { get; internal set; }
        public List<TileItemElementViewInfo> Elements { get; } = new List<TileItemElementViewInfo>();
    }

    public class TileViewHitInfo
    {
        public int RowHandle { get; internal set; } = GridControl.InvalidRowHandle;
        public TileViewItemInfo ItemInfo { get; internal set; }
    }

    /// <summary>Shows each row as a tile laid out by TileTemplate.</summary>
    public class TileView : BaseView
    {
        private const int ContentPadding = 8;
        private int _hovered = GridControl.InvalidRowHandle;

        public TileViewAppearances Appearance { get; } = new TileViewAppearances();
        public TileViewOptionsTiles OptionsTiles { get; } = new TileViewOptionsTiles();
        public List<TileViewItemElement> TileTemplate { get; } = new List<TileViewItemElement>();
        public Color FocusBorderColor { get; set; } = Color.Empty;

        private int Offset => GridControl != null && GridControl.ScrollBar.Visible ? GridControl.ScrollBar.Value : 0;

        private Rectangle TileBounds(int rowHandle)
        {
            var o = OptionsTiles;
            Rectangle area = GridControl.ClientRectangle;
            if (GridControl.ScrollBar.Visible) area.Width -= GridControl.ScrollBar.Width;
            // tiles one under the other (the configurator's Vertical orientation)
            int x = o.HorizontalContentAlignment == HorzAlignment.Center ? area.X + (area.Width - o.ItemSize.Width) / 2 : area.X + o.Padding.Left;
            return new Rectangle(x, area.Y + o.Padding.Top + rowHandle * (o.ItemSize.Height + o.IndentBetweenItems) - Offset, o.ItemSize.Width, o.ItemSize.Height);
        }

        /// <summary>Element bounds: anchored ones follow their anchor element, the others sit in the tile's corner.</summary>
        private TileViewItemInfo ItemInfo(int rowHandle)
        {
            var info = new TileViewItemInfo { Bounds = TileBounds(rowHandle) };
            var content = Rectangle.Inflate(info.Bounds, -ContentPadding, -ContentPadding);
            foreach (var element in TileTemplate)
            {
                var r = new Rectangle(content.X, content.Y, element.Width, element.Height);
                if (element.AnchorElementIndex >= 0 && element.AnchorElementIndex < info.Elements.Count)
                {
                    var a = info.Elements[element.AnchorElementIndex].EntireElementBounds;
                    if (element.AnchorAlignment == AnchorAlignment.Right) r.Location = new Point(a.Right + element.AnchorIndent, a.Y);
                    else if (element.AnchorAlignment == AnchorAlignment.Bottom) r.Location = new Point(a.X, a.Bottom + element.AnchorIndent);
                }
                if (element.StretchVertical) r.Height = content.Bottom - r.Y;
                if (r.Width == 0) r.Width = content.Right - r.X;
                info.Elements.Add(new TileItemElementViewInfo { EntireElementBounds = r });
            }
            return info;
        }

        public TileViewHitInfo CalcHitInfo(Point pt)
        {
            var hit = new TileViewHitInfo();
            for (int i = 0; GridControl != null && i < RowCount; i++)
            {
                var info = ItemInfo(i);
                if (info.Bounds.Contains(pt)) { hit.RowHandle = i; hit.ItemInfo = info; break; }
            }
            return hit;
        }

        internal override void Layout()
        {
            if (GridControl == null) return;
            var o = OptionsTiles;
            var bar = GridControl.ScrollBar;
            int height = o.Padding.Vertical + RowCount * (o.ItemSize.Height + o.IndentBetweenItems) - o.IndentBetweenItems;
            bool needed = RowCount > 0 && height > GridControl.ClientSize.Height;
            if (needed)
            {
                bar.Maximum = height;
                bar.LargeChange = Math.Max(1, GridControl.ClientSize.Height);
                bar.SmallChange = o.ItemSize.Height / 2;
                if (FocusedRowHandle >= 0)
                {
                    // keep the focused tile in sight
                    int top = o.Padding.Top + FocusedRowHandle * (o.ItemSize.Height + o.IndentBetweenItems);
                    int value = Math.Min(bar.Value, top);
                    value = Math.Max(value, top + o.ItemSize.Height - GridControl.ClientSize.Height + o.Padding.Bottom);
                    bar.Value = Math.Max(0, Math.Min(value, height - bar.LargeChange));
                }
                else if (bar.Value > height - bar.LargeChange) bar.Value = Math.Max(0, height - bar.LargeChange);
            }
            else bar.Value = 0;
            bar.Visible = needed;
            GridControl.Invalidate();
        }

        internal override void Click(Point p)
        {
            var hit = CalcHitInfo(p);
            if (hit.ItemInfo != null) FocusedRowHandle = hit.RowHandle;
        }

        internal override void Hover(Point p)
        {
            int hovered = CalcHitInfo(p).RowHandle;
            if (hovered != _hovered) { _hovered = hovered; GridControl?.Invalidate(); }
        }

        internal override void Draw(Graphics g)
        {
            var grid = GridControl;
            if (RowCount == 0)
            {
                RaiseCustomDrawEmptyForeground(new CustomDrawEventArgs(g, grid.ClientRectangle, new AppearanceObject { Font = grid.Font }));
                return;
            }
            for (int i = 0; i < RowCount; i++)
            {
                var info = ItemInfo(i);
                if (!info.Bounds.IntersectsWith(grid.ClientRectangle)) continue;
                bool focused = i == FocusedRowHandle, hovered = i == _hovered;
                var state = focused ? Appearance.ItemFocused : hovered ? Appearance.ItemHovered : null;
                using (var back = new SolidBrush(AppearanceObject.Back(Color.FromArgb(240, 240, 240), state, Appearance.ItemNormal)))
                    g.FillRectangle(back, info.Bounds);
                var border = state != null && state.Options.UseBorderColor ? state : Appearance.ItemNormal;
                if ((focused || OptionsTiles.ItemBorderVisibility != TileItemBorderVisibility.Never) && border.Options.UseBorderColor)
                    using (var pen = new Pen(border.BorderColor)) g.DrawRectangle(pen, info.Bounds.X, info.Bounds.Y, info.Bounds.Width - 1, info.Bounds.Height - 1);
                if (focused && grid.Focused && FocusBorderColor.A > 0)
                    using (var pen = new Pen(FocusBorderColor) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dot })
                        g.DrawRectangle(pen, Rectangle.Inflate(info.Bounds, -2, -2));

                for (int e = 0; e < TileTemplate.Count; e++)
                {
                    var element = TileTemplate[e];
                    var bounds = info.Elements[e].EntireElementBounds;
                    object value = GetValue(i, element.Column);
                    if (value is Image image)
                    {
                        g.DrawImage(image, new Rectangle(bounds.Location, new Size(Math.Min(image.Width, bounds.Width), Math.Min(image.Height, bounds.Height))));
                        continue;
                    }
                    var elementState = hovered ? element.Appearance.Hovered : null;
                    var font = AppearanceObject.GetFont(grid.Font, elementState, element.Appearance.Normal, state, Appearance.ItemNormal);
                    var color = grid.Enabled ? AppearanceObject.Fore(SystemColors.ControlText, elementState, element.Appearance.Normal, state, Appearance.ItemNormal) : SystemColors.GrayText;
                    var trimming = (elementState ?? element.Appearance.Normal).Options.UseTextOptions ? (elementState ?? element.Appearance.Normal).TextOptions.Trimming : Trimming.Default;
                    DrawText(g, value?.ToString() ?? "", font, color, bounds, trimming);
                }
            }
        }

        /// <summary>Draws text line by line; &lt;b&gt;...&lt;/b&gt; parts are bold.</summary>
        private static void DrawText(Graphics g, string text, Font font, Color color, Rectangle bounds, Trimming trimming)
        {
            var format = new StringFormat(StringFormat.GenericTypographic) { FormatFlags = StringFormatFlags.NoWrap | StringFormatFlags.MeasureTrailingSpaces };
            if (trimming == Trimming.EllipsisCharacter) format.Trimming = StringTrimming.EllipsisCharacter;
            var state = g.Save();
            g.SetClip(bounds);
            using (var brush = new SolidBrush(color))
            using (var bold = new Font(font, FontStyle.Bold))
            {
                float y = bounds.Y;
                foreach (string line in text.Replace("\r", "").Split('\n'))
                {
                    float x = bounds.X;
                    bool isBold = false;
                    foreach (string part in Regex.Split(line, "(</?b>)"))
                    {
                        if (part == "<b>" || part == "</b>") { isBold = part == "<b>"; continue; }
                        var f = isBold ? bold : font;
                        g.DrawString(part, f, brush, new RectangleF(x, y, bounds.Right - x, f.Height), format);
                        x += g.MeasureString(part, f, PointF.Empty, format).Width;
                    }
                    y += font.Height;
                }
            }
            g.Restore(state);
        }
    }
}
