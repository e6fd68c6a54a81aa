using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// Shows the option's release and the serial number of its module.
    /// </summary>
    public class AboutDialog : ETOBaseForm
    {
        private readonly Label infoLabel;
        private string serial = "";

        public AboutDialog()
        {
            Text = "About Electrical Transport Option";
            ShowInTaskbar = false;
            infoLabel = new Label();
            infoLabel.Dock = DockStyle.Fill;
            Controls.Add(infoLabel);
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
