/*
 * A ListView that paints through a double buffer to avoid flicker when its rows are redrawn often.
 */
using System.Windows.Forms;

namespace can_analyzer_csharp
{
    public class DoubleBufferListView : ListView
    {
        public DoubleBufferListView()
        {
            // turn these on for full‐frame, flicker‐free painting
            this.SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer | ControlStyles.OptimizedDoubleBuffer, true);
            this.UpdateStyles();
        }
    }
}
