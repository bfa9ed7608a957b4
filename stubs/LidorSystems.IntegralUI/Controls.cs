// Stand-in for LidorSystems.IntegralUI.Controls (see Style.cs): a check box and a progress bar.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using LidorSystems.IntegralUI.Controls.Style;
using LidorSystems.IntegralUI.Style;

namespace LidorSystems.IntegralUI.Controls
{
    public enum CommandButtonVisibility { Default, Visible, ShowAlways }

    // The standard check box; CheckedChanged is raised for changes made in code too.
    public class CheckBox : System.Windows.Forms.CheckBox, ISupportInitialize
    {
        public CheckBoxButtonStyle CheckButtonStyle { get; set; } = new CheckBoxButtonStyle();
        public void BeginInit() { }
        public void EndInit() { }
    }

    // A bar from 0 to 100 that can hold child controls, such as a label over it. A value outside
    // the range is clamped to it.
    public class ProgressBar : Panel, ISupportInitialize
    {
        private const int Minimum = 0;
        private const int Maximum = 100;
        private int value;

        public ProgressBar()
        {
            DoubleBuffered = true;
            ResizeRedraw = true;
        }

        public ProgressBarColorStyle ColorStyle { get; set; } = new ProgressBarColorStyle();
        public ControlFormatStyle FormatStyle { get; set; } = new ControlFormatStyle();
        public VisualStyle VisualStyle { get; set; }

        public int Value
        {
            get { return value; }
            set
            {
                this.value = Math.Max(Minimum, Math.Min(Maximum, value));
                Invalidate();
            }
        }

        public void BeginInit() { }
        public void EndInit() { }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var inner = new Rectangle(1, 1, Width - 2, Height - 2);
            int filled = inner.Width * (value - Minimum) / (Maximum - Minimum);
            using (var brush = new SolidBrush(ColorStyle.ProgressColor))
                e.Graphics.FillRectangle(brush, inner.X, inner.Y, filled, inner.Height);
            using (var pen = new Pen(ColorStyle.BorderColor))
                e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1);
        }
    }
}
