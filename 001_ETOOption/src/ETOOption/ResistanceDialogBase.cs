using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// What the simple and the advanced resistance dialog share: the dialog's own ResistanceParams
    /// with one group of settings for each shown channel bound to it, the Measure/Stop button that
    /// a timer follows together with the progress bar, and the data logging choice.
    /// </summary>
    public class ResistanceDialogBase : ETOBaseForm
    {
        protected ResistanceParams measure;
        protected QmapDlg qdlg;
        protected bool measuring;
        protected GroupBox[] settingsGroup;
        protected Button okButton;
        private TextBox[] countBox;
        private TextBox[] ampBox;
        private TextBox[] avgTimeBox;
        private ComboBox[] freqBox;
        private float[][] freqlist;
        private int[] groupChannel;
        private Button closeButton;
        private Button dataLoggingButton;
        private ProgressBar measureProgress;
        private Timer stopCheckTimer;
        private bool valueRefused;

        /// <summary>
        /// Builds groups settings groups side by side at height top; their rows start below
        /// firstRow rows the derived dialog fills itself.
        /// </summary>
        protected ResistanceDialogBase(int groups, int top, int firstRow)
        {
            string[] rows = { "Measurements", "Amplitude (mA)", "Frequency (Hz)", "Averaging time (s)" };
            settingsGroup = new GroupBox[groups];
            countBox = new TextBox[groups];
            ampBox = new TextBox[groups];
            avgTimeBox = new TextBox[groups];
            freqBox = new ComboBox[groups];
            freqlist = new float[groups][];
            groupChannel = new int[groups];
            SuspendLayout();
            for (int g = 0; g < groups; g++)
            {
                settingsGroup[g] = new GroupBox();
                settingsGroup[g].Location = new Point(8 + g * 266, top);
                settingsGroup[g].Size = new Size(258, 30 + 26 * (firstRow + rows.Length));
                countBox[g] = new TextBox();
                ampBox[g] = new TextBox();
                freqBox[g] = new ComboBox();
                freqBox[g].DropDownStyle = ComboBoxStyle.DropDownList;
                avgTimeBox[g] = new TextBox();
                Control[] boxes = { countBox[g], ampBox[g], freqBox[g], avgTimeBox[g] };
                for (int r = 0; r < rows.Length; r++)
                {
                    Label label = new Label();
                    label.Text = rows[r];
                    label.Location = new Point(8, 23 + 26 * (firstRow + r));
                    label.Size = new Size(120, 16);
                    boxes[r].Location = new Point(130, 20 + 26 * (firstRow + r));
                    boxes[r].Size = new Size(120, 20);
                    settingsGroup[g].Controls.Add(label);
                    settingsGroup[g].Controls.Add(boxes[r]);
                }
                countBox[g].Validating += countBox_Validating;
                ampBox[g].Validating += ampBox_Validating;
                avgTimeBox[g].Validating += avgTimeBox_Validating;
                freqBox[g].SelectedIndexChanged += freqBox_SelectedIndexChanged;
                Controls.Add(settingsGroup[g]);
            }
            int bottom = top + settingsGroup[0].Height + 8;
            measureProgress = new ProgressBar();
            measureProgress.Location = new Point(8, bottom);
            measureProgress.Size = new Size(266 * groups - 8, 16);
            dataLoggingButton = new Button();
            dataLoggingButton.Text = "Data Logging";
            dataLoggingButton.Location = new Point(8, bottom + 24);
            dataLoggingButton.Size = new Size(90, 23);
            dataLoggingButton.Click += dataLoggingButton_Click;
            closeButton = new Button();
            closeButton.Text = "Close";
            closeButton.Location = new Point(266 * groups - 83, bottom + 24);
            closeButton.Size = new Size(75, 23);
            closeButton.Click += (s, e) => Close();
            okButton = new Button();
            okButton.Text = "Measure";
            okButton.Location = new Point(266 * groups - 164, bottom + 24);
            okButton.Size = new Size(75, 23);
            okButton.Click += okButton_Click;
            stopCheckTimer = new Timer();
            stopCheckTimer.Interval = 500;
            stopCheckTimer.Tick += stopCheckTimer_Tick;
            Controls.AddRange(new Control[] { measureProgress, dataLoggingButton, okButton, closeButton });
            ClientSize = new Size(266 * groups + 2, bottom + 55);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            ShowInTaskbar = false;
            ResumeLayout(false);

            measure = new ResistanceParams(new ResistanceMeasure());
            qdlg = new QmapDlg();
            qdlg.MapFilePath = ACTApplication.Instance().DefaultMapfilePath;
        }

        /// <summary>
        /// Shows channel ch's settings in group g: the boxes write into its numbered properties and
        /// the frequency list holds its permitted frequencies with its own selected.
        /// </summary>
        protected void BindGroup(int g, int ch)
        {
            string n = (ch + 1).ToString();
            groupChannel[g] = ch;
            settingsGroup[g].Text = "Channel " + n;
            countBox[g].DataBindings.Clear();
            ampBox[g].DataBindings.Clear();
            avgTimeBox[g].DataBindings.Clear();
            countBox[g].DataBindings.Add("Text", measure, "MeasureCount" + n, false, DataSourceUpdateMode.OnValidation);
            ampBox[g].DataBindings.Add("Text", measure, "Amplitude" + n, false, DataSourceUpdateMode.OnValidation);
            avgTimeBox[g].DataBindings.Add("Text", measure, "AveragingTime" + n, false, DataSourceUpdateMode.OnValidation);
            float frequency = measure.get_Frequency(ch);
            freqlist[g] = ACTApplication.Instance().ACTHW.get_PermittedResistanceFrequencies(ch);
            freqBox[g].Items.Clear();
            foreach (float f in freqlist[g])
            {
                freqBox[g].Items.Add(f.ToString());
            }
            freqBox[g].SelectedIndex = Array.IndexOf(freqlist[g], frequency);
        }

        /// <summary>
        /// Sets the run mode of each channel for the run about to start; false refuses the start.
        /// </summary>
        protected virtual bool SetRunModes()
        {
            return true;
        }

        private void freqBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            int g = Array.IndexOf(freqBox, sender);
            if (freqBox[g].SelectedIndex >= 0)
            {
                measure.set_Frequency(groupChannel[g], freqlist[g][freqBox[g].SelectedIndex]);
            }
        }

        private void countBox_Validating(object sender, CancelEventArgs e)
        {
            Refuse((TextBox)sender, !Validation.IsGTZInt(((TextBox)sender).Text), "The number of measurements must be an integer value greater than zero.");
        }

        private void ampBox_Validating(object sender, CancelEventArgs e)
        {
            Refuse((TextBox)sender, !Validation.IsGTZero(((TextBox)sender).Text), "Amplitude must be a value greater than zero.");
        }

        private void avgTimeBox_Validating(object sender, CancelEventArgs e)
        {
            Refuse((TextBox)sender, !Validation.IsGTZero(((TextBox)sender).Text), "Averaging time must be a value greater than zero.");
        }

        /// <summary>
        /// An invalid value is not taken: the box shows the stored value again.
        /// </summary>
        private void Refuse(TextBox box, bool invalid, string message)
        {
            if (invalid)
            {
                MessageBox.Show(message);
                box.DataBindings["Text"].ReadValue();
                valueRefused = true;
            }
        }

        /// <summary>
        /// Measure starts the run once every box holds a valid value; Stop ends it. The button
        /// stays disabled until stopCheckTimer sees the request taken.
        /// </summary>
        private void okButton_Click(object sender, EventArgs e)
        {
            okButton.Enabled = false;
            if (okButton.Text != "Measure")
            {
                measure.AbortMeasure(0);
                return;
            }
            // A refused value does not cancel validation, so that the dialog can always be
            // closed; the refusals are counted here.
            valueRefused = false;
            ValidateChildren();
            if (valueRefused || !SetRunModes() || measure.CheckSequenceMeasureRunning())
            {
                okButton.Enabled = true;
                return;
            }
            measuring = true;
            RunLoggedMeasure(measure, qdlg);
            measureProgress.Value = 0;
            measureProgress.Maximum = Math.Max(1, CountedMeasures(measure.get_MeasureCount));
            stopCheckTimer.Enabled = true;
        }

        /// <summary>
        /// Sums value over the channels that take a counted number of measurements.
        /// </summary>
        private int CountedMeasures(Func<int, int> value)
        {
            int sum = 0;
            for (int ch = 0; ch < 2; ch++)
            {
                if (measure.runMode[ch] == 3)
                {
                    sum += value(ch);
                }
            }
            return sum;
        }

        private void stopCheckTimer_Tick(object sender, EventArgs e)
        {
            if (MeasureBase.measureRequestPending)
            {
                return;
            }
            if (!okButton.Enabled)
            {
                okButton.Text = okButton.Text == "Measure" ? "Stop" : "Measure";
                okButton.Enabled = true;
            }
            MeasureBase command = (MeasureBase)measure.command;
            measureProgress.Value = Math.Min(measureProgress.Maximum, CountedMeasures(command.get_MeasureNumber));
            if (command.measureStopped || measure.IsSeqMeasureRunning())
            {
                okButton.Text = "Measure";
                measuring = false;
                measureProgress.Value = 0;
                stopCheckTimer.Enabled = false;
            }
        }

        private void dataLoggingButton_Click(object sender, EventArgs e)
        {
            qdlg.ShowDialog(this);
        }

        /// <summary>
        /// The dialog stays open while it measures; otherwise it is hidden (ETOBaseForm) and the
        /// console's measurement choice is cleared.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (measuring)
            {
                e.Cancel = true;
                MessageBox.Show("Dialog may not be closed while a measurement is running.");
                return;
            }
            ACTApplication.Instance().actConsoleDlg.RestoreMeasurementSelect();
            base.OnFormClosing(e);
        }
    }
}
