/*
 * Builds a list control out of three child controls: a 16-pixel title strip, a content area that
 * holds the items and the selection, and a vertical scroll bar. The layout is recomputed on each
 * resize and each list update. Scroll bar values are passed to the content's scroll position. The
 * content's check, label-edit, selection and key events are raised again as this control's own.
 */
using System;

using System.Collections;

namespace MonoCalendar.ListView {
	public delegate void ItemHandler(ListViewItem item);

	public class ListView : System.Windows.Forms.Control {
		private Content Content1;
		private System.Windows.Forms.VScrollBar vScrollBar1;
		private Title Title1;

		/// <summary>
		/// The children are added while layout is suspended, and ResumeLayout(false) runs no layout
		/// pass, so Resize2 does the positioning.
		/// </summary>
		public ListView() {
			SuspendLayout();			
			this.Content1 = new Content();
			this.Title1 = new Title();
			this.vScrollBar1 = new System.Windows.Forms.VScrollBar();
			this.Controls.Add(this.vScrollBar1);
			this.Controls.Add(this.Content1);
			this.Controls.Add(this.Title1);
			ResumeLayout(false);
			this.Content1.OnCheckedChanged += new ItemHandler(this.CheckedChanged);
			this.Content1.OnAfterLabelEdit += new ItemHandler(this.AfterLabelEdit);
			this.Content1.OnSelectedChanged += new EventHandler(this.SelectedChanged);
			this.Content1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.CCKeyDown);			
			this.Enter += new System.EventHandler(this.ListViewEnter);
			this.Leave += new System.EventHandler(this.ListViewLeave);
			this.Resize +=new System.EventHandler(this.ListViewResize);
			this.vScrollBar1.ValueChanged +=new System.EventHandler(this.VScrollBar1ValueChanged);
		}

		private void ListViewLeave(object sender, EventArgs e) {
			Content1.IsFocused = false;			
		}

		private void ListViewEnter(object sender, EventArgs e) {			
			Content1.IsFocused = true;
		}

		/// <summary>
		/// Raises keys pressed in the content area again through this control's KeyDown.
		/// </summary>
		private void CCKeyDown(object sender, System.Windows.Forms.KeyEventArgs e) {
			OnKeyDown(e);
		}

		private void Resize2() {
			// Skips layout while the client area has no width or height.
			if ((ClientRectangle.Height < 1) || (ClientRectangle.Width < 1)) return;
			vScrollBar1.SuspendLayout();
			Content1.SuspendLayout();
			Title1.SuspendLayout();
			Title1.SetBounds(0, 0, ClientRectangle.Width, 16);
			vScrollBar1.Height = ClientRectangle.Height - Title1.Height;
			if (vScrollBar1.Height < 1) vScrollBar1.Height = 1;

			// The scroll bar shows only when the content's total height exceeds the space below
			// the title. For example, a 200-pixel client with a 16-pixel title leaves 184 pixels;
			// if the bar shows, the content narrows by its width.
			if ((ClientRectangle.Height - Title1.Height) < Content1.HeightList) {
				vScrollBar1.Visible = true;
				vScrollBar1.Left = ClientRectangle.Width - vScrollBar1.Width;
				vScrollBar1.Top = Title1.Height;
				Content1.SetBounds(0, Title1.Height, ClientRectangle.Width - vScrollBar1.Width, vScrollBar1.Height);
			} else {
				vScrollBar1.Visible = false;						
				Content1.SetBounds(0, Title1.Height, ClientRectangle.Width, vScrollBar1.Height);
			}

			// Maximum counts the items that do not fit: 30 items, a 184-pixel content area and
			// 16-pixel items give 30 - 11 = 19. With LargeChange 1, the bar's value can reach that
			// maximum.
			int i = Content1.Items.Count - (Content1.Height / Content1.HeightItem);
			if (i < 0) i = 0;
			vScrollBar1.LargeChange = 1;
			vScrollBar1.Maximum = i;
			Title1.ResumeLayout(true);
			Content1.ResumeLayout(true);
			vScrollBar1.ResumeLayout(true);
		}

		private void ListViewResize(object sender, System.EventArgs e) {
			Resize2();
		}

		/// <summary>
		/// Refreshes the content first so the layout uses its current height and item count.
		/// </summary>
		public void UpdateList() {						
			Content1.UpdateList();			
			Resize2();
		}

		public void EditLabel() {
			Content1.EditLabel();
		}

		private void VScrollBar1ValueChanged(object sender, System.EventArgs e) {
			Content1.ScrollValue = vScrollBar1.Value;
		} 

		public ListViewItem Selected {
			get { return Content1.Selected; }
			set { 
				// Assigning the same item again does nothing; otherwise the list is refreshed and
				// the event gets null arguments.
				if (Content1.Selected != value) {
					Content1.Selected = value;
					UpdateList();
					SelectedChanged(this, null);
				}
			}
		}

		public ArrayList Items {
			get { return Content1.Items; }
			set { Content1.Items = value; }	
		}

		private ItemHandler OnCheckedChange;

		private void CheckedChanged(ListViewItem item) {
			if (OnCheckedChange != null) OnCheckedChange(item);
		}

		/// <summary>
		/// The accessors store handlers in the delegate that CheckedChanged invokes only when it
		/// has subscribers.
		/// </summary>
		public event ItemHandler OnCheckedChanged {
			add {OnCheckedChange += value;}
			remove {OnCheckedChange -= value;}
		}

		private ItemHandler OnAfterLabelEditChange;

		private void AfterLabelEdit(ListViewItem item) {
			if (OnAfterLabelEditChange != null) OnAfterLabelEditChange(item);
		}	

		public event ItemHandler OnAfterLabelEdit {
			add {OnAfterLabelEditChange += value;}
			remove {OnAfterLabelEditChange -= value;}
		} 

		private EventHandler OnSelectedChange;

		/// <summary>
		/// Forwards with this control as the sender, whatever the content passed.
		/// </summary>
		private void SelectedChanged(object o, EventArgs e) {
			if (OnSelectedChange != null) OnSelectedChange(this, e);
		}

		public event EventHandler OnSelectedChanged {
			add {OnSelectedChange += value;}
			remove {OnSelectedChange -= value;}
		} 

		public string Title {
			get {return Title1.NameTitle; }
			set {Title1.NameTitle = value; }
		}
	} 
}
