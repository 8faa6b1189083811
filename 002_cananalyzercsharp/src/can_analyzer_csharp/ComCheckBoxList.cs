/*
 * A combo box that opens a popup of check boxes instead of its own dropdown list, and shows a
 * one-line summary of the checked entries as its only real item. Entry texts and checked flags are
 * kept in two parallel lists, which are filled through the nested ItemCollection. Every change to
 * them rebuilds the summary. A left click, Alt+Down or F4 builds a new CheckedListBox with a
 * "(Select All)" row on top and hosts it in a ToolStripDropDown. Each check change is copied back
 * into the flags and raised through ItemClick with the entry's own index.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Drawing;

namespace can_analyzer_csharp
{
    public class ComCheckBoxList : ComboBox
    {
        private ToolStripDropDown dropDown;
        private const string SelectAllLabel = "(Select All)";
        private const string NoneLabel   = "(None)";
        private const string AllSelectedLabel = "(All Selected)";

        public delegate void CheckBoxListItemClick(object sender, ItemCheckEventArgs e);
        public event CheckBoxListItemClick ItemClick;

        /// <summary>
        /// Hides ComboBox.Items so callers add entries to the popup lists, while the base combo
        /// items hold only the summary text.
        /// </summary>
        public new ItemCollection Items { get; private set; }
        private List<string> itemTexts = new List<string>();
        /// <summary>
        /// Parallel to itemTexts: index i in both lists describes the same entry, and
        /// ItemCollection keeps the two lists the same length.
        /// </summary>
        private List<bool>   checkedState = new List<bool>();

        public ComCheckBoxList()
        {
            Items = new ItemCollection(this);

            DropDownStyle = ComboBoxStyle.DropDownList;
            
            // Placeholder so the combo shows "(None)" before any entry is added; UpdateSummary
            // later overwrites index 0.
            base.Items.Add(NoneLabel);
            this.SelectedIndex = 0;

            this.MouseDown += (s, e) => {
                if (e.Button == MouseButtons.Left) ShowCheckedPopup();
            };

            this.KeyDown += (s, e) => {
                if ((e.Alt && e.KeyCode == Keys.Down) || e.KeyCode == Keys.F4) {
                    ShowCheckedPopup();
                    e.Handled = true;
                }
            };
        }

        public bool IsItemChecked(int index)
        {
            // An index out of range reads as unchecked rather than throwing.
            if (index < 0 || index >= checkedState.Count) return false;
            return checkedState[index];
        }

        internal void SetItemChecked(int index, bool isChecked)
        {
            // Out-of-range indexes are silently ignored; otherwise the summary text is rebuilt
            // right away.
            if (index < 0 || index >= checkedState.Count) return;
            checkedState[index] = isChecked;
            UpdateSummary();
        }

        /// <summary>
        /// Intercepting the show-dropdown message keeps the native list from opening; the mouse and
        /// key handlers show the checked popup instead.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            // 335 == CB_SHOWDROPDOWN: swallow default dropdown
            if (m.Msg == 335 && m.WParam != IntPtr.Zero) return;
            base.WndProc(ref m);
        }

        private void ShowCheckedPopup()
        {
            // With no entries the popup never opens.
            if (itemTexts.Count == 0) return;

            int dropWidth = Math.Max(this.Width, 200);
            int maxHeight = 260;

            var list = new CheckedListBox {
                Font = this.Font,
                CheckOnClick = true,
                IntegralHeight = false,
                BorderStyle = BorderStyle.FixedSingle,
                
                Size = new Size(dropWidth, maxHeight)
            };
            list.CreateControl();
            // Border thickness, measured after CreateControl so that ClientSize reflects the real
            // control.
            int padding = list.Height - list.ClientSize.Height;
            // Fits the Select All row plus all entries, capped at the number of rows that fit in
            // 260 px; e.g. ItemHeight 15, padding 2 and 3 entries give min(4, 258/15=17)*15+2 =
            // 62.
            maxHeight = Math.Min(
                itemTexts.Count + 1,
                Math.Max(1, (maxHeight - padding) / list.ItemHeight)
            ) * list.ItemHeight + padding;
            list.Height = maxHeight;
            // Select All first, then the entries.
            list.Items.Add(SelectAllLabel, AllItemsChecked());
            for (int i = 0; i < itemTexts.Count; i++)
                list.Items.Add(itemTexts[i], checkedState[i]);

            // Set while the code syncs rows itself, so the ItemCheck handler ignores its own
            // SetItemChecked calls.
            bool suppress = false;
            list.ItemCheck += (s, e) => {
                if (suppress) return;
                //  Select All row
                if (e.Index == 0) {
                    // what state did user pick?
                    bool newCheck = (e.NewValue == CheckState.Checked);
                    var handler = ItemClick;
                    // Only entries whose state actually changes raise ItemClick, indexed from the
                    // first real entry.
                    for (int i = 0; i < checkedState.Count; i++) {
                        if (checkedState[i] != newCheck) {
                            checkedState[i]        = newCheck;
                            if (handler != null)
                              handler(this, new ItemCheckEventArgs(i, newCheck ? CheckState.Checked : CheckState.Unchecked, newCheck ? CheckState.Unchecked : CheckState.Checked));
                        }
                    }
                    // After this event finishes, sync the view
                    list.BeginInvoke((Action)(() =>
                    {
                        // Runs after the ItemCheck event has finished, so the rows are set once
                        // the list has applied the click; the IsDisposed check covers a popup that
                        // has already closed.
                        if (list.IsDisposed) return;
                        suppress = true;
                        try {
                          // set all the real rows at once
                          for (int i = 1; i < list.Items.Count; i++)
                            list.SetItemChecked(i, newCheck);
                        }
                        finally { suppress = false; }
                    }));

                }
                //  Any individual item
                else
                {
                    // Popup rows are shifted by one because row 0 is Select All.
                    int idx = e.Index - 1;
                    if (idx < 0 || idx >= checkedState.Count) return;
                    checkedState[idx] = (e.NewValue == CheckState.Checked);
                    var handler = ItemClick;
                    if (handler != null)
                        handler(this, new ItemCheckEventArgs(idx, e.NewValue, e.CurrentValue));
                    
                    list.BeginInvoke((Action)(() =>
                    {
                        if (list.IsDisposed) return;
                        // Works out Select All again from the flags, so checking the last
                        // unchecked entry ticks it and unchecking any entry clears it.
                        bool shouldBeChecked = AllItemsChecked();
                        if (list.GetItemChecked(0) != shouldBeChecked)
                        {
                            suppress = true;
                            try { list.SetItemChecked(0, shouldBeChecked); }
                            finally { suppress = false; }
                        }
                    }));
                }
            };

            var host = new ToolStripControlHost(list) {
                Margin = new Padding(0),
                Padding = new Padding(0),
                AutoSize = false,
                Size     = new Size(dropWidth, maxHeight),
            };

            // A popup still held from an earlier open has its Closed handler removed before it is
            // disposed.
            if (dropDown != null) {
                dropDown.Closed -= OnDropDownClosed; // Remove any previous handler
                dropDown.Dispose();
                dropDown = null;
            }
            dropDown = new ToolStripDropDown {
                Padding = new Padding(0),
                AutoSize = false,
                Size     = new Size(dropWidth, maxHeight),
            };
            dropDown.Items.Add(host);
            dropDown.Closed += OnDropDownClosed;

            // Moves focus into the list so keyboard input reaches the check boxes.
            dropDown.Opened += (s, e) => list.Focus();

            Point below = PointToScreen(new Point(0, this.Height));
            Point above = PointToScreen(new Point(0, 0)); above.Y -= maxHeight;
            Screen screen = Screen.FromPoint(below);
            // Opens below the combo unless that would pass the bottom of the screen's working
            // area, in which case it opens above.
            Point dropPos = (below.Y + maxHeight > screen.WorkingArea.Bottom) ? above : below;
            dropDown.Show(dropPos);
        }

        private void OnDropDownClosed(object sender, EventArgs e)
        {
            UpdateSummary();

            // The field is cleared at once, and the old popup is disposed later through
            // BeginInvoke, outside its own Closed event.
            var old = dropDown;
            dropDown = null;

            // After this event finishes, unhook and dispose the old popup.
            this.BeginInvoke((Action)(() =>
            {
                if (old != null)
                {
                    old.Closed -= OnDropDownClosed;
                    old.Dispose();
                }
            }));
        }

        private void UpdateSummary()
        {
            string text;
            // Gives "(None)" when there are no entries or none are checked, "(All Selected)" when
            // all are checked, and otherwise the checked texts joined with ", ", e.g. "A, C".
            if (checkedState.Count == 0)
            {
                text = NoneLabel;
            }
            else if (AllItemsChecked())
            {
                text = AllSelectedLabel;
            }
            else
            {
                var sel = new List<string>();
                for (int i = 0; i < itemTexts.Count; i++)
                    if (checkedState[i]) sel.Add(itemTexts[i]);
                text = sel.Count == 0 ? NoneLabel : string.Join(", ", sel);
            }

            // Reset Items collection to exactly one item
            if (base.Items.Count == 0)
                base.Items.Add(text);
            else
                base.Items[0] = text;
            // Selecting index 0 again makes the combo display the new text.
            this.SelectedIndex = 0;
        }


        private bool AllItemsChecked()
        {
            foreach(var c in checkedState)
            {
                if (!c) return false;
            }
            // An empty list does not count as all checked, so Select All starts unchecked.
            return (checkedState.Count > 0);
        }

        /// <summary>
        /// The only way to add or clear entries; each change keeps both lists aligned and refreshes
        /// the summary.
        /// </summary>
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
            public int Count { get { return owner.itemTexts.Count; } }
            public string this[int index] { get { return owner.itemTexts[index]; } }
        }
    }
}
