/*
 * Tests the picker control, the double-buffered list view and the example window through their
 * visible behaviour. KeyedList sends a key press and then reads the private dropDown field by
 * reflection to reach the popup's checked list. Popup row 0 is "(Select All)", so entry n sits at
 * row n+1. Ticks in the popup are checked against the ItemClick events they raise and against the
 * summary text. Application.DoEvents runs pending messages before each check.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using can_analyzer_csharp;
using can_analyzer_csharp_example;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ControlTests
{
    /// <summary>
    /// Opens the popup the way a user does, by key, and returns its list, or null when no popup
    /// is open.
    /// </summary>
    class KeyedList : ComCheckBoxList
    {
        /// <summary>
        /// OnKeyDown is protected, so the subclass calls it directly. The popup's checked list is
        /// the control hosted as its first item.
        /// </summary>
        public CheckedListBox PressForPopup(Keys key)
        {
            OnKeyDown(new KeyEventArgs(key));
            var popup = (ToolStripDropDown)typeof(ComCheckBoxList)
                .GetField("dropDown", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(this);
            return popup == null ? null : (CheckedListBox)((ToolStripControlHost)popup.Items[0]).Control;
        }
    }

    static KeyedList NewList(params string[] entries)
    {
        var list = new KeyedList();
        list.CreateControl();
        foreach (var entry in entries)
            list.Items.Add(entry);
        return list;
    }

    [Fact]
    public void SummaryFollowsTicks()
    {
        var list = NewList("A", "B", "C");
        // The summary is "(None)" with no ticks, the ticked names joined by ", ", or "(All
        // Selected)" when every entry is ticked.
        Assert.Equal("(None)", list.Text);
        list.SetItemChecked(0, true);
        list.SetItemChecked(2, true);
        Assert.Equal("A, C", list.Text);
        list.SetItemChecked(1, true);
        Assert.Equal("(All Selected)", list.Text);

        // Index 3 is past the three entries: setting it throws nothing, changes nothing, and it
        // reads back as unchecked.
        list.SetItemChecked(3, false);
        Assert.False(list.IsItemChecked(3));
        Assert.Equal("(All Selected)", list.Text);
        list.Items.Clear();
        Assert.Equal(0, list.Items.Count);
        Assert.Equal("(None)", list.Text);
    }

    [Fact]
    public void PopupListsSelectAllThenEntries()
    {
        var list = NewList();
        // F4 opens no popup when there are no entries, so the private field stays null.
        Assert.Null(list.PressForPopup(Keys.F4));

        list.Items.Add("A");
        list.Items.Add("B");
        list.SetItemChecked(1, true);
        // Alt+Down opens the popup like F4. Entry B (index 1) shows as ticked on row 2, and
        // "(Select All)" stays unticked because A is not ticked.
        var rows = list.PressForPopup(Keys.Alt | Keys.Down);
        Assert.Equal(new[] { "(Select All)", "A", "B" }, rows.Items.Cast<string>());
        Assert.Equal(new[] { false, false, true }, Enumerable.Range(0, 3).Select(rows.GetItemChecked));
    }

    [Fact]
    public void PopupOpensAboveNearScreenBottom()
    {
        // Placing the form at the screen origin leaves room for the first popup to open below the
        // control.
        using (var form = new Form { StartPosition = FormStartPosition.Manual, Location = new Point(0, 0) })
        {
            var list = NewList("A");
            form.Controls.Add(list);
            form.Show();
            var below = list.PressForPopup(Keys.F4).Parent.Bounds;
            Assert.True(below.Top >= list.PointToScreen(new Point(0, list.Height)).Y);

            // Moving the list to the bottom of the form and the form to the bottom of the working
            // area leaves no room below, so the popup has to open above.
            list.Top = form.ClientSize.Height - list.Height;
            form.Top = Screen.FromControl(form).WorkingArea.Bottom - form.Height;
            var above = list.PressForPopup(Keys.F4).Parent.Bounds;
            Assert.True(above.Bottom <= list.PointToScreen(Point.Empty).Y);
        }
    }

    [Fact]
    public void TickingRaisesItemClickAndClosingRefreshesSummary()
    {
        var list = NewList("A", "B", "C");
        list.SetItemChecked(0, true);
        var clicks = new List<string>();
        // Each event is recorded as entry index, new state and current state.
        list.ItemClick += (s, e) => clicks.Add($"{e.Index}:{e.NewValue}:{e.CurrentValue}");
        var rows = list.PressForPopup(Keys.F4);

        // Ticking popup row 2 reports entry index 1 (row minus one). Select All stays off while C
        // is unticked, and the summary still reads "A" until the popup closes.
        rows.SetItemChecked(2, true);
        Application.DoEvents();
        Assert.Equal(new[] { "1:Checked:Unchecked" }, clicks);
        Assert.False(rows.GetItemChecked(0));
        Assert.Equal("A", list.Text);

        clicks.Clear();
        // Ticking Select All raises one event, only for the one entry still unticked (C, index 2),
        // and ticks row 3.
        rows.SetItemChecked(0, true);
        Application.DoEvents();
        Assert.Equal(new[] { "2:Checked:Unchecked" }, clicks);
        Assert.True(rows.GetItemChecked(3));

        // Unticking any entry clears Select All, and ticking it again, with all ticked, sets
        // Select All again.
        rows.SetItemChecked(1, false);
        Application.DoEvents();
        Assert.False(rows.GetItemChecked(0));
        rows.SetItemChecked(1, true);
        Application.DoEvents();
        Assert.True(rows.GetItemChecked(0));

        ((ToolStripDropDown)rows.Parent).Close();
        Application.DoEvents();
        Assert.Equal("(All Selected)", list.Text);
    }

    [Fact]
    public void ListViewPaintsDoubleBuffered()
    {
        // GetStyle is protected, so it is reached through reflection.
        var getStyle = typeof(Control).GetMethod("GetStyle", BindingFlags.NonPublic | BindingFlags.Instance);
        var view = new DoubleBufferListView();
        foreach (var style in new[] { ControlStyles.AllPaintingInWmPaint, ControlStyles.OptimizedDoubleBuffer })
            Assert.True((bool)getStyle.Invoke(view, new object[] { style }));
    }

    [Fact]
    public void ExampleListsFramesReadBackFromDataMessages()
    {
        using (var form = new ExampleForm())
        {
            Assert.Equal(3, form.Controls.OfType<ComCheckBoxList>().Single().Items.Count);
            // Each row becomes its cells joined by "|" so whole rows can be compared.
            var rows = form.Controls.OfType<DoubleBufferListView>().Single().Items.Cast<ListViewItem>()
                .Select(row => string.Join("|", row.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(cell => cell.Text)));
            Assert.Equal(new[] {
                "123|STD|2|10 11 ",
                "18DAF110|IDE |8|10 11 12 13 14 15 16 17 ",
                "7FF|BRS FDF |12|10 11 12 13 14 15 16 17 18 19 1A 1B ",
                "21|LIN|2|AB CD ",
            }, rows);
        }
    }
}
