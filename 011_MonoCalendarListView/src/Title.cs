using System;
using System.Drawing;
using System.Windows.Forms;

namespace MonoCalendar.ListView {
	/// <summary>
	/// The header above the rows; it draws its caption and keeps the height it is given.
	/// </summary>
	public class Title : System.Windows.Forms.Control {
		private string nameTitle = "";

		public Title() {
			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
		}

		public string NameTitle {
			get { return nameTitle; }
			set { nameTitle = value; Invalidate(); }
		}

		protected override void OnPaint(PaintEventArgs e) {
			ControlPaint.DrawButton(e.Graphics, ClientRectangle, ButtonState.Normal);
			TextRenderer.DrawText(e.Graphics, nameTitle, Font, new Rectangle(4, 0, Width - 8, Height), ForeColor,
				TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
		}
	}
}
