using System.Drawing;
using System.Windows.Forms;

namespace InstallDORDALIO
{
    /// <summary>
    /// The last dialog of an interactive install: success, or the failure with the installer's exit code.
    /// </summary>
    public class Completed : Form
    {
        public Completed(string exitCode)
        {
            bool success = exitCode == "0";
            Text = "IXVEVO Support Assistant";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            MaximizeBox = false;
            MinimizeBox = false;
            ClientSize = new Size(375, 112);
            Label message = new Label
            {
                Dock = DockStyle.Top,
                Height = 62,
                TextAlign = ContentAlignment.MiddleCenter,
                Text = Program.InstallSettings.getResourceTranslation(success ? "Install_Completed" : "Install_Failed") + (success ? "" : " " + exitCode)
            };
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(150, 72), Size = new Size(75, 25) };
            Controls.Add(ok);
            Controls.Add(message);
            AcceptButton = ok;
        }
    }
}
