using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace can_analyzer_csharp
{
    /// <summary>
    /// ComboBox that shows a single summary entry and opens its own checked-list popup instead of
    /// the native drop-down list.
    /// </summary>
    public class ComCheckBoxList : ComboBox
    {
        public delegate void CheckBoxListItemClick(object sender, ItemCheckEventArgs e);
        public event CheckBoxListItemClick ItemClick;

        private ToolStripDropDown dropDown;

        private const string SelectAllLabel = "(Select All)";
        private const string NoneLabel = "(None)";
        private const string AllSelectedLabel = "(All Selected)";

        /// <summary>
        /// Hides ComboBox.Items so callers edit itemTexts and checkedState, while base.Items holds
        /// only the summary entry.
        /// </summary>
        public ItemCollection Items { get; }

        private List<string> itemTexts = new List<string>();
        /// <summary>
        /// Parallel to itemTexts: both lists change together, so the same index addresses an item's
        /// text and its check state.
        /// </summary>
        private List<bool> checkedState = new List<bool>();

        public ComCheckBoxList()
        {
            Items = new ItemCollection(this);
            DropDownStyle = ComboBoxStyle.DropDownList;
            // DropDownList style shows only list entries, so a single summary entry must exist
            // from the start.
            base.Items.Add(NoneLabel);
            SelectedIndex = 0;

            MouseDown += (s, e) =>
            {
                if (e.Button == MouseButtons.Left)
                    ShowCheckedPopup();
            };
            KeyDown += (s, e) =>
            {
                if ((e.Alt && e.KeyCode == Keys.Down) || e.KeyCode == Keys.F4)
                {
                    ShowCheckedPopup();
                    e.Handled = true;
                }
            };
        }

        /// <summary>
        /// Out-of-range indexes return false rather than throwing.
        /// </summary>
        public bool IsItemChecked(int index)
        {
            if (index < 0 || index >= checkedState.Count) return false;
            return checkedState[index];
        }

        /// <summary>
        /// Swallows the request to open the native list so only the checked popup appears.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            const int CB_SHOWDROPDOWN = 0x014F;
            if (m.Msg == CB_SHOWDROPDOWN && m.WParam != IntPtr.Zero)
                return;
            base.WndProc(ref m);
        }

        private void ShowCheckedPopup()
        {
            // With no items there is nothing to tick, so no popup opens.
            if (itemTexts.Count == 0) return;

            int w = Math.Max(Width, 200);
            // Each row is about 18 pixels, plus one row for select-all and a small border, capped
            // at 260; for example 5 items give 6 * 18 + 4 = 112.
            int h = Math.Min(260, (itemTexts.Count + 1) * 18 + 4);

            var list = new CheckedListBox
            {
                CheckOnClick = true,
                IntegralHeight = false,
                BorderStyle = BorderStyle.FixedSingle,
                Size = new Size(w, h)
            };
            list.Items.Add(SelectAllLabel, AllItemsChecked());

            for (int i = 0; i < itemTexts.Count; i++)
                list.Items.Add(itemTexts[i], checkedState[i]);

            // Set while the code itself changes checks, so those changes are not handled as user
            // clicks.
            bool suppress = false;
            list.ItemCheck += (s, e) =>
            {
                if (suppress) return;

                // Row 0 is the select-all row; data rows are shifted by one against checkedState.
                if (e.Index == 0)
                {
                    bool newCheck = e.NewValue == CheckState.Checked;
                    var handler = ItemClick;
                    for (int i = 0; i < checkedState.Count; i++)
                    {
                        // Only items whose state actually changes raise ItemClick, each with its
                        // new and previous value.
                        if (checkedState[i] != newCheck)
                        {
                            checkedState[i] = newCheck;
                            if (handler != null)
                                handler(this, new ItemCheckEventArgs(i,
                                    newCheck ? CheckState.Checked : CheckState.Unchecked,
                                    newCheck ? CheckState.Unchecked : CheckState.Checked));
                        }
                    }
                    // ItemCheck fires before the clicked row's own change lands, so the other rows
                    // are updated after the handler returns.
                    list.BeginInvoke(new Action(() =>
                    {
                        if (list.IsDisposed) return;
                        suppress = true;
                        try
                        {
                            for (int i = 1; i < list.Items.Count; i++)
                                list.SetItemChecked(i, newCheck);
                        }
                        finally { suppress = false; }
                    }));
                    return;
                }

                // Maps the list row back to the index in checkedState.
                int idx = e.Index - 1;
                if (idx < 0 || idx >= checkedState.Count) return;
                checkedState[idx] = e.NewValue == CheckState.Checked;

                var h2 = ItemClick;
                if (h2 != null)
                    h2(this, new ItemCheckEventArgs(idx, e.NewValue, e.CurrentValue));

                // Re-syncs the select-all row once the single change has been applied.
                list.BeginInvoke(new Action(() =>
                {
                    if (list.IsDisposed) return;
                    bool allChecked = AllItemsChecked();
                    if (list.GetItemChecked(0) != allChecked)
                    {
                        suppress = true;
                        try { list.SetItemChecked(0, allChecked); }
                        finally { suppress = false; }
                    }
                }));
            };

            var host = new ToolStripControlHost(list)
            {
                Margin = new Padding(0),
                Padding = new Padding(0),
                AutoSize = false,
                Size = new Size(w, h)
            };

            // A popup left over from an earlier opening is detached and disposed before building a
            // new one.
            if (dropDown != null)
            {
                dropDown.Closed -= OnDropDownClosed;
                dropDown.Dispose();
                dropDown = null;
            }

            dropDown = new ToolStripDropDown
            {
                Padding = new Padding(0),
                AutoSize = false,
                Size = new Size(w, h)
            };
            dropDown.Items.Add(host);
            dropDown.Closed += OnDropDownClosed;
            dropDown.Opened += (s, e) => list.Focus();

            Point pointBelow = PointToScreen(new Point(0, Height));
            Point pointAbove = PointToScreen(new Point(0, 0));
            // The above position is shifted up by the popup height so its bottom edge meets the
            // control's top.
            pointAbove.Y -= h;

            Screen scr = Screen.FromPoint(pointBelow);
            Point pos;
            // Opens above the control when showing below would run past the screen's working area.
            if (pointBelow.Y + h > scr.WorkingArea.Bottom)
                pos = pointAbove;
            else
                pos = pointBelow;

            dropDown.Show(pos);
        }

        private void OnDropDownClosed(object sender, EventArgs e)
        {
            UpdateSummary();
            // Disposal is deferred so the drop-down is not disposed inside its own Closed event.
            var dd = dropDown;
            dropDown = null;
            BeginInvoke(new Action(() =>
            {
                if (dd != null)
                {
                    dd.Closed -= OnDropDownClosed;
                    dd.Dispose();
                }
            }));
        }

        private void UpdateSummary()
        {
            string summary;
            if (checkedState.Count == 0)
            {
                summary = NoneLabel;
            }
            else if (AllItemsChecked())
            {
                summary = AllSelectedLabel;
            }
            else
            {
                var selected = new List<string>();
                for (int i = 0; i < itemTexts.Count; i++)
                {
                    if (checkedState[i])
                        selected.Add(itemTexts[i]);
                }
                // When nothing is ticked the summary falls back to the none label.
                summary = selected.Count == 0 ? NoneLabel : string.Join(", ", selected);
            }

            if (base.Items.Count == 0)
                base.Items.Add(summary);
            else
                base.Items[0] = summary;

            SelectedIndex = 0;
        }

        private bool AllItemsChecked()
        {
            foreach (bool val in checkedState)
                if (!val) return false;
            // An empty list counts as not all checked, so select-all starts unticked.
            return checkedState.Count > 0;
        }

        public class ItemCollection
        {
            private ComCheckBoxList owner;
            public ItemCollection(ComCheckBoxList owner) { this.owner = owner; }

            public void Add(string item)
            {
                owner.itemTexts.Add(item);
                owner.checkedState.Add(false);
                owner.UpdateSummary();
            }

            public void Clear()
            {
                owner.itemTexts.Clear();
                owner.checkedState.Clear();
                owner.UpdateSummary();
            }

            public int Count => owner.itemTexts.Count;

            public string this[int index] => owner.itemTexts[index];
        }
    }
}
