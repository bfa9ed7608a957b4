using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using MonoCalendar.ListView;
using Xunit;
using ListView = MonoCalendar.ListView.ListView;
using ListViewItem = MonoCalendar.ListView.ListViewItem;

public class ListViewTests {
	private readonly ListView list = new ListView();
	private readonly Content content;
	private readonly List<string> events = new List<string>();

	public ListViewTests() {
		ArrayList items = new ArrayList();
		foreach (string name in new[] { "Home", "Work", "Birthdays", "Holidays", "Sport", "School" }) {
			ListViewItem item = new ListViewItem();
			item.Text = name;
			items.Add(item);
		}
		list.Items = items;
		list.SetBounds(0, 0, 200, 16 + 3 * 16);
		list.UpdateList();
		content = list.Controls.OfType<Content>().Single();
		list.OnSelectedChanged += delegate(object sender, EventArgs e) { events.Add("selected " + list.Selected.Text + (sender == list ? "" : " from another sender")); };
		list.OnCheckedChanged += delegate(ListViewItem item) { events.Add("checked " + item.Text + " " + item.Checked); };
		list.OnAfterLabelEdit += delegate(ListViewItem item) { events.Add("renamed " + item.Text); };
	}

	private static void Invoke(Control control, string method, EventArgs e) {
		typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { e.GetType() }, null).Invoke(control, new object[] { e });
	}

	private void Click(int x, int y) {
		Invoke(content, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, x, y, 0));
	}

	private string EditSelected(string text, Keys key) {
		list.EditLabel();
		TextBox box = content.Controls.OfType<TextBox>().Single();
		box.Text = text;
		Invoke(box, "OnKeyDown", new KeyEventArgs(key));
		Assert.Empty(content.Controls.OfType<TextBox>());
		return list.Selected.Text;
	}

	[Fact]
	public void ClickSelectsAndChecksARowAndEditLabelRenamesIt() {
		Click(100, 16 + 4);
		Click(4, 16 + 4);
		Assert.Equal("Renamed", EditSelected("Renamed", Keys.Enter));
		Assert.True(((ListViewItem)list.Items[1]).Checked);
		Assert.Equal(new[] { "selected Work", "checked Work True", "renamed Renamed" }, events);
	}

	[Fact]
	public void EscapeCancelsTheEdit() {
		Click(100, 4);
		Assert.Equal("Home", EditSelected("Other", Keys.Escape));
		Assert.Equal(new[] { "selected Home" }, events);
	}

	[Fact]
	public void ScrollBarShiftsTheRowsUnderTheMouse() {
		VScrollBar bar = list.Controls.OfType<VScrollBar>().Single();
		Assert.True(bar.Visible);
		Assert.Equal(3, bar.Maximum);
		bar.Value = 3;
		Click(100, 4);
		Assert.Equal("Holidays", list.Selected.Text);
	}

	[Fact]
	public void SettingSelectedRaisesTheEventOnlyOnAChange() {
		list.Selected = (ListViewItem)list.Items[2];
		list.Selected = (ListViewItem)list.Items[2];
		Assert.Equal(new[] { "selected Birthdays" }, events);
	}
}
