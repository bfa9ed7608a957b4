using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace MonoCalendar.ListView {
	/// <summary>
	/// The rows of a ListView: each shows a check box, the item's colour and its text. A click
	/// selects a row, a click on the check box also toggles it, and EditLabel edits the selected
	/// row's text in place.
	/// </summary>
	public class Content : System.Windows.Forms.Control {
		private ArrayList items = new ArrayList();
		private ListViewItem selected;
		private int scrollValue;
		private bool isFocused;
		private TextBox editBox;

		public event ItemHandler OnCheckedChanged;
		public event ItemHandler OnAfterLabelEdit;
		public event EventHandler OnSelectedChanged;

		public Content() {
			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
			BackColor = SystemColors.Window;
		}

		public int HeightItem {
			get { return 16; }
		}

		public int HeightList {
			get { return items.Count * HeightItem; }
		}

		public ArrayList Items {
			get { return items; }
			set { items = value; Invalidate(); }
		}

		public bool IsFocused {
			get { return isFocused; }
			set { isFocused = value; Invalidate(); }
		}

		/// <summary>
		/// Index of the first visible row.
		/// </summary>
		public int ScrollValue {
			get { return scrollValue; }
			set { scrollValue = value; Invalidate(); }
		}

		public ListViewItem Selected {
			get { return selected; }
			set { selected = value; Invalidate(); }
		}

		public void UpdateList() {
			Invalidate();
		}

		private Rectangle RowBounds(int index) {
			return new Rectangle(0, (index - scrollValue) * HeightItem, Width, HeightItem);
		}

		protected override void OnMouseDown(MouseEventArgs e) {
			base.OnMouseDown(e);
			Focus();
			int index = scrollValue + e.Y / HeightItem;
			if (e.Y < 0 || index >= items.Count) return;
			ListViewItem item = (ListViewItem)items[index];
			if (item != selected) {
				selected = item;
				if (OnSelectedChanged != null) OnSelectedChanged(this, EventArgs.Empty);
			}
			if (e.X < HeightItem) {
				item.Checked = !item.Checked;
				if (OnCheckedChanged != null) OnCheckedChanged(item);
			}
			Invalidate();
		}

		public void EditLabel() {
			if (selected == null || editBox != null) return;
			Rectangle row = RowBounds(items.IndexOf(selected));
			editBox = new TextBox();
			editBox.Text = selected.Text;
			editBox.SetBounds(2 * HeightItem, row.Top, Width - 2 * HeightItem, row.Height);
			editBox.KeyDown += new KeyEventHandler(EditBoxKeyDown);
			editBox.LostFocus += new EventHandler(EditBoxLostFocus);
			Controls.Add(editBox);
			editBox.Focus();
			editBox.SelectAll();
		}

		private void EditBoxKeyDown(object sender, KeyEventArgs e) {
			if (e.KeyCode == Keys.Enter) EndEdit(true);
			else if (e.KeyCode == Keys.Escape) EndEdit(false);
		}

		private void EditBoxLostFocus(object sender, EventArgs e) {
			EndEdit(true);
		}

		private void EndEdit(bool commit) {
			if (editBox == null) return;
			TextBox box = editBox;
			editBox = null;
			if (box.Focused) Focus();
			Controls.Remove(box);
			if (commit && selected != null) {
				selected.Text = box.Text;
				if (OnAfterLabelEdit != null) OnAfterLabelEdit(selected);
			}
			box.Dispose();
			Invalidate();
		}

		protected override void OnPaint(PaintEventArgs e) {
			base.OnPaint(e);
			Graphics g = e.Graphics;
			for (int i = scrollValue; i < items.Count; i++) {
				Rectangle row = RowBounds(i);
				if (row.Top > Height) break;
				ListViewItem item = (ListViewItem)items[i];
				Color textColor = ForeColor;
				if (item == selected) {
					g.FillRectangle(isFocused ? SystemBrushes.Highlight : SystemBrushes.Control, row);
					if (isFocused) textColor = SystemColors.HighlightText;
				}
				ControlPaint.DrawCheckBox(g, new Rectangle(2, row.Top + 2, HeightItem - 4, HeightItem - 4),
					item.Checked ? ButtonState.Checked | ButtonState.Flat : ButtonState.Flat);
				using (Brush brush = new SolidBrush(item.Color)) {
					g.FillRectangle(brush, HeightItem + 2, row.Top + 2, HeightItem - 4, HeightItem - 4);
				}
				TextRenderer.DrawText(g, item.Text, Font, new Rectangle(2 * HeightItem, row.Top, Width - 2 * HeightItem, HeightItem),
					textColor, TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
			}
		}
	}
}
