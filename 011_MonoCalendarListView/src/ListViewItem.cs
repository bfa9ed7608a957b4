/*
 * Holds one row's data for the list control: a check state, a color, a display text and a tag
 * object of any type. Each is a plain field behind a get/set property with no validation.
 */
using System;

namespace MonoCalendar.ListView {
	public class ListViewItem {
		private bool check;
		private System.Drawing.Color color;
		private System.Object tag;
		private System.String text;

		public bool Checked {
			get { return check; }
			set { check = value; }
		}

		public System.Drawing.Color Color {
			get { return color; }
			set { color = value; }
		}

		public System.Object Tag {
			get { return tag; }
			set { tag = value; }
		}

		public System.String Text {
			get { return text; }
			set { text = value; }
		}
	}
}
