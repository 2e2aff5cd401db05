using System;
using System.Drawing;
using System.Windows.Forms;

namespace UninstallDORDALIO
{
    /// <summary>
    /// The window the user sees once the assistant is removed, while the uninstaller finishes its work (it is shown
    /// without a message loop and goes when the uninstaller exits). performPostUninstall removes the support shortcuts
    /// the installer made in the Start menu, except on an upgrade, which makes them again.
    /// </summary>
    class PostUninstall : Form
    {
        private readonly bool isUpgrade;

        public PostUninstall(bool isUpgrade)
        {
            this.isUpgrade = isUpgrade;
            Text = "IXVEVO Support Assistant";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(420, 110);
            Controls.Add(new Label
            {
                Text = "IXVEVO Support Assistant has been removed from this computer.\r\n\r\nFinishing the removal of its support shortcuts and files...",
                Location = new Point(16, 16),
                Size = new Size(390, 80)
            });
        }

        /// <summary>
        /// Paints the window, then deletes the "IXVEVO Help and Support" Start-menu folder (not on an upgrade).
        /// </summary>
        public void performPostUninstall()
        {
            Application.DoEvents();
            if (!isUpgrade)
            {
                Program.LogMessage("Removing the support shortcuts");
                Tasks.deleteFiles(Environment.GetEnvironmentVariable("programdata") + "\\Microsoft\\Windows\\Start Menu\\Programs\\IXVEVO Help and Support");
            }
            Application.DoEvents();
        }
    }
}
