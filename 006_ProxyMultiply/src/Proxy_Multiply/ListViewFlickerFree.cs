using System.Windows.Forms;

namespace Proxy_Multiply
{
    /// <summary>
    /// A double-buffered list view, so the virtual list redraws without flicker.
    /// </summary>
    internal class ListViewFlickerFree : ListView
    {
        public ListViewFlickerFree()
        {
            DoubleBuffered = true;
        }

        /// <summary>
        /// Sets the virtual row count, keeping the selection only where it still fits.
        /// </summary>
        public void SetVirtualListSize(int size)
        {
            if (VirtualListSize == size)
                return;
            if (size < VirtualListSize)
                SelectedIndices.Clear();
            VirtualListSize = size;
        }
    }
}
