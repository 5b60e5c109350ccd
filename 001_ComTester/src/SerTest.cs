/*
 * Exposes a COM-visible class whose instance property returns a shared static flag after showing a
 * message box.
 */
using System.Runtime.InteropServices;
using System.Windows.Forms;
namespace ComTester
{
    [ComVisible(true)]
    public class SerTest
    {
        /// <summary>
        /// Static, so every instance reports the same value.
        /// </summary>
        public static bool Connected = false;
        
        public bool IsConnected
        {
            get
            {
                // Modal, so each read blocks until the dialog closes.
                MessageBox.Show("Connected called");
                return Connected;
            }
        }
    }
}
