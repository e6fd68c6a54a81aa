using System.Drawing;
using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// Resistance measurement dialog with every setting, shown while the advanced item is checked:
    /// an action for each channel, as the sequence command offers them.
    /// </summary>
    public class ResistanceMeasurementDlg : ResistanceDialogBase
    {
        public ResistanceMeasurementDlg()
            : base(2, 4, 1)
        {
            for (int ch = 0; ch < 2; ch++)
            {
                ComboBox actionBox = new ComboBox();
                actionBox.DropDownStyle = ComboBoxStyle.DropDownList;
                actionBox.Items.AddRange(new object[] { "Do Nothing", "Start Excitation", "Start Continuous Measure", "Perform N-Measurements", "Stop Measurement", "Stop Excitation" });
                actionBox.Location = new Point(8, 20);
                actionBox.Size = new Size(242, 21);
                settingsGroup[ch].Controls.Add(actionBox);
                actionBox.DataBindings.Add("SelectedIndex", measure, ch == 0 ? "RunMode1" : "RunMode2", false, DataSourceUpdateMode.OnPropertyChanged);
                BindGroup(ch, ch);
            }
            CheckBox holdBox = new CheckBox();
            holdBox.Text = "Use the excitation of Start Excitation and keep it on after measuring";
            holdBox.Location = new Point(8, settingsGroup[0].Bottom + 2);
            holdBox.Size = new Size(524, 30);
            holdBox.DataBindings.Add("Checked", measure, "HoldParams", false, DataSourceUpdateMode.OnPropertyChanged);
            Controls.Add(holdBox);
            foreach (Control control in Controls)
            {
                if (!(control is GroupBox) && control != holdBox)
                {
                    control.Top += 32;
                }
            }
            ClientSize = new Size(ClientSize.Width, ClientSize.Height + 32);
            Text = "Resistance (Advanced)";
        }

        /// <summary>
        /// The run modes are the chosen actions; at least one channel must have one.
        /// </summary>
        protected override bool SetRunModes()
        {
            if (measure.runMode[0] == 0 && measure.runMode[1] == 0)
            {
                MessageBox.Show("Choose an action for at least one channel.");
                return false;
            }
            return true;
        }
    }
}
