using System;
using System.Drawing;
using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// Sample configuration dialog: which samples are installed on the option's channels. OK puts
    /// each channel's sample into the data file header as an INFO line.
    /// </summary>
    public class SampleConfigurationDlg : ETOBaseForm
    {
        private readonly TextBox[] sampleBox = new TextBox[2];

        public SampleConfigurationDlg()
        {
            Button okButton = new Button();
            Button cancelButton = new Button();
            SuspendLayout();
            for (int ch = 0; ch < 2; ch++)
            {
                Label label = new Label();
                label.Text = string.Format("Ch. {0:D} sample", ch + 1);
                label.Location = new Point(12, 15 + 28 * ch);
                label.Size = new Size(90, 16);
                sampleBox[ch] = new TextBox();
                sampleBox[ch].Location = new Point(104, 12 + 28 * ch);
                sampleBox[ch].Size = new Size(220, 20);
                Controls.Add(label);
                Controls.Add(sampleBox[ch]);
            }
            okButton.Text = "OK";
            okButton.Location = new Point(168, 72);
            okButton.Size = new Size(75, 23);
            okButton.Click += okButton_Click;
            cancelButton.Text = "Cancel";
            cancelButton.Location = new Point(249, 72);
            cancelButton.Size = new Size(75, 23);
            cancelButton.Click += (s, e) => Close();
            Controls.Add(okButton);
            Controls.Add(cancelButton);
            AcceptButton = okButton;
            ClientSize = new Size(336, 107);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            Text = "Sample Configuration";
            ShowInTaskbar = false;
            ResumeLayout(false);
        }

        private void okButton_Click(object sender, EventArgs e)
        {
            ACTLogFile logger = ACTApplication.Instance().logger;
            logger.ClearInfoItems();
            for (int ch = 0; ch < 2; ch++)
            {
                if (sampleBox[ch].Text.Trim() != "")
                {
                    logger.AddInfoItem(string.Format(" SAMPLE{0:D}, {1}", ch + 1, sampleBox[ch].Text.Trim()));
                }
            }
            Close();
        }
    }
}
