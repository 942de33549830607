// Stand-in for the client of the maker's update service, which cannot be had here. It tells the
// user that no update service can be reached and reports that no update was installed.
using System;
using System.Windows.Forms;

namespace AutoUpdateWrapper
{
    public class ManagedAutoUpdate : IDisposable
    {
        // Returns true only when an update was installed and the caller should close.
        public bool ShowWizzard(IntPtr owner, string productName, bool option)
        {
            MessageBox.Show(Control.FromHandle(owner), "No update service can be reached.", productName,
                MessageBoxButtons.OK, MessageBoxIcon.Information);
            return false;
        }

        public void Dispose()
        {
        }
    }
}
