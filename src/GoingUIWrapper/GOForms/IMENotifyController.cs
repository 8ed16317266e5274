/*
 * Shows a notice in a label-sized window at the bottom right of the primary screen's working area,
 * and hides the window when the notice is empty.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using GOForms.GOWidgets;

namespace GOForms
{
    /// <summary>The notify window, at the bottom right of the screen; an empty notice hides it.</summary>
    internal class IMENotifyController : IDisposable
    {
        internal readonly PopupForm Form = new PopupForm();
        internal readonly Label Label = new Label { AutoSize = true, Padding = new Padding(6) };

        public IMENotifyController()
        {
            Form.Controls.Add(Label);
        }

        public void SetNotifyStr(string notify)
        {
            Label.Text = notify;
            // Sized first, because the location below is computed from the window's new width and
            // height.
            Form.ClientSize = Label.PreferredSize;
            Rectangle screen = Screen.PrimaryScreen.WorkingArea;
            Form.Location = new Point(screen.Right - Form.Width, screen.Bottom - Form.Height);
            Form.Visible = notify.Length != 0;
        }

        public void Dispose() => Form.Dispose();
    }
}
