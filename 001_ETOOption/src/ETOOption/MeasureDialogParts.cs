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
            throw new NotImplementedException();
        }

        private void BindChannel(int ch)
        {
            throw new NotImplementedException();
        }

        private void okButton_Click(object sender, EventArgs e)
        {
            throw new NotImplementedException();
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
                int freq = freqlist.FindIndex(f => Math.Abs(f - measure.get_Frequency(ch)) < 1E-05);
                if (freq >= 0)
                {
                    cbFreq.SelectedIndex = freq;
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
            throw new NotImplementedException();
        }
    }
}
