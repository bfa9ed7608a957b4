// Stand-in for LidorSystems.IntegralUI.Containers (see Style.cs): a tab control whose tabs are a
// strip of pictures down its left side, and its pages. A click on a tab selects its page; only the
// selected page is shown, and every page fills the area right of the strip.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using LidorSystems.IntegralUI.Containers.Style;
using LidorSystems.IntegralUI.Controls.Style;
using LidorSystems.IntegralUI.Style;

namespace LidorSystems.IntegralUI.Containers
{
    public enum TabShape { Office, Classic, Rectangular }
    public enum TabStripPlacement { Top }

    public class TabControl : Panel, ISupportInitialize
    {
        private const int StripWidth = 91;
        private const int TabHeight = 40;
        private readonly ToolTip toolTip = new ToolTip();
        private TabPage selectedPage;
        private TabPage hoveredPage;

        public TabControl()
        {
            Pages = new TabPageCollection(this);
            DoubleBuffered = true;
            ResizeRedraw = true;
        }

        public event EventHandler<ObjectEventArgs> SelectedPageChanged;

        public TabPageCollection Pages { get; }
        public ControlColorStyle ColorStyle { get; set; } = new ControlColorStyle();
        public ControlFormatStyle FormatStyle { get; set; } = new ControlFormatStyle();
        public FadingSpeed FadingSpeed { get; set; }
        public Point ScrollPos { get; set; }
        public TabPageColorStyle SelectedPageStyle { get; set; } = new TabPageColorStyle();
        public bool ShowDropMarker { get; set; }
        public bool ShowToolBar { get; set; }
        public bool ShowToolTips { get; set; }
        public TabShape TabShape { get; set; }
        public int TabSpacing { get; set; }
        public CommandButtonFormatStyle TabStripButtonFormatStyle { get; set; } = new CommandButtonFormatStyle();
        public TabStripPlacement TabStripPlacement { get; set; }
        public TabStripStyle TabStripStyle { get; set; } = new TabStripStyle();
        public ToolTipStyle ToolTipStyle { get; set; } = new ToolTipStyle();

        // Setting a page that is not the selected one shows it, hides the others and raises
        // SelectedPageChanged.
        public TabPage SelectedPage
        {
            get { return selectedPage; }
            set
            {
                if (value == selectedPage) return;
                selectedPage = value;
                foreach (TabPage page in Pages) page.Visible = page == value;
                Invalidate();
                SelectedPageChanged?.Invoke(this, new ObjectEventArgs(value));
            }
        }

        internal Rectangle PageBounds => new Rectangle(StripWidth, 2, Math.Max(0, Width - StripWidth - 1), Math.Max(0, Height - 4));

        public void BeginInit() { }
        public void EndInit() { LayoutPages(); }

        internal void LayoutPages()
        {
            foreach (TabPage page in Pages) page.Bounds = PageBounds;
        }

        private Rectangle TabBounds(int index)
        {
            return new Rectangle(0, 2 + index * (TabHeight + TabSpacing), StripWidth, TabHeight);
        }

        private TabPage PageAt(Point location)
        {
            for (int i = 0; i < Pages.Count; i++)
                if (TabBounds(i).Contains(location)) return Pages[i];
            return null;
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            LayoutPages();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            TabPage page = PageAt(e.Location);
            if (page != null) SelectedPage = page;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            TabPage page = PageAt(e.Location);
            if (page == hoveredPage) return;
            hoveredPage = page;
            toolTip.InitialDelay = ToolTipStyle.InitialDelay;
            toolTip.SetToolTip(this, ShowToolTips && page != null ? page.ToolTip : null);
        }

        // Each tab shows its picture (the selected picture when it is selected) and, as the
        // pictures carry no words, its tool tip as its name.
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            using (var strip = new SolidBrush(TabStripStyle.BackColor))
                e.Graphics.FillRectangle(strip, 0, 0, StripWidth, Height);
            for (int i = 0; i < Pages.Count; i++)
            {
                TabPage page = Pages[i];
                Rectangle bounds = TabBounds(i);
                bool selected = page == selectedPage;
                if (selected)
                    using (var back = new SolidBrush(SelectedPageStyle.BackFadeColor))
                        e.Graphics.FillRectangle(back, bounds);
                Image image = selected && page.SelectedImage != null ? page.SelectedImage : page.Image;
                if (image != null) e.Graphics.DrawImage(image, bounds.Location);
                TextRenderer.DrawText(e.Graphics, page.ToolTip, Font, bounds, ForeColor,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.WordBreak);
            }
            using (var pen = new Pen(ColorStyle.BorderColor))
                e.Graphics.DrawRectangle(pen, StripWidth - 1, 1, Width - StripWidth, Height - 3);
        }
    }

    public class TabPageCollection : OwnedCollection<TabControl, TabPage>
    {
        internal TabPageCollection(TabControl owner) : base(owner) { }

        public void AddRange(object[] items)
        {
            foreach (TabPage page in items) Add(page);
        }

        public void Add(TabPage page)
        {
            if (List.Contains(page)) return;
            List.Add(page);
            page.Owner = Owner;
            if (!Owner.Controls.Contains(page)) Owner.Controls.Add(page);
            page.Bounds = Owner.PageBounds;
            page.Visible = page == Owner.SelectedPage;
            Owner.Invalidate();
        }

        public int IndexOf(TabPage page) => List.IndexOf(page);
    }

    public class TabPage : Panel
    {
        private Image image;
        private Image selectedImage;
        private string toolTip = "";

        internal TabControl Owner { get; set; }

        // The page's place in its tab control's Pages.
        public int Index => Owner == null ? -1 : Owner.Pages.IndexOf(this);

        public Image Image
        {
            get { return image; }
            set { image = value; Owner?.Invalidate(); }
        }

        public Image SelectedImage
        {
            get { return selectedImage; }
            set { selectedImage = value; Owner?.Invalidate(); }
        }

        public string ToolTip
        {
            get { return toolTip; }
            set { toolTip = value; Owner?.Invalidate(); }
        }

        public RectangleF TextBounds { get; set; }
        public SizeF TextSize { get; set; }
        public bool UseParentButtons { get; set; }
        public bool WordWrap { get; set; }

        // A page in a tab control always fills the area beside the strip, whatever bounds the
        // Designer gives it.
        protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
        {
            if (Owner == null)
            {
                base.SetBoundsCore(x, y, width, height, specified);
                return;
            }
            Rectangle bounds = Owner.PageBounds;
            base.SetBoundsCore(bounds.X, bounds.Y, bounds.Width, bounds.Height, BoundsSpecified.All);
        }
    }
}
