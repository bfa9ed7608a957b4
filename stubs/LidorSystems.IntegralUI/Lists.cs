// Stand-in for LidorSystems.IntegralUI.Lists (see Style.cs): a list view and a list box. Both are
// a Panel with a border around a ContentPanel on which the rows are drawn.
// In the list view, column i shows sub-item i of each row: the rows are built as an empty item
// with one sub-item per column. A sub-item can show a picture and host a control (the settings
// windows put small buttons there). A click on a row selects it; a click on a sub-item of the
// selected row, or on the control it hosts, selects that sub-item. Dragging the edge of a column
// header resizes the column.
// The list box draws its items with check boxes; a click on a box ticks it, a click elsewhere
// selects the item, and every change of an item's Checked raises AfterCheck.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using LidorSystems.IntegralUI.Controls.Style;
using LidorSystems.IntegralUI.Lists.Style;

namespace LidorSystems.IntegralUI.Lists
{
    public enum ColumnContentType { Text, Image }

    // The area inside a list's border; the list draws on it and handles its mouse. Its scroll bar
    // shows when the rows are taller than the area.
    internal class ContentArea : Panel
    {
        public readonly VScrollBar ScrollBar = new VScrollBar { Dock = DockStyle.Right, Visible = false };

        public ContentArea()
        {
            DoubleBuffered = true;
            ResizeRedraw = true;
            Controls.Add(ScrollBar);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            if (!ScrollBar.Visible) return;
            int value = ScrollBar.Value - Math.Sign(e.Delta) * ScrollBar.SmallChange;
            ScrollBar.Value = Math.Max(0, Math.Min(ScrollBar.Maximum - ScrollBar.LargeChange + 1, value));
        }
    }

    // What ListView and ListBox share: the border, the content panel and its scrolling.
    public abstract class ListControl : Panel, ISupportInitialize
    {
        private readonly ContentArea content = new ContentArea();

        protected ListControl()
        {
            DoubleBuffered = true;
            content.Bounds = new Rectangle(3, 3, Width - 6, Height - 6);
            content.Paint += (s, e) => PaintContent(e.Graphics);
            content.MouseDown += (s, e) => ContentMouseDown(e);
            content.MouseMove += (s, e) => ContentMouseMove(e);
            content.MouseUp += (s, e) => ContentMouseUp(e);
            content.DoubleClick += (s, e) => OnDoubleClick(e);
            content.ScrollBar.SmallChange = 20;
            content.ScrollBar.ValueChanged += (s, e) => UpdateCurrentView();
            Controls.Add(content);
        }

        public Panel ContentPanel => content;

        protected int ScrollY => -content.ScrollBar.Value;
        protected bool CanScroll { get; set; } = true;

        public void BeginInit() { }
        public void EndInit() { UpdateCurrentView(); }

        // Lays the rows out again and redraws them.
        public virtual void UpdateCurrentView()
        {
            VScrollBar bar = content.ScrollBar;
            int overflow = ContentHeight - content.ClientSize.Height;
            bar.Visible = CanScroll && overflow > 0;
            bar.LargeChange = Math.Max(1, content.ClientSize.Height);
            bar.Maximum = Math.Max(0, ContentHeight - 1);
            bar.Value = bar.Visible ? Math.Min(bar.Value, overflow) : 0;
            content.Invalidate();
        }

        protected abstract int ContentHeight { get; }
        protected abstract Color BorderColor { get; }
        protected abstract void PaintContent(Graphics g);
        protected abstract void ContentMouseDown(MouseEventArgs e);
        protected virtual void ContentMouseMove(MouseEventArgs e) { }
        protected virtual void ContentMouseUp(MouseEventArgs e) { }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            content.Bounds = new Rectangle(3, 3, Math.Max(0, Width - 6), Math.Max(0, Height - 6));
            UpdateCurrentView();
            Invalidate();
        }

        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);
            content.Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            using (var pen = new Pen(BorderColor))
                e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1);
        }
    }

    public class ListView : ListControl
    {
        private const int HeaderHeight = 24;
        private const int RowHeight = 22;
        private const int ResizeMargin = 3;
        private readonly ToolTip toolTip = new ToolTip();
        private ListViewItem selectedItem;
        private ListViewItem hoveredItem;
        private ListViewColumn resizing;
        private int resizeStartX;
        private int resizeStartWidth;

        public ListView()
        {
            Columns = new ListViewColumnCollection(this);
            Items = new ListViewItemCollection(this);
        }

        public event EventHandler<ObjectCancelEventArgs> BeforeSelect;
        public event EventHandler<ObjectEventArgs> AfterSelect;
        public event EventHandler<ObjectEventArgs> AfterSubItemSelect;
        public event EventHandler<ObjectEventArgs> ColumnResized;

        public ListViewColumnCollection Columns { get; }
        public ListViewItemCollection Items { get; }
        public ListViewColorStyle ColorStyle { get; set; } = new ListViewColorStyle();
        public ListColumnColorStyle NormalColumnStyle { get; set; } = new ListColumnColorStyle();
        public ListColumnColorStyle SelectedColumnStyle { get; set; } = new ListColumnColorStyle();
        public bool Footer { get; set; }
        public ListViewItem SelectedItem => selectedItem;
        public ListViewSubItem SelectedSubItem { get; set; }

        protected override int ContentHeight => HeaderHeight + Items.Count * RowHeight;
        protected override Color BorderColor => ColorStyle.BorderColor;

        // Places the controls the sub-items host in their cells; those of rows scrolled under the
        // header are hidden.
        public override void UpdateCurrentView()
        {
            base.UpdateCurrentView();
            for (int row = 0; row < Items.Count; row++)
            {
                ListViewItem item = Items[row];
                int top = HeaderHeight + row * RowHeight + ScrollY;
                for (int col = 0; col < item.SubItems.Count; col++)
                {
                    Control control = item.SubItems[col].Control;
                    if (control == null) continue;
                    if (control.Parent != ContentPanel)
                    {
                        ListViewSubItem subItem = item.SubItems[col];
                        ContentPanel.Controls.Add(control);
                        control.Click += (s, e) => ClickCell(subItem.Item, subItem);
                    }
                    Rectangle cell = CellBounds(col, top);
                    control.Location = new Point(cell.X + (cell.Width - control.Width) / 2, cell.Y + (cell.Height - control.Height) / 2);
                    control.Visible = col < Columns.Count && top >= HeaderHeight;
                    if (control is ButtonBase button) button.Image = item.SubItems[col].Image;
                }
            }
        }

        internal void Removed(ListViewItem item)
        {
            foreach (ListViewSubItem subItem in item.SubItems)
                if (subItem.Control != null) ContentPanel.Controls.Remove(subItem.Control);
            if (item == selectedItem)
            {
                selectedItem = null;
                SelectedSubItem = null;
            }
            UpdateCurrentView();
        }

        private Rectangle CellBounds(int column, int top)
        {
            int left = 0;
            for (int i = 0; i < column && i < Columns.Count; i++) left += Columns[i].Width;
            int width = column < Columns.Count ? Columns[column].Width : 0;
            return new Rectangle(left, top, width, RowHeight);
        }

        private int ColumnAt(int x)
        {
            int left = 0;
            for (int i = 0; i < Columns.Count; i++)
            {
                left += Columns[i].Width;
                if (x < left) return i;
            }
            return -1;
        }

        private ListViewColumn ColumnEdgeAt(int x)
        {
            int left = 0;
            foreach (ListViewColumn column in Columns)
            {
                left += column.Width;
                if (Math.Abs(x - left) <= ResizeMargin) return column;
            }
            return null;
        }

        private ListViewItem ItemAt(int y)
        {
            if (y < HeaderHeight) return null;
            int row = (y - HeaderHeight - ScrollY) / RowHeight;
            return row < Items.Count ? Items[row] : null;
        }

        // The first click on a row selects it; BeforeSelect can cancel that while SelectedItem is
        // still the row being left. A click on a sub-item of the selected row selects the sub-item.
        private void ClickCell(ListViewItem item, ListViewSubItem subItem)
        {
            if (item != selectedItem)
            {
                var before = new ObjectCancelEventArgs(item);
                BeforeSelect?.Invoke(this, before);
                if (before.Cancel) return;
                selectedItem = item;
                SelectedSubItem = null;
                AfterSelect?.Invoke(this, new ObjectEventArgs(item));
                UpdateCurrentView();
                return;
            }
            if (subItem == null) return;
            SelectedSubItem = subItem;
            AfterSubItemSelect?.Invoke(this, new ObjectEventArgs(subItem));
            UpdateCurrentView();
        }

        protected override void ContentMouseDown(MouseEventArgs e)
        {
            if (e.Y < HeaderHeight)
            {
                resizing = ColumnEdgeAt(e.X);
                resizeStartX = e.X;
                resizeStartWidth = resizing?.Width ?? 0;
                return;
            }
            ListViewItem item = ItemAt(e.Y);
            if (item == null) return;
            int column = ColumnAt(e.X);
            ClickCell(item, column >= 0 && column < item.SubItems.Count ? item.SubItems[column] : null);
        }

        protected override void ContentMouseMove(MouseEventArgs e)
        {
            if (resizing != null)
            {
                resizing.Width = Math.Max(0, resizeStartWidth + e.X - resizeStartX);
                return;
            }
            ContentPanel.Cursor = e.Y < HeaderHeight && ColumnEdgeAt(e.X) != null ? Cursors.VSplit : Cursors.Default;
            ListViewItem item = ItemAt(e.Y);
            if (item == hoveredItem) return;
            hoveredItem = item;
            toolTip.SetToolTip(ContentPanel, item?.ToolTip);
        }

        protected override void ContentMouseUp(MouseEventArgs e)
        {
            if (resizing == null) return;
            ListViewColumn column = resizing;
            resizing = null;
            ColumnResized?.Invoke(this, new ObjectEventArgs(column));
        }

        protected override void PaintContent(Graphics g)
        {
            int left = 0;
            using (var header = new SolidBrush(NormalColumnStyle.HeaderColor))
            using (var line = new Pen(ColorStyle.FixedBorderColor))
            {
                g.FillRectangle(header, 0, 0, ContentPanel.Width, HeaderHeight);
                foreach (ListViewColumn column in Columns)
                {
                    var bounds = new Rectangle(left, 0, column.Width, HeaderHeight);
                    TextRenderer.DrawText(g, column.HeaderText, Font, bounds, NormalColumnStyle.HeaderTextColor,
                        TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                    left += column.Width;
                    g.DrawLine(line, left - 1, 0, left - 1, HeaderHeight - 1);
                }
                g.DrawLine(line, 0, HeaderHeight - 1, ContentPanel.Width, HeaderHeight - 1);
            }
            g.SetClip(new Rectangle(0, HeaderHeight, ContentPanel.Width, ContentPanel.Height));
            for (int row = 0; row < Items.Count; row++)
            {
                ListViewItem item = Items[row];
                int top = HeaderHeight + row * RowHeight + ScrollY;
                bool selected = item == selectedItem;
                if (selected) g.FillRectangle(SystemBrushes.GradientInactiveCaption, 0, top, ContentPanel.Width, RowHeight);
                for (int col = 0; col < item.SubItems.Count && col < Columns.Count; col++)
                {
                    ListViewSubItem subItem = item.SubItems[col];
                    Rectangle cell = CellBounds(col, top);
                    if (subItem.Image != null && subItem.Control == null)
                        g.DrawImage(subItem.Image, cell.X + (cell.Width - subItem.Image.Width) / 2, cell.Y + (cell.Height - subItem.Image.Height) / 2);
                    if (Columns[col].ContentType == ColumnContentType.Image) continue;
                    Color color = subItem.StyleFromParent ? ForeColor : (selected ? subItem.SelectedStyle : subItem.NormalStyle).TextColor;
                    TextRenderer.DrawText(g, subItem.Text, Font, cell, color, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                }
            }
        }
    }

    public class ListViewColumn
    {
        private int width = 100;

        internal ListView Owner { get; set; }
        public ColumnContentType ContentType { get; set; }
        public string HeaderText { get; set; } = "";

        public int Width
        {
            get { return width; }
            set { width = value; Owner?.UpdateCurrentView(); }
        }
    }

    public class ListViewColumnCollection : OwnedCollection<ListView, ListViewColumn>
    {
        internal ListViewColumnCollection(ListView owner) : base(owner) { }

        public void AddRange(object[] items)
        {
            foreach (ListViewColumn column in items)
            {
                column.Owner = Owner;
                List.Add(column);
            }
            Owner.UpdateCurrentView();
        }
    }

    public class ListViewItem
    {
        public ListViewItem() { SubItems = new ListViewSubItemCollection(this); }

        internal ListView Owner { get; set; }
        public ListViewSubItemCollection SubItems { get; }
        public string ToolTip { get; set; }

        // Takes the item out of the list that holds it.
        public void Remove() { Owner?.Items.Remove(this); }
    }

    public class ListViewItemCollection : OwnedCollection<ListView, ListViewItem>
    {
        internal ListViewItemCollection(ListView owner) : base(owner) { }

        public void Add(ListViewItem item)
        {
            item.Owner = Owner;
            List.Add(item);
            Owner.UpdateCurrentView();
        }

        public void Remove(ListViewItem item)
        {
            if (!List.Remove(item)) return;
            item.Owner = null;
            Owner.Removed(item);
        }

        public void Clear()
        {
            foreach (ListViewItem item in List.ToArray()) Remove(item);
        }
    }

    public class ListViewSubItem
    {
        private string text = "";
        private Image image;
        private Control control;

        internal ListViewItem Item { get; set; }
        public object Tag { get; set; }
        public bool StyleFromParent { get; set; } = true;
        public ListSubItemStyle NormalStyle { get; } = new ListSubItemStyle();
        public ListSubItemStyle SelectedStyle { get; } = new ListSubItemStyle();

        public string Text
        {
            get { return text; }
            set { text = value; Item?.Owner?.UpdateCurrentView(); }
        }

        public Image Image
        {
            get { return image; }
            set { image = value; Item?.Owner?.UpdateCurrentView(); }
        }

        // A control shown in the sub-item's cell; a click on it selects the sub-item.
        public Control Control
        {
            get { return control; }
            set { control = value; Item?.Owner?.UpdateCurrentView(); }
        }
    }

    public class ListViewSubItemCollection : OwnedCollection<ListViewItem, ListViewSubItem>
    {
        internal ListViewSubItemCollection(ListViewItem item) : base(item) { }

        public void Add(ListViewSubItem subItem)
        {
            subItem.Item = Owner;
            List.Add(subItem);
            Owner.Owner?.UpdateCurrentView();
        }
    }

    public class ListBox : ListControl
    {
        private const int RowHeight = 20;
        private ListBoxItem selectedItem;

        public ListBox()
        {
            Items = new ListBoxItemCollection(this);
            CheckedItems = new CheckedItemCollection(this);
        }

        public event EventHandler<ObjectEventArgs> AfterCheck;

        public ListBoxItemCollection Items { get; }
        public CheckedItemCollection CheckedItems { get; }
        public ListBoxColorStyle ColorStyle { get; } = new ListBoxColorStyle();
        public bool CheckBoxes { get; set; }
        public CheckBoxButtonStyle CheckBoxStyle { get; set; } = new CheckBoxButtonStyle();
        public ListItemColorStyle SelectedItemStyle { get; set; } = new ListItemColorStyle();

        public bool Scrollable
        {
            get { return CanScroll; }
            set { CanScroll = value; UpdateCurrentView(); }
        }

        public ListBoxItem SelectedItem
        {
            get { return selectedItem; }
            set { selectedItem = value; UpdateCurrentView(); }
        }

        protected override int ContentHeight => Items.Count * RowHeight;
        protected override Color BorderColor => SystemColors.ControlDark;

        internal void CheckChanged(ListBoxItem item)
        {
            UpdateCurrentView();
            AfterCheck?.Invoke(this, new ObjectEventArgs(item));
        }

        private Rectangle CheckBoxBounds(int top)
        {
            Size size = CheckBoxStyle.ButtonSize;
            return new Rectangle(2, top + (RowHeight - size.Height) / 2, size.Width, size.Height);
        }

        protected override void ContentMouseDown(MouseEventArgs e)
        {
            if (!Enabled || e.Clicks > 1) return;
            int row = (e.Y - ScrollY) / RowHeight;
            if (row >= Items.Count) return;
            ListBoxItem item = Items[row];
            SelectedItem = item;
            if (CheckBoxes && CheckBoxBounds(row * RowHeight + ScrollY).Contains(e.Location))
                item.Checked = !item.Checked;
        }

        protected override void PaintContent(Graphics g)
        {
            if (ColorStyle.BackColor.A > 0)
                using (var back = new SolidBrush(ColorStyle.BackColor))
                    g.FillRectangle(back, ContentPanel.ClientRectangle);
            for (int row = 0; row < Items.Count; row++)
            {
                ListBoxItem item = Items[row];
                int top = row * RowHeight + ScrollY;
                var bounds = new Rectangle(0, top, ContentPanel.Width, RowHeight);
                if (item == selectedItem)
                    using (var back = new SolidBrush(SelectedItemStyle.BackColor))
                        g.FillRectangle(back, bounds);
                int textLeft = 2;
                if (CheckBoxes)
                {
                    Rectangle box = CheckBoxBounds(top);
                    ControlPaint.DrawCheckBox(g, box, (item.Checked ? ButtonState.Checked : ButtonState.Normal) | (Enabled ? 0 : ButtonState.Inactive));
                    textLeft = box.Right + 4;
                }
                bounds = new Rectangle(textLeft, top, ContentPanel.Width - textLeft, RowHeight);
                TextRenderer.DrawText(g, item.Text, Font, bounds, Enabled ? ForeColor : SystemColors.GrayText,
                    TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
            }
        }
    }

    public class ListBoxItem
    {
        private bool isChecked;
        private bool selected;

        public ListBoxItem() { }
        public ListBoxItem(string text) { Text = text; }

        internal ListBox Owner { get; set; }
        public string Text { get; set; } = "";

        // A change of Checked redraws the list and raises its AfterCheck.
        public bool Checked
        {
            get { return isChecked; }
            set
            {
                if (value == isChecked) return;
                isChecked = value;
                Owner?.CheckChanged(this);
            }
        }

        public CheckState CheckState
        {
            get { return isChecked ? CheckState.Checked : CheckState.Unchecked; }
            set { Checked = value != CheckState.Unchecked; }
        }

        public bool Selected
        {
            get { return Owner == null ? selected : Owner.SelectedItem == this; }
            set
            {
                selected = value;
                if (Owner != null && value) Owner.SelectedItem = this;
            }
        }
    }

    public class ListBoxItemCollection : OwnedCollection<ListBox, ListBoxItem>
    {
        internal ListBoxItemCollection(ListBox owner) : base(owner) { }

        // Returns the index of the added item.
        public int Add(ListBoxItem item)
        {
            bool selected = item.Selected;
            item.Owner = Owner;
            List.Add(item);
            if (selected) Owner.SelectedItem = item;
            Owner.UpdateCurrentView();
            return List.Count - 1;
        }

        public void AddRange(object[] items)
        {
            foreach (ListBoxItem item in items) Add(item);
        }

        public void Clear()
        {
            foreach (ListBoxItem item in List) item.Owner = null;
            List.Clear();
            Owner.SelectedItem = null;
        }
    }

    // The checked items of a list box; Clear unchecks them all.
    public class CheckedItemCollection
    {
        private readonly ListBox owner;

        internal CheckedItemCollection(ListBox owner) { this.owner = owner; }

        public void Clear()
        {
            foreach (ListBoxItem item in owner.Items) item.Checked = false;
        }
    }
}
