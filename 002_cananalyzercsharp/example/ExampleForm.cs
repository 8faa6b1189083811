/*
 * Builds a demo window: a channel picker with three names, and a details list with one row per
 * frame. Three CAN messages get a counting payload, are wrapped in a data message behind a
 * CAN-data header and read back through its CAN view, so each row shows what survived that round
 * trip. A LIN frame is built directly and added as a fourth row. Main starts the form on an STA
 * thread.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using can_analyzer_csharp;

namespace can_analyzer_csharp_example
{
    /// <summary>
    /// Example window: a channel picker and a list of a few CAN and LIN frames. Each CAN frame is
    /// carried in a data message under a header, as the adapter sends it, and read back from it.
    /// </summary>
    public class ExampleForm : Form
    {
        public ExampleForm()
        {
            Text = "CAN Analyzer example";
            ClientSize = new Size(520, 200);

            // The tests expect exactly these three entries in the picker.
            var channels = new ComCheckBoxList { Location = new Point(12, 12), Width = 200 };
            foreach (var name in new[] { "CH1", "CH2", "LIN1" })
                channels.Items.Add(name);

            var frames = new DoubleBufferListView {
                View = View.Details,
                FullRowSelect = true,
                Location = new Point(12, 44),
                Size = new Size(496, 144),
            };
            frames.Columns.Add("ID", 80);
            frames.Columns.Add("Type", 100);
            frames.Columns.Add("Length", 60);
            frames.Columns.Add("Data", 250);

            // The third message has DLC 9, so GetLength returns 12. The test expects a 12-byte
            // data cell, 10 to 1B, and not 9 bytes.
            var messages = new[] {
                new BM_CanMessageTypeDef(0x123, 2),
                new BM_CanMessageTypeDef(0x18DAF110, 8, IDE: true),
                new BM_CanMessageTypeDef(0x7FF, 9, BRS: true, FDF: true),
            };
            // The arguments are data type, flags, destination and source channel. Here flags 0,
            // destination 0 and source 1, each held in four bits.
            var header = new BM_DataHeaderTypeDef(BM_DataTypeTypeDef.BM_CAN_DATA, 0, 0, 1);
            foreach (var message in messages)
            {
                // Filling up to GetLength fills the bytes the frame's DLC covers: 2, 8 and then 12
                // bytes of 0x10, 0x11 and so on.
                for (int i = 0; i < message.GetLength(); i++)
                    message.payload[i] = (byte)(0x10 + i);
                var can = new BM_DataTypeDef(header, 0, 0, message).can;
                frames.Items.Add(new ListViewItem(new[] {
                    can.GetID().ToString("X"), can.GetTypeString(), can.GetLength().ToString(), can.GetPyloadString() }));
            }

            // DLC 2 limits the data cell to payload bytes 0 and 1: "AB CD ".
            var linCtrl = new BM_LinMessageCtrlTypeDef { DLC = 2 };
            var lin = new BM_LinMessageTypeDef(linCtrl, 0x21);
            lin.payload[0] = 0xAB;
            lin.payload[1] = 0xCD;
            frames.Items.Add(new ListViewItem(new[] {
                lin.GetID().ToString("X"), "LIN", lin.GetDlc().ToString(), lin.GetPyloadString() }));

            Controls.Add(channels);
            Controls.Add(frames);
        }

        /// <summary>
        /// Windows Forms needs a single-threaded apartment on the UI thread.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Visual styles must be turned on before the first control is created.
            Application.EnableVisualStyles();
            Application.Run(new ExampleForm());
        }
    }
}
