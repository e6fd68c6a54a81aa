using System;
using System.Windows.Forms;

namespace ETOOption
{
    public partial class DVDIDialog
    {
        private bool measuring;

        /// <summary>
        /// Creates the dialog's dV/dI measure and binds its settings to the controls.
        /// </summary>
        private void CreateMeasure()
        {
            this.measure = new DVDIParams(new DVDIMeasure());
            this.GetFreqRange();
            this.BindChannel(this.measure.ChannelSelect);
        }

        /// <summary>
        /// Shows channel ch's settings: the boxes write into its numbered properties, the gain
        /// and frequency lists select its stored values, the picker shows its quadrants.
        /// </summary>
        private void BindChannel(int ch)
        {
            this.measure.ChannelSelect = ch;
            string n = (ch + 1).ToString();
            Control[] boxes = { this.tbACPeak, this.tbDCPeak, this.tbSteps, this.tbAvgTime, this.tbSettlingCycles, this.cbAutoRange, this.cbRampToStart, this.cbWiring };
            foreach (Control box in boxes)
                box.DataBindings.Clear();
            this.tbACPeak.DataBindings.Add("Text", this.measure, "Amplitude" + n, false, DataSourceUpdateMode.OnValidation);
            this.tbDCPeak.DataBindings.Add("Text", this.measure, "DCAmplitudeCh" + n, false, DataSourceUpdateMode.OnValidation);
            this.tbSteps.DataBindings.Add("Text", this.measure, "StepsPerQuadrantCh" + n, false, DataSourceUpdateMode.OnValidation);
            this.tbAvgTime.DataBindings.Add("Text", this.measure, "AveragingTime" + n, false, DataSourceUpdateMode.OnValidation);
            this.tbSettlingCycles.DataBindings.Add("Text", this.measure, "SettlingTimeCh" + n, false, DataSourceUpdateMode.OnValidation);
            this.cbAutoRange.DataBindings.Add("Checked", this.measure, "AutoRange" + n, false, DataSourceUpdateMode.OnValidation);
            this.cbRampToStart.DataBindings.Add("Checked", this.measure, "RampToStartCh" + n, false, DataSourceUpdateMode.OnValidation);
            this.cbWiring.DataBindings.Add("SelectedIndex", this.measure, "WireSetup" + n, false, DataSourceUpdateMode.OnPropertyChanged);
            this.tbStepSize.Text = (this.measure.get_DCAmplitude(ch) / this.measure.get_StepsPerQuadrant(ch)).ToString();
            this.quadPicker.SetQuadrants(this.measure.get_QuadrantStart(ch), this.measure.get_QuadrantEnd(ch));

            // The same index as UpdateGain splits: 4-wire ranges 5 and up use preamp config 3.
            int preampcfg = (this.measure.get_PreampConfig(ch) >= 3) ? 5 : 0;
            this.gainBox.SelectedIndex = this.measure.get_PGAGain(ch) * 2 + this.measure.get_ModuleGain(ch) + preampcfg;
            int freqIndex = this.freqlist.IndexOf(this.measure.get_Frequency(ch));
            if (freqIndex >= 0)
                this.cbFreq.SelectedIndex = freqIndex;
        }

        /// <summary>
        /// Measure starts the sweep over the picked quadrants; Stop asks the running one to stop.
        /// The button stays disabled until stopCheckTimer sees the request taken.
        /// </summary>
        private unsafe void okButton_Click(object sender, EventArgs e)
        {
            this.okButton.Enabled = false;
            if (this.okButton.Text != "Measure")
            {
                this.StopMeasure();
                return;
            }
            if (!this.OkToRunMeasure())
            {
                this.okButton.Enabled = true;
                return;
            }
            this.measuring = true;
            int ch = this.measure.ChannelSelect;
            int start, end;
            this.quadPicker.GetQuadrants(&start, &end);
            this.measure.set_QuadrantStart(ch, start);
            this.measure.set_QuadrantEnd(ch, end);
            this.UpdateFrequency();
            this.UpdateGain(ch);
            RunLoggedMeasure(this.measure, this.qdlg);
            // One step of the bar for each point of the sweep.
            this.measureProgress.Maximum = Math.Max(1, (end - start) * this.measure.get_StepsPerQuadrant(ch));
            this.quadPicker.HideSelect = true;
            this.quadPicker.DisplayProgress = true;
            this.stopCheckTimer.Enabled = true;
        }
    }

    public partial class DVDISeqDlg
    {
        /// <summary>
        /// Binds the controls to channel ch's settings (as IVSeqDlg does) and shows its step size,
        /// quadrants, range and frequency.
        /// </summary>
        private void BindChannel(int ch)
        {
            if (measure != null)
            {
                measure.ChannelSelect = ch;
                // Property names end in the 1-based channel: Amplitude1, DCAmplitudeCh2, ...
                string n = (ch + 1).ToString();
                Bind(tbACPeak, "Text", "Amplitude" + n, DataSourceUpdateMode.OnValidation);
                Bind(tbDCPeak, "Text", "DCAmplitudeCh" + n, DataSourceUpdateMode.OnValidation);
                Bind(tbSteps, "Text", "StepsPerQuadrantCh" + n, DataSourceUpdateMode.OnValidation);
                Bind(tbAvgTime, "Text", "AveragingTime" + n, DataSourceUpdateMode.OnValidation);
                Bind(tbSettlingCycles, "Text", "SettlingTimeCh" + n, DataSourceUpdateMode.OnValidation);
                Bind(cbRampToStart, "Checked", "RampToStartCh" + n, DataSourceUpdateMode.OnPropertyChanged);
                Bind(cbAutoRange, "Checked", "AutoRange" + n, DataSourceUpdateMode.OnPropertyChanged);
                Bind(cbWiring, "SelectedIndex", "WireSetup" + n, DataSourceUpdateMode.OnPropertyChanged);
                tbStepSize.Text = (measure.get_DCAmplitude(ch) / measure.get_StepsPerQuadrant(ch)).ToString();
                quadPicker.SetQuadrants(measure.get_QuadrantStart(ch), measure.get_QuadrantEnd(ch));
                // The inverse of UpdateGain: config 3 or more is the upper 4-wire block from 5.
                int index = measure.get_ModuleGain(ch) + measure.get_PGAGain(ch) * 2 + (measure.get_PreampConfig(ch) >= 3 ? 5 : 0);
                gainBox.SelectedIndex = index;
                gainBox.Text = gainBox.Items[index].ToString();
                int freqIndex = freqlist.FindIndex(f => Math.Abs(f - measure.get_Frequency(ch)) < 1E-05);
                if (freqIndex >= 0)
                {
                    cbFreq.SelectedIndex = freqIndex;
                }
                cbFreq.Text = String.Format("{0:F}", Math.Truncate(measure.get_Frequency(ch) * 10.0) / 10.0);
            }
        }

        /// <summary>
        /// Replaces the control's binding by one to the measure's member.
        /// </summary>
        private void Bind(Control control, string property, string member, DataSourceUpdateMode mode)
        {
            control.DataBindings.Clear();
            control.DataBindings.Add(property, measure, member, false, mode);
        }

        /// <summary>
        /// Takes over what the controls do not write themselves: the quadrants and the data logging
        /// choices.
        /// </summary>
        private unsafe void okButton_Click(object sender, EventArgs e)
        {
            int start, end;
            quadPicker.GetQuadrants(&start, &end);
            measure.set_QuadrantStart(measure.ChannelSelect, start);
            measure.set_QuadrantEnd(measure.ChannelSelect, end);
            measure.MapFile = qdlg.MapFilePath;
            measure.DataMask = qdlg.DataMask;
        }
    }

    public partial class IVDialog
    {
        private bool measuring;

        /// <summary>
        /// Creates the dialog's I-V measure and binds its settings to the controls.
        /// </summary>
        private void CreateMeasure()
        {
            measure = new IVParams(new IVMeasure());
            GetFreqRange();
            BindChannel(measure.ChannelSelect);
        }
    }
}
