using System.Windows.Forms;

namespace Proxy_Multiply
{
    /// <summary>
    /// A double-buffered list view, so the virtual list redraws without flicker.
    /// </summary>
    internal class ListViewFlickerFree : ListView
    {
        private bool _retrieving;

        public ListViewFlickerFree()
        {
            DoubleBuffered = true;
        }

        protected override void OnRetrieveVirtualItem(RetrieveVirtualItemEventArgs e)
        {
            _retrieving = true;
            try
            {
                base.OnRetrieveVirtualItem(e);
            }
            finally
            {
                _retrieving = false;
            }
        }

        /// <summary>
        /// Sets the virtual row count, keeping the selection only where it still fits. Asked while
        /// a row is retrieved for a paint, it changes the count once the paint is over.
        /// </summary>
        public void SetVirtualListSize(int size)
        {
            if (VirtualListSize == size)
                return;
            if (_retrieving && IsHandleCreated)
            {
                BeginInvoke(new MethodInvoker(() => SetVirtualListSize(size)));
                return;
            }
            if (size < VirtualListSize)
                SelectedIndices.Clear();
            VirtualListSize = size;
        }
    }
}
