using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using ListViewItem = MonoCalendar.ListView.ListViewItem;

// Example: a window with a MonoCalendar ListView of a few calendars. Click a row to select it,
// click its box to check it, press F2 to rename it.
static class ListViewExample {
	[STAThread]
	static void Main() {
		Form form = new Form();
		form.Text = "MonoCalendar ListView";
		form.ClientSize = new Size(240, 120);
		MonoCalendar.ListView.ListView list = new MonoCalendar.ListView.ListView();
		list.Dock = DockStyle.Fill;
		list.Title = "Calendars";
		ArrayList items = new ArrayList();
		string[] names = { "Home", "Work", "Birthdays", "Holidays" };
		Color[] colors = { Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod };
		for (int i = 0; i < names.Length; i++) {
			ListViewItem item = new ListViewItem();
			item.Text = names[i];
			item.Color = colors[i];
			item.Checked = i % 2 == 0;
			items.Add(item);
		}
		list.Items = items;
		list.KeyDown += delegate(object sender, KeyEventArgs e) { if (e.KeyCode == Keys.F2) list.EditLabel(); };
		list.OnCheckedChanged += delegate(ListViewItem item) { Console.WriteLine("checked " + item.Text + ": " + item.Checked); };
		list.OnAfterLabelEdit += delegate(ListViewItem item) { Console.WriteLine("renamed to " + item.Text); };
		list.OnSelectedChanged += delegate(object sender, EventArgs e) { Console.WriteLine("selected " + list.Selected.Text); };
		form.Controls.Add(list);
		list.UpdateList();
		Application.Run(form);
	}
}
