/*
 * Shows a fixed-size dialog with the option's name, the application version and the module serial
 * number; ShowInfo rebuilds the label at construction, with an empty serial, and again each time
 * SetACTSerial supplies one.
 */
using System.Drawing;
using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// Shows the option's release and the serial number of its module.
    /// </summary>
    public class AboutDialog : ETOBaseForm
    {
        private readonly Label infoLabel;
        /// <summary>
        /// Starts empty, so the label shows no serial until SetACTSerial is called.
        /// </summary>
        private string serial = "";

        public AboutDialog()
        {
            Text = "About Electrical Transport Option";
            ShowInTaskbar = false;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            ClientSize = new Size(300, 100);
            infoLabel = new Label();
            infoLabel.Location = new Point(12, 12);
            infoLabel.Size = new Size(276, 48);
            Button okButton = new Button();
            okButton.Text = "OK";
            okButton.Location = new Point(213, 68);
            okButton.Size = new Size(75, 23);
            // Close goes through ETOBaseForm.OnFormClosing, so until the form is made closable it
            // is only hidden and can be shown again.
            okButton.Click += (s, e) => Close();
            Controls.Add(infoLabel);
            Controls.Add(okButton);
            AcceptButton = okButton;
            ShowInfo();
        }

        public void SetACTSerial(string serialNo)
        {
            serial = serialNo;
            ShowInfo();
        }

        private void ShowInfo()
        {
            infoLabel.Text = "Electrical Transport Option\n" + ACTApplication.Instance().GetAppVersion() + "\nModule serial number: " + serial;
        }
    }
}
