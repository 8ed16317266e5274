using System.Drawing;
using System.Windows.Forms;

namespace GOForms.GOWidgets
{
    /// <summary>
    /// The IME's windows: borderless, top-most, outside the taskbar, placed where they are told, and
    /// shown without taking the focus from the application being typed into.
    /// </summary>
    internal class PopupForm : Form
    {
        public PopupForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            TopMost = true;
            BackColor = Color.White;
        }

        protected override bool ShowWithoutActivation => true;

        public void RequestSetLocation(int x, int y)
        {
            Location = new Point(x, y);
        }

        /// <summary>Shows the window, if hidden, and raises it above the others.</summary>
        public void SetWindowToFront()
        {
            Show();
            BringToFront();
        }
    }
}
