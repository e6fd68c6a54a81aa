/*
 * Lets the user edit a two-channel resistance measurement command held in a ResistanceParams
 * object. The constructor builds the controls, fills each frequency box from the hardware's
 * permitted frequencies and prepares the data-logging dialog. The caller then runs BindMeasure,
 * which loads the range lists, binds the controls to the command and selects the stored range and
 * frequency. After that, event handlers turn user choices into command settings: range index into
 * preamp config, PGA gain and module gain; frequency into a minimum averaging time; action choice
 * into enabled controls. The stopUpdates and closingCanceled flags coordinate the handlers with
 * the dialog's show and close.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ETOOption
{
    /// <summary>
    /// A fixed, topmost, modal-style form with one group per channel, each holding excitation,
    /// preamp and measurement settings, plus a shared use-existing option and OK, Cancel, Help and
    /// Data Logging buttons.
    /// </summary>
    public class ResistanceSeqMeasurementDlg : System.Windows.Forms.Form
    {
        private System.Windows.Forms.GroupBox gbSettingsCh1;

        private System.Windows.Forms.TextBox measureCountCh1;

        private System.Windows.Forms.Label lbSettings5Ch1;

        private System.Windows.Forms.Label lbSettings1Ch1;

        private System.Windows.Forms.TextBox tbAvgTimeCh1;

        private System.Windows.Forms.Label averageUnitLabel;

        private System.Windows.Forms.TextBox tbACPeak_Ch2;

        private System.Windows.Forms.ComboBox cbFreqCh2;

        private System.Windows.Forms.Label label24;

        private System.Windows.Forms.GroupBox groupBox1;

        private System.Windows.Forms.GroupBox gbPreampCh1;

        private System.Windows.Forms.Label moduleGainLabel;

        /// <summary>
        /// Its item list is swapped by wiring: eleven voltage ranges for index 0 and six current
        /// ranges otherwise. UpdateGain decodes the selected index into hardware settings, so the
        /// item order matters.
        /// </summary>
        private System.Windows.Forms.ComboBox gainBox1;

        private System.Windows.Forms.Label pgaGainLabel;

        private System.Windows.Forms.Label gainLabel;

        private System.Windows.Forms.CheckBox cbAutoRangeCh1;

        private System.Windows.Forms.GroupBox gbExcitationCh1;

        private System.Windows.Forms.Label ampUnits1;

        private System.Windows.Forms.TextBox tbACPeak_Ch1;

        private System.Windows.Forms.ComboBox cbFreqCh1;

        private System.Windows.Forms.Label _ACPeakLabel;

        private System.Windows.Forms.Label label1;

        private System.Windows.Forms.Label label23;

        private System.Windows.Forms.GroupBox gbExcitationCh2;

        private System.Windows.Forms.Button helpButton;

        private System.Windows.Forms.Button closeButton;

        private System.Windows.Forms.Button Ok_button;

        private System.Windows.Forms.GroupBox groupBox3;

        private System.Windows.Forms.GroupBox gbSettingsCh2;

        private System.Windows.Forms.TextBox measureCountCh2;

        private System.Windows.Forms.Label label18;

        private System.Windows.Forms.TextBox tbAvgTimeCh2;

        private System.Windows.Forms.GroupBox gbPreampCh2;

        private System.Windows.Forms.Label label20;

        private System.Windows.Forms.ComboBox gainBox2;

        private System.Windows.Forms.Label label21;

        private System.Windows.Forms.Label label22;

        private System.Windows.Forms.CheckBox cbAutoRangeCh2;

        private System.Windows.Forms.Panel panel1;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components;

        private System.Windows.Forms.Label lbSettings6Ch1;

        private System.Windows.Forms.Label lbSettings2Ch1;

        private System.Windows.Forms.Label label8;

        private System.Windows.Forms.Label lbSettings6Ch2;

        private System.Windows.Forms.Label lbSettings2Ch2;

        private System.Windows.Forms.Label lbSettings5Ch2;

        private System.Windows.Forms.Label lbSettings1Ch2;

        private System.Windows.Forms.Label label17;

        private System.Windows.Forms.Label label19;

        private System.Windows.Forms.Label label26;

        private System.Windows.Forms.Label label4;

        private System.Windows.Forms.ComboBox cbCh1Wiring;

        private System.Windows.Forms.Label label5;

        private System.Windows.Forms.Label label9;

        private System.Windows.Forms.Label label10;

        private System.Windows.Forms.ComboBox cbCh2Wiring;

        private System.Windows.Forms.Label ampUnits2;

        private System.Windows.Forms.Button logDataButton;

        /// <summary>
        /// Action indices used throughout: 0 Do Nothing, 1 Start Excitation, 2 Start Continuous
        /// Measure, 3 Perform N-Measurements, 4 Stop Measurement, 5 Stop Excitation.
        /// </summary>
        private System.Windows.Forms.ComboBox cbMainCh1;

        private System.Windows.Forms.ComboBox cbMainCh2;

        private System.Windows.Forms.Label lblGainCh1;

        private System.Windows.Forms.Label lblGainCh2;

        private System.Windows.Forms.CheckBox cbUseExisting;

        /// <summary>
        /// The command being edited, set by BindMeasure. Most handlers dereference it, so
        /// BindMeasure must succeed before the user can change anything.
        /// </summary>
        private ResistanceParams measure;

        /// <summary>
        /// Data-logging dialog whose map file path and data mask are copied into the command when
        /// OK is pressed.
        /// </summary>
        protected QmapDlg qdlg;

        /// <summary>
        /// Set by the OK click handler when the command is not acceptable. FormClosing then cancels
        /// that one close and clears the flag.
        /// </summary>
        protected bool closingCanceled;

        /// <summary>
        /// True from construction until the form is first shown. While it is set, the gain and
        /// wiring handlers do nothing, so the binding in BindMeasure does not rewrite preamp
        /// settings or reset the range lists.
        /// </summary>
        protected bool stopUpdates;

        /// <summary>
        /// One list per channel of the permitted frequencies, in the same order as the items of
        /// cbFreqCh1 and cbFreqCh2. UpdateFrequency uses a box's SelectedIndex to look up the
        /// frequency here.
        /// </summary>
        protected System.Collections.Generic.List<float>[] freqlist;

        /// <summary>
        /// Builds the controls, creates empty frequency lists and fills them and the boxes, then
        /// creates the logging dialog with the application's default map file path.
        /// </summary>
        public ResistanceSeqMeasurementDlg()
        {
            // If any step throws, the finally block disposes the partly built form before the
            // exception propagates.
            bool constructed = false;
            try
            {
                InitializeComponent();

                freqlist = new System.Collections.Generic.List<float>[2];
                freqlist[0] = new System.Collections.Generic.List<float>();
                freqlist[1] = new System.Collections.Generic.List<float>();
                closingCanceled = false;
                stopUpdates = true;
                // Needs freqlist to exist, so it must stay after the two lists are created.
                GetFreqRange();

                qdlg = new QmapDlg();
                qdlg.MapFilePath = ACTApplication.Instance().DefaultMapfilePath;
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    base.Dispose(true);
                }
            }
        }

        /// <summary>
        /// Returns false and changes nothing when the argument is not a ResistanceParams. Otherwise
        /// it loads each channel's range list for its wiring, adds the bindings, selects the stored
        /// range and frequency, and copies the logging settings into qdlg.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool BindMeasure(CommandParamsBase rMeasure)
        {
            int freqCh;
            System.Windows.Forms.ComboBox box;
            Label label;
            bool bound = false;
            measure = rMeasure as ResistanceParams;
            if (measure != null)
            {
                int gainCh = 0;
                do
                {
                    if (gainCh == 0)
                    {
                        box = gainBox1;
                        label = ampUnits1;
                    }
                    else
                    {
                        box = gainBox2;
                        label = ampUnits2;
                    }
                    // A non-zero wiring setup gets the six current ranges and a V amplitude unit.
                    // Zero gets the eleven voltage ranges and mA. This matches the wiring change
                    // handlers, so the later SelectedIndex assignment finds the right list.
                    if (measure.get_WireSetup(gainCh) != 0)
                    {
                        box.Items.Clear();
                        box.Items.AddRange(new object[] { "400 nA", "130 nA", "40 nA", "13 nA", "4 nA", "1.3 nA" });
                        box.Text = "400 nA";
                        label.Text = "V";
                    }
                    else
                    {
                        box.Items.Clear();
                        box.Items.AddRange(new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4 mV", "1.3 mV", "440 uV", "130 uV", "44 uV" });
                        box.Text = "4 V";
                        label.Text = "mA";
                    }
                    gainCh++;
                }
                while (gainCh < 2);
                bound = true;
                // Combo boxes and the use-existing box write to measure as soon as they change.
                // Text boxes and autorange boxes write only on validation, after their Validating
                // handlers have had a chance to correct the text.
                cbMainCh1.DataBindings.Add("SelectedIndex", measure, "RunMode1", false, DataSourceUpdateMode.OnPropertyChanged);
                cbMainCh2.DataBindings.Add("SelectedIndex", measure, "RunMode2", false, DataSourceUpdateMode.OnPropertyChanged);
                cbUseExisting.DataBindings.Add("Checked", measure, "HoldParams", false, DataSourceUpdateMode.OnPropertyChanged);
                measureCountCh1.DataBindings.Add("Text", measure, "MeasureCount1", false, DataSourceUpdateMode.OnValidation);
                measureCountCh2.DataBindings.Add("Text", measure, "MeasureCount2", false, DataSourceUpdateMode.OnValidation);
                tbAvgTimeCh1.DataBindings.Add("Text", measure, "AveragingTime1", false, DataSourceUpdateMode.OnValidation);
                tbAvgTimeCh2.DataBindings.Add("Text", measure, "AveragingTime2", false, DataSourceUpdateMode.OnValidation);
                tbACPeak_Ch1.DataBindings.Add("Text", measure, "Amplitude1", false, DataSourceUpdateMode.OnValidation);
                tbACPeak_Ch2.DataBindings.Add("Text", measure, "Amplitude2", false, DataSourceUpdateMode.OnValidation);
                cbAutoRangeCh1.DataBindings.Add("Checked", measure, "AutoRange1", false, DataSourceUpdateMode.OnValidation);
                cbAutoRangeCh2.DataBindings.Add("Checked", measure, "AutoRange2", false, DataSourceUpdateMode.OnValidation);
                cbCh1Wiring.DataBindings.Add("SelectedIndex", measure, "WireSetup1", false, DataSourceUpdateMode.OnPropertyChanged);
                cbCh2Wiring.DataBindings.Add("SelectedIndex", measure, "WireSetup2", false, DataSourceUpdateMode.OnPropertyChanged);
                // This is the inverse of UpdateGain: index = module gain + 2 × PGA gain, plus 5
                // when preamp config is 3 or more. Example: module 0, PGA 1, config 3 gives 0 + 2
                // + 5 = 7, the "1.3 mV" item.
                int moduleGain1 = measure.get_ModuleGain(0);
                int pgaOffset1 = measure.get_PGAGain(0) * 2;
                int configOffset1 = 0;
                if (measure.get_PreampConfig(0) >= 3)
                {
                    configOffset1 = 5;
                }
                int range1 = moduleGain1 + pgaOffset1 + configOffset1;
                gainBox1.SelectedIndex = range1;
                gainBox1.Text = gainBox1.Items[range1].ToString();
                int moduleGain2 = measure.get_ModuleGain(1);
                int pgaOffset2 = measure.get_PGAGain(1) * 2;
                int configOffset2 = 0;
                if (measure.get_PreampConfig(1) >= 3)
                {
                    configOffset2 = 5;
                }
                int range2 = moduleGain2 + pgaOffset2 + configOffset2;
                gainBox2.SelectedIndex = range2;
                gainBox2.Text = gainBox2.Items[range2].ToString();
                freqCh = 0;
                do
                {
                    // The display text keeps one decimal by truncation: 12.345 becomes 123.45,
                    // then 123, then 12.3, shown as "12.30".
                    string text = string.Format("{0:F}", Math.Truncate(measure.get_Frequency(freqCh) * 10d) / 10d);
                    if (freqCh == 0)
                    {
                        box = cbFreqCh1;
                    }
                    else
                    {
                        box = cbFreqCh2;
                    }
                    int i = 0;
                    // Selects the permitted frequency within 0.00001 of the stored one. Selecting
                    // it raises the box's change handler, which writes the frequency back and
                    // raises the averaging time to its minimum if needed. With no match, the
                    // selection is left as it was.
                    if (0 < box.Items.Count)
                    {
                        do
                        {
                            double frequency = freqlist[freqCh][i];
                            if (Math.Abs((float)(frequency - measure.get_Frequency(freqCh))) < 0.00001)
                            {
                                box.SelectedIndex = i;
                                break;
                            }
                            else
                            {
                                i++;
                            }
                        }
                        while (i < box.Items.Count);
                    }
                    box.Text = text;
                    freqCh++;
                }
                while (freqCh < 2);
                // Loads the command's logging settings into qdlg, so the logging dialog opens on
                // them and the OK handler copies them back.
                qdlg.MapFilePath = measure.MapFile;
                qdlg.DataMask = measure.DataMask;
            }
            return bound;
        }

        /// <summary>
        /// Checks an amplitude against the hardware's range for the channel, inclusive at both
        /// ends. An out-of-range value shows a message with the minimum converted by ×1000. For
        /// example, a minimum of 0.01 is shown as 10. A null range returns false with no message.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool ValidateACAmp(int ch, float amp)
        {
            MinMaxRange range = ACTApplication.Instance().ACTHW.get_ACAmplitudeRange(ch);
            bool valid = true;
            if (range != null)
            {
                float min = range.min;
                if (amp >= min && amp <= range.max)
                {
                    valid = true;
                }
                else
                {
                    float max = range.max;
                    float minMilli = (float)(min * 1000d);
                    MessageBox.Show(string.Format("AC Amplitude value must be between {0:G}mV and {1:G}V.", minMilli.ToString(), max.ToString()), "Error");
                    valid = false;
                }
            }
            else
            {
                valid = false;
            }
            return valid;
        }

        /// <summary>
        /// Same check as ValidateACAmp, but against the hardware's averaging-time range. It returns
        /// false on a null range or an out-of-range value.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool ValidateAvgTime(int ch, float amp)
        {
            MinMaxRange range = ACTApplication.Instance().ACTHW.get_AvgTimeRange(ch);
            bool valid = true;
            if (range != null)
            {
                float min = range.min;
                if (amp >= min && amp <= range.max)
                {
                    valid = true;
                }
                else
                {
                    float max = range.max;
                    float minMilli = (float)(min * 1000d);
                    MessageBox.Show(string.Format("Averaging time must be between {0:G}mV and {1:G}V.", minMilli.ToString(), max.ToString()), "Error");
                    valid = false;
                }
            }
            else
            {
                valid = false;
            }
            return valid;
        }

        /// <summary>
        /// Disposes the designer container, if one was created. Called only on the disposing path
        /// of Dispose.
        /// </summary>
        private void DisposeComponents()
        {
            System.ComponentModel.Container container = components;
            if (container != null)
            {
                container.Dispose();
            }
        }

        /// <summary>
        /// Sets the enabled state of both excitation groups, both averaging-time boxes, both preamp
        /// groups, the channel 2 wiring box, and the averaging labels of both channels. The
        /// measure-count boxes and the settings groups are left as they are.
        /// </summary>
        protected void EnableControls([MarshalAs(UnmanagedType.U1)] bool enable, [MarshalAs(UnmanagedType.U1)] bool ignoreExcitation)
        {
            gbExcitationCh1.Enabled = enable;
            gbExcitationCh2.Enabled = enable;

            tbAvgTimeCh1.Enabled = enable;
            tbAvgTimeCh2.Enabled = enable;

            gbPreampCh1.Enabled = enable;
            gbPreampCh2.Enabled = enable;
            cbCh2Wiring.Enabled = enable;

            lbSettings1Ch1.Enabled = enable;
            lbSettings2Ch1.Enabled = enable;

            lbSettings1Ch2.Enabled = enable;
            lbSettings2Ch2.Enabled = enable;
        }

        /// <summary>
        /// Called whenever either action combo changes. It enables or disables that channel's
        /// groups for the chosen action, then updates OK, the use-existing box and both channels'
        /// minimum averaging times.
        /// </summary>
        protected void SetActionMode(int channel)
        {
            // Re-enabled on every call, so OK is disabled only while both channels are on Do
            // Nothing.
            Ok_button.Enabled = true;
            if (channel == 1)
            {
                int action = cbMainCh1.SelectedIndex;
                // The count controls are re-enabled for every action except continuous measure.
                // Cases 1 and 2 then disable them again, so they stay active only for actions 0,
                // 3, 4 and 5.
                if (action != 2)
                {
                    lbSettings5Ch1.Enabled = true;
                    lbSettings6Ch1.Enabled = true;
                    measureCountCh1.Enabled = true;
                }
                switch (action)
                {
                    // Do Nothing disables the channel's groups. When the other channel is also on
                    // Do Nothing, there is no action to send and OK is disabled.
                    case 0:
                        {
                            SetGBState(1, false);
                            if (cbMainCh2.SelectedIndex == 0)
                            {
                                Ok_button.Enabled = false;
                            }
                            break;
                        }
                    // Start Excitation and Start Continuous Measure enable the groups but not the
                    // measurement count, which only applies to a fixed number of measurements.
                    case 1:
                        {
                            SetGBState(1, true);
                            lbSettings5Ch1.Enabled = false;
                            lbSettings6Ch1.Enabled = false;
                            measureCountCh1.Enabled = false;
                            break;
                        }
                    case 2:
                        {
                            SetGBState(1, true);
                            lbSettings5Ch1.Enabled = false;
                            lbSettings6Ch1.Enabled = false;
                            measureCountCh1.Enabled = false;
                            break;
                        }
                    // Perform N-Measurements enables all three groups, count included.
                    case 3:
                        {
                            SetGBState(1, true);
                            break;
                        }
                    // Stop Measurement and Stop Excitation need no parameters, so the groups are
                    // disabled.
                    case 4:
                        {
                            SetGBState(1, false);
                            break;
                        }
                    case 5:
                        {
                            SetGBState(1, false);
                            break;
                        }
                }
            }
            else if (channel == 2)
            {
                int action = cbMainCh2.SelectedIndex;
                if (action != 2)
                {
                    lbSettings5Ch2.Enabled = true;
                    lbSettings6Ch2.Enabled = true;
                    measureCountCh2.Enabled = true;
                }
                switch (action)
                {
                    case 0:
                        {
                            SetGBState(2, false);
                            if (cbMainCh1.SelectedIndex == 0)
                            {
                                Ok_button.Enabled = false;
                            }
                            break;
                        }
                    case 1:
                        {
                            SetGBState(2, true);
                            lbSettings5Ch2.Enabled = false;
                            lbSettings6Ch2.Enabled = false;
                            measureCountCh2.Enabled = false;
                            break;
                        }
                    case 2:
                        {
                            SetGBState(2, true);
                            lbSettings5Ch2.Enabled = false;
                            lbSettings6Ch2.Enabled = false;
                            measureCountCh2.Enabled = false;
                            break;
                        }
                    case 3:
                        {
                            SetGBState(2, true);
                            break;
                        }
                    case 4:
                        {
                            SetGBState(2, false);
                            break;
                        }
                    case 5:
                        {
                            SetGBState(2, false);
                            break;
                        }
                }
            }
            // Offered only when some channel performs N measurements, as
            // UseCurrentExcitationAvailable checks.
            cbUseExisting.Enabled = UseCurrentExcitationAvailable();
            // The minimum is two periods of the excitation, each rounded up to 0.01 s. At 10 Hz:
            // 100/10 = 10, ceiling 10, /100 = 0.1, ×2 = 0.2 s. At 30 Hz: 3.33 rounds up to 4,
            // giving 0.08 s. A shorter stored time is raised in both the box and the command.
            double minAvgTime1 = Math.Ceiling(100d / measure.get_Frequency(0)) / 100 * 2;
            if (measure.get_AveragingTime(0) < minAvgTime1)
            {
                tbAvgTimeCh1.Text = string.Format("{0:F}", minAvgTime1);
                measure.set_AveragingTime(0, (float)minAvgTime1);
            }
            double minAvgTime2 = Math.Ceiling(100d / measure.get_Frequency(1)) / 100 * 2;
            if (measure.get_AveragingTime(1) < minAvgTime2)
            {
                tbAvgTimeCh2.Text = string.Format("{0:F}", minAvgTime2);
                measure.set_AveragingTime(1, (float)minAvgTime2);
            }
        }

        /// <summary>
        /// Enables or disables excitation, settings and preamp groups together for channel 1 or 2.
        /// Any other channel number changes nothing.
        /// </summary>
        protected void SetGBState(int channel, [MarshalAs(UnmanagedType.U1)] bool enable)
        {
            if (channel == 1)
            {
                gbExcitationCh1.Enabled = enable;
                gbSettingsCh1.Enabled = enable;
                gbPreampCh1.Enabled = enable;
                return;
            }
            if (channel == 2)
            {
                gbExcitationCh2.Enabled = enable;
                gbSettingsCh2.Enabled = enable;
                gbPreampCh2.Enabled = enable;
            }
        }

        /// <summary>
        /// Replaces each frequency box's items with the hardware's permitted frequencies for that
        /// channel and appends each value to freqlist in the same order. The constructor creates
        /// freqlist empty just before calling this, so box index i and list index i name the same
        /// frequency.
        /// </summary>
        protected void GetFreqRange()
        {
            int ch;
            System.Windows.Forms.ComboBox box;
            int i;
            string text;
            int maxLength;
            ACTApplication app = ACTApplication.Instance();
            ch = 0;
            do
            {
                if (ch == 0)
                {
                    box = cbFreqCh1;
                }
                else
                {
                    box = cbFreqCh2;
                }
                box.Items.Clear();
                maxLength = 0;
                i = 0;
                // With an empty permitted list the box is left empty, and the drop-down width
                // falls back to the box width.
                if (0 < app.ACTHW.get_PermittedResistanceFrequencies(ch).Length)
                {
                    do
                    {
                        float frequency = app.ACTHW.get_PermittedResistanceFrequencies(ch)[i];
                        freqlist[ch].Add(frequency);
                        // Items show the frequency truncated to one decimal, but freqlist keeps
                        // the full value, and that full value is what UpdateFrequency stores.
                        text = ((float)(Math.Truncate(frequency * 10d) / 10d)).ToString();
                        if (text.Length > maxLength)
                        {
                            maxLength = text.Length;
                        }
                        box.Items.Add(text);
                        i++;
                    }
                    while (i < app.ACTHW.get_PermittedResistanceFrequencies(ch).Length);
                }
                // About 10 pixels per character plus 4, and never narrower than the box. For
                // example, a longest item of "1000.5" gives 64.
                box.DropDownWidth = Math.Max(maxLength * 10 + 4, box.Size.Width);
                ch++;
            }
            while (ch < 2);
        }

        /// <summary>
        /// Has no body, so the call from logDataButton_Click changes nothing. The OK handler is
        /// what copies qdlg's path and mask into the command.
        /// </summary>
        protected void SetMeasureMapfilePath(string path, int mask)
        {
        }

        /// <summary>
        /// Creates and lays out both channel groups, the shared checkbox and the buttons, and
        /// attaches all handlers. The frequency boxes get placeholder items that GetFreqRange
        /// replaces. The excitation, preamp and settings groups start disabled until SetActionMode
        /// enables them. OK and Cancel are the form's accept and cancel buttons.
        /// </summary>
        private void InitializeComponent()
        {
            object[] objArray;
            object[] objArray1;
            object[] objArray2;
            object[] objArray3;
            object[] objArray4;
            object[] objArray5;
            object[] objArray6;
            this.gbSettingsCh1 = new System.Windows.Forms.GroupBox();
            this.label8 = new System.Windows.Forms.Label();
            this.lbSettings6Ch1 = new System.Windows.Forms.Label();
            this.lbSettings2Ch1 = new System.Windows.Forms.Label();
            this.measureCountCh1 = new System.Windows.Forms.TextBox();
            this.lbSettings5Ch1 = new System.Windows.Forms.Label();
            this.lbSettings1Ch1 = new System.Windows.Forms.Label();
            this.tbAvgTimeCh1 = new System.Windows.Forms.TextBox();
            this.averageUnitLabel = new System.Windows.Forms.Label();
            this.tbACPeak_Ch2 = new System.Windows.Forms.TextBox();
            this.cbFreqCh2 = new System.Windows.Forms.ComboBox();
            this.label24 = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.gbPreampCh1 = new System.Windows.Forms.GroupBox();
            this.lblGainCh1 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.cbCh1Wiring = new System.Windows.Forms.ComboBox();
            this.moduleGainLabel = new System.Windows.Forms.Label();
            this.gainBox1 = new System.Windows.Forms.ComboBox();
            this.pgaGainLabel = new System.Windows.Forms.Label();
            this.gainLabel = new System.Windows.Forms.Label();
            this.cbAutoRangeCh1 = new System.Windows.Forms.CheckBox();
            this.gbExcitationCh1 = new System.Windows.Forms.GroupBox();
            this.label26 = new System.Windows.Forms.Label();
            this.label17 = new System.Windows.Forms.Label();
            this.ampUnits1 = new System.Windows.Forms.Label();
            this.tbACPeak_Ch1 = new System.Windows.Forms.TextBox();
            this.cbFreqCh1 = new System.Windows.Forms.ComboBox();
            this._ACPeakLabel = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.cbMainCh1 = new System.Windows.Forms.ComboBox();
            this.cbUseExisting = new System.Windows.Forms.CheckBox();
            this.label23 = new System.Windows.Forms.Label();
            this.gbExcitationCh2 = new System.Windows.Forms.GroupBox();
            this.label19 = new System.Windows.Forms.Label();
            this.ampUnits2 = new System.Windows.Forms.Label();
            this.helpButton = new System.Windows.Forms.Button();
            this.closeButton = new System.Windows.Forms.Button();
            this.Ok_button = new System.Windows.Forms.Button();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.gbSettingsCh2 = new System.Windows.Forms.GroupBox();
            this.lbSettings6Ch2 = new System.Windows.Forms.Label();
            this.lbSettings2Ch2 = new System.Windows.Forms.Label();
            this.lbSettings5Ch2 = new System.Windows.Forms.Label();
            this.lbSettings1Ch2 = new System.Windows.Forms.Label();
            this.measureCountCh2 = new System.Windows.Forms.TextBox();
            this.label18 = new System.Windows.Forms.Label();
            this.tbAvgTimeCh2 = new System.Windows.Forms.TextBox();
            this.gbPreampCh2 = new System.Windows.Forms.GroupBox();
            this.lblGainCh2 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.label10 = new System.Windows.Forms.Label();
            this.cbCh2Wiring = new System.Windows.Forms.ComboBox();
            this.label20 = new System.Windows.Forms.Label();
            this.gainBox2 = new System.Windows.Forms.ComboBox();
            this.label21 = new System.Windows.Forms.Label();
            this.label22 = new System.Windows.Forms.Label();
            this.cbAutoRangeCh2 = new System.Windows.Forms.CheckBox();
            this.cbMainCh2 = new System.Windows.Forms.ComboBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.logDataButton = new System.Windows.Forms.Button();
            this.gbSettingsCh1.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.gbPreampCh1.SuspendLayout();
            this.gbExcitationCh1.SuspendLayout();
            this.gbExcitationCh2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.gbSettingsCh2.SuspendLayout();
            this.gbPreampCh2.SuspendLayout();
            this.panel1.SuspendLayout();
            base.SuspendLayout();
            this.gbSettingsCh1.Controls.Add(this.label8);
            this.gbSettingsCh1.Controls.Add(this.lbSettings6Ch1);
            this.gbSettingsCh1.Controls.Add(this.lbSettings2Ch1);
            this.gbSettingsCh1.Controls.Add(this.measureCountCh1);
            this.gbSettingsCh1.Controls.Add(this.lbSettings5Ch1);
            this.gbSettingsCh1.Controls.Add(this.lbSettings1Ch1);
            this.gbSettingsCh1.Controls.Add(this.tbAvgTimeCh1);
            this.gbSettingsCh1.Controls.Add(this.averageUnitLabel);
            this.gbSettingsCh1.Enabled = false;
            System.Drawing.Point point = new System.Drawing.Point(9, 172);
            this.gbSettingsCh1.Location = point;
            this.gbSettingsCh1.Name = "gbSettingsCh1";
            System.Drawing.Size size = new System.Drawing.Size(280, 82);
            this.gbSettingsCh1.Size = size;
            this.gbSettingsCh1.TabIndex = 39;
            this.gbSettingsCh1.TabStop = false;
            this.gbSettingsCh1.Text = "Measurement Configuration";
            this.label8.AutoSize = true;
            this.label8.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            point = new System.Drawing.Point(134, 26);
            this.label8.Location = point;
            this.label8.Name = "label8";
            size = new System.Drawing.Size(24, 13);
            this.label8.Size = size;
            this.label8.TabIndex = 34;
            this.label8.Text = "sec";
            this.lbSettings6Ch1.AutoSize = true;
            point = new System.Drawing.Point(8, 61);
            this.lbSettings6Ch1.Location = point;
            this.lbSettings6Ch1.Name = "lbSettings6Ch1";
            size = new System.Drawing.Size(76, 13);
            this.lbSettings6Ch1.Size = size;
            this.lbSettings6Ch1.TabIndex = 29;
            this.lbSettings6Ch1.Text = "Measurements";
            this.lbSettings2Ch1.AutoSize = true;
            point = new System.Drawing.Point(8, 31);
            this.lbSettings2Ch1.Location = point;
            this.lbSettings2Ch1.Name = "lbSettings2Ch1";
            size = new System.Drawing.Size(30, 13);
            this.lbSettings2Ch1.Size = size;
            this.lbSettings2Ch1.TabIndex = 28;
            this.lbSettings2Ch1.Text = "Time";
            point = new System.Drawing.Point(88, 51);
            this.measureCountCh1.Location = point;
            this.measureCountCh1.Name = "measureCountCh1";
            size = new System.Drawing.Size(43, 20);
            this.measureCountCh1.Size = size;
            this.measureCountCh1.TabIndex = 27;
            this.measureCountCh1.Text = "0";
            this.measureCountCh1.Validating += new System.ComponentModel.CancelEventHandler(this.measureCountCh1_Validating);
            this.lbSettings5Ch1.AutoSize = true;
            point = new System.Drawing.Point(8, 50);
            this.lbSettings5Ch1.Location = point;
            this.lbSettings5Ch1.Name = "lbSettings5Ch1";
            size = new System.Drawing.Size(56, 13);
            this.lbSettings5Ch1.Size = size;
            this.lbSettings5Ch1.TabIndex = 26;
            this.lbSettings5Ch1.Text = "Number of";
            this.lbSettings1Ch1.AutoSize = true;
            point = new System.Drawing.Point(8, 19);
            this.lbSettings1Ch1.Location = point;
            this.lbSettings1Ch1.Name = "lbSettings1Ch1";
            size = new System.Drawing.Size(55, 13);
            this.lbSettings1Ch1.Size = size;
            this.lbSettings1Ch1.TabIndex = 21;
            this.lbSettings1Ch1.Text = "Averaging";
            point = new System.Drawing.Point(87, 22);
            this.tbAvgTimeCh1.Location = point;
            this.tbAvgTimeCh1.Name = "tbAvgTimeCh1";
            size = new System.Drawing.Size(44, 20);
            this.tbAvgTimeCh1.Size = size;
            this.tbAvgTimeCh1.TabIndex = 24;
            this.tbAvgTimeCh1.Text = "1";
            this.tbAvgTimeCh1.Validating += new System.ComponentModel.CancelEventHandler(this.tbAvgTimeCh1_Validating);
            this.averageUnitLabel.AutoSize = true;
            this.averageUnitLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            point = new System.Drawing.Point(130, 54);
            this.averageUnitLabel.Location = point;
            this.averageUnitLabel.Name = "averageUnitLabel";
            size = new System.Drawing.Size(0, 13);
            this.averageUnitLabel.Size = size;
            this.averageUnitLabel.TabIndex = 23;
            point = new System.Drawing.Point(74, 16);
            this.tbACPeak_Ch2.Location = point;
            this.tbACPeak_Ch2.Name = "tbACPeak_Ch2";
            size = new System.Drawing.Size(43, 20);
            this.tbACPeak_Ch2.Size = size;
            this.tbACPeak_Ch2.TabIndex = 27;
            this.tbACPeak_Ch2.Text = "100";
            this.tbACPeak_Ch2.Validating += new System.ComponentModel.CancelEventHandler(this.tbACPeak_Ch2_Validating);
            this.cbFreqCh2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbFreqCh2.FormattingEnabled = true;
            objArray = new object[] { "10", "20", "30", "40", "50" };
            objArray1 = objArray;
            this.cbFreqCh2.Items.AddRange(objArray1);
            point = new System.Drawing.Point(179, 16);
            this.cbFreqCh2.Location = point;
            Padding padding = new Padding(3, 1, 3, 1);
            this.cbFreqCh2.Margin = padding;
            this.cbFreqCh2.Name = "cbFreqCh2";
            size = new System.Drawing.Size(53, 21);
            this.cbFreqCh2.Size = size;
            this.cbFreqCh2.TabIndex = 10;
            this.cbFreqCh2.SelectedIndexChanged += new System.EventHandler(this.cbFreqCh2_SelectedIndexChanged);
            this.label24.AutoSize = true;
            point = new System.Drawing.Point(14, 19);
            this.label24.Location = point;
            this.label24.Name = "label24";
            size = new System.Drawing.Size(53, 13);
            this.label24.Size = size;
            this.label24.TabIndex = 4;
            this.label24.Text = "Amplitude";
            this.groupBox1.Controls.Add(this.gbSettingsCh1);
            this.groupBox1.Controls.Add(this.gbPreampCh1);
            this.groupBox1.Controls.Add(this.gbExcitationCh1);
            this.groupBox1.Controls.Add(this.cbMainCh1);
            point = new System.Drawing.Point(3, 3);
            this.groupBox1.Location = point;
            this.groupBox1.Name = "groupBox1";
            size = new System.Drawing.Size(300, 265);
            this.groupBox1.Size = size;
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Channel 1";
            this.gbPreampCh1.Controls.Add(this.lblGainCh1);
            this.gbPreampCh1.Controls.Add(this.label5);
            this.gbPreampCh1.Controls.Add(this.label4);
            this.gbPreampCh1.Controls.Add(this.cbCh1Wiring);
            this.gbPreampCh1.Controls.Add(this.moduleGainLabel);
            this.gbPreampCh1.Controls.Add(this.gainBox1);
            this.gbPreampCh1.Controls.Add(this.pgaGainLabel);
            this.gbPreampCh1.Controls.Add(this.gainLabel);
            this.gbPreampCh1.Controls.Add(this.cbAutoRangeCh1);
            this.gbPreampCh1.Enabled = false;
            point = new System.Drawing.Point(9, 97);
            this.gbPreampCh1.Location = point;
            this.gbPreampCh1.Name = "gbPreampCh1";
            size = new System.Drawing.Size(280, 69);
            this.gbPreampCh1.Size = size;
            this.gbPreampCh1.TabIndex = 36;
            this.gbPreampCh1.TabStop = false;
            this.gbPreampCh1.Text = "Preamp";
            this.lblGainCh1.AutoSize = true;
            point = new System.Drawing.Point(142, 18);
            this.lblGainCh1.Location = point;
            this.lblGainCh1.Name = "lblGainCh1";
            size = new System.Drawing.Size(18, 13);
            this.lblGainCh1.Size = size;
            this.lblGainCh1.TabIndex = 40;
            this.lblGainCh1.Text = "x1";
            this.label5.AutoSize = true;
            point = new System.Drawing.Point(9, 49);
            this.label5.Location = point;
            this.label5.Name = "label5";
            size = new System.Drawing.Size(40, 13);
            this.label5.Size = size;
            this.label5.TabIndex = 39;
            this.label5.Text = " Wiring";
            this.label4.AutoSize = true;
            point = new System.Drawing.Point(12, 36);
            this.label4.Location = point;
            this.label4.Name = "label4";
            size = new System.Drawing.Size(42, 13);
            this.label4.Size = size;
            this.label4.TabIndex = 38;
            this.label4.Text = "Sample";
            this.cbCh1Wiring.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbCh1Wiring.FormattingEnabled = true;
            objArray2 = new object[] { "4-wire", "2-wire" };
            objArray3 = objArray2;
            this.cbCh1Wiring.Items.AddRange(objArray3);
            point = new System.Drawing.Point(73, 39);
            this.cbCh1Wiring.Location = point;
            this.cbCh1Wiring.Name = "cbCh1Wiring";
            size = new System.Drawing.Size(63, 21);
            this.cbCh1Wiring.Size = size;
            this.cbCh1Wiring.TabIndex = 37;
            this.cbCh1Wiring.SelectedIndexChanged += new System.EventHandler(this.cbCh1Wiring_SelectedIndexChanged);
            this.moduleGainLabel.AutoSize = true;
            point = new System.Drawing.Point(142, 57);
            this.moduleGainLabel.Location = point;
            this.moduleGainLabel.Name = "moduleGainLabel";
            size = new System.Drawing.Size(0, 13);
            this.moduleGainLabel.Size = size;
            this.moduleGainLabel.TabIndex = 17;
            this.gainBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.gainBox1.FormattingEnabled = true;
            objArray4 = new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4. mV", "1.3 mV", "440 uV", "130 uV", "44 uV" };
            objArray5 = objArray4;
            this.gainBox1.Items.AddRange(objArray5);
            point = new System.Drawing.Point(73, 15);
            this.gainBox1.Location = point;
            this.gainBox1.Name = "gainBox1";
            size = new System.Drawing.Size(63, 21);
            this.gainBox1.Size = size;
            this.gainBox1.TabIndex = 15;
            this.gainBox1.SelectedIndexChanged += new System.EventHandler(this.gainBox1_SelectedIndexChanged);
            this.pgaGainLabel.AutoSize = true;
            point = new System.Drawing.Point(142, 32);
            this.pgaGainLabel.Location = point;
            this.pgaGainLabel.Name = "pgaGainLabel";
            size = new System.Drawing.Size(0, 13);
            this.pgaGainLabel.Size = size;
            this.pgaGainLabel.TabIndex = 16;
            this.gainLabel.AutoSize = true;
            this.gainLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            point = new System.Drawing.Point(12, 18);
            this.gainLabel.Location = point;
            this.gainLabel.Name = "gainLabel";
            size = new System.Drawing.Size(39, 13);
            this.gainLabel.Size = size;
            this.gainLabel.TabIndex = 19;
            this.gainLabel.Text = "Range";
            this.cbAutoRangeCh1.AutoSize = true;
            point = new System.Drawing.Point(165, 42);
            this.cbAutoRangeCh1.Location = point;
            this.cbAutoRangeCh1.Name = "cbAutoRangeCh1";
            size = new System.Drawing.Size(75, 17);
            this.cbAutoRangeCh1.Size = size;
            this.cbAutoRangeCh1.TabIndex = 9;
            this.cbAutoRangeCh1.Text = "Autorange";
            this.cbAutoRangeCh1.UseVisualStyleBackColor = true;
            this.cbAutoRangeCh1.CheckedChanged += new System.EventHandler(this.cbAutoRangeCh1_CheckedChanged);
            this.gbExcitationCh1.Controls.Add(this.label26);
            this.gbExcitationCh1.Controls.Add(this.label17);
            this.gbExcitationCh1.Controls.Add(this.ampUnits1);
            this.gbExcitationCh1.Controls.Add(this.tbACPeak_Ch1);
            this.gbExcitationCh1.Controls.Add(this.cbFreqCh1);
            this.gbExcitationCh1.Controls.Add(this._ACPeakLabel);
            this.gbExcitationCh1.Controls.Add(this.label1);
            this.gbExcitationCh1.Enabled = false;
            point = new System.Drawing.Point(9, 46);
            this.gbExcitationCh1.Location = point;
            this.gbExcitationCh1.Name = "gbExcitationCh1";
            size = new System.Drawing.Size(281, 45);
            this.gbExcitationCh1.Size = size;
            this.gbExcitationCh1.TabIndex = 37;
            this.gbExcitationCh1.TabStop = false;
            this.gbExcitationCh1.Text = "Excitation";
            this.label26.AutoSize = true;
            point = new System.Drawing.Point(12, 19);
            this.label26.Location = point;
            this.label26.Name = "label26";
            size = new System.Drawing.Size(53, 13);
            this.label26.Size = size;
            this.label26.TabIndex = 30;
            this.label26.Text = "Amplitude";
            this.label17.AutoSize = true;
            point = new System.Drawing.Point(238, 19);
            this.label17.Location = point;
            this.label17.Name = "label17";
            size = new System.Drawing.Size(20, 13);
            this.label17.Size = size;
            this.label17.TabIndex = 29;
            this.label17.Text = "Hz";
            this.ampUnits1.AutoSize = true;
            point = new System.Drawing.Point(119, 19);
            this.ampUnits1.Location = point;
            this.ampUnits1.Name = "ampUnits1";
            size = new System.Drawing.Size(22, 13);
            this.ampUnits1.Size = size;
            this.ampUnits1.TabIndex = 28;
            this.ampUnits1.Text = "mA";
            point = new System.Drawing.Point(74, 16);
            this.tbACPeak_Ch1.Location = point;
            this.tbACPeak_Ch1.Name = "tbACPeak_Ch1";
            size = new System.Drawing.Size(44, 20);
            this.tbACPeak_Ch1.Size = size;
            this.tbACPeak_Ch1.TabIndex = 27;
            this.tbACPeak_Ch1.Text = "100";
            this.tbACPeak_Ch1.Validating += new System.ComponentModel.CancelEventHandler(this.tbACPeak_Ch1_Validating);
            this.cbFreqCh1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbFreqCh1.FormattingEnabled = true;
            objArray6 = new object[] { "10", "20", "30", "40", "50" };
            this.cbFreqCh1.Items.AddRange(objArray6);
            point = new System.Drawing.Point(182, 16);
            this.cbFreqCh1.Location = point;
            padding = new Padding(3, 1, 3, 1);
            this.cbFreqCh1.Margin = padding;
            this.cbFreqCh1.Name = "cbFreqCh1";
            size = new System.Drawing.Size(53, 21);
            this.cbFreqCh1.Size = size;
            this.cbFreqCh1.TabIndex = 10;
            this.cbFreqCh1.SelectedIndexChanged += new System.EventHandler(this.cbFreqCh1_SelectedIndexChanged);
            this._ACPeakLabel.AutoSize = true;
            point = new System.Drawing.Point(322, 47);
            this._ACPeakLabel.Location = point;
            this._ACPeakLabel.Name = "_ACPeakLabel";
            size = new System.Drawing.Size(53, 13);
            this._ACPeakLabel.Size = size;
            this._ACPeakLabel.TabIndex = 4;
            this._ACPeakLabel.Text = "Excitation";
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            point = new System.Drawing.Point(151, 19);
            this.label1.Location = point;
            this.label1.Name = "label1";
            size = new System.Drawing.Size(28, 13);
            this.label1.Size = size;
            this.label1.TabIndex = 1;
            this.label1.Text = "Freq";
            this.cbMainCh1.FormattingEnabled = true;
            objArray = new object[] { "Do Nothing", "Start Excitation", "Start Continuous Measure", "Perform N-Measurements", "Stop Measurement", "Stop Excitation" };
            this.cbMainCh1.Items.AddRange(objArray);
            point = new System.Drawing.Point(9, 19);
            this.cbMainCh1.Location = point;
            this.cbMainCh1.Name = "cbMainCh1";
            size = new System.Drawing.Size(259, 21);
            this.cbMainCh1.Size = size;
            this.cbMainCh1.TabIndex = 62;
            this.cbMainCh1.Text = "Do Nothing";
            this.cbMainCh1.SelectedIndexChanged += new System.EventHandler(this.cbMainCh1_SelectedIndexChanged);
            this.cbUseExisting.AutoSize = true;
            this.cbUseExisting.Enabled = false;
            point = new System.Drawing.Point(12, 279);
            this.cbUseExisting.Location = point;
            this.cbUseExisting.Name = "cbUseExisting";
            size = new System.Drawing.Size(549, 17);
            this.cbUseExisting.Size = size;
            this.cbUseExisting.TabIndex = 31;
            this.cbUseExisting.Text = "When possible, use Parameters set in Start Excitation command and maintain excitation on measure completion";
            this.cbUseExisting.UseVisualStyleBackColor = true;
            this.label23.AutoSize = true;
            this.label23.Font = new System.Drawing.Font("Microsoft Sans Serif", 8f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            point = new System.Drawing.Point(146, 19);
            this.label23.Location = point;
            this.label23.Name = "label23";
            size = new System.Drawing.Size(28, 13);
            this.label23.Size = size;
            this.label23.TabIndex = 1;
            this.label23.Text = "Freq";
            this.gbExcitationCh2.Controls.Add(this.label19);
            this.gbExcitationCh2.Controls.Add(this.ampUnits2);
            this.gbExcitationCh2.Controls.Add(this.tbACPeak_Ch2);
            this.gbExcitationCh2.Controls.Add(this.cbFreqCh2);
            this.gbExcitationCh2.Controls.Add(this.label24);
            this.gbExcitationCh2.Controls.Add(this.label23);
            this.gbExcitationCh2.Enabled = false;
            point = new System.Drawing.Point(11, 46);
            this.gbExcitationCh2.Location = point;
            this.gbExcitationCh2.Name = "gbExcitationCh2";
            size = new System.Drawing.Size(280, 46);
            this.gbExcitationCh2.Size = size;
            this.gbExcitationCh2.TabIndex = 37;
            this.gbExcitationCh2.TabStop = false;
            this.gbExcitationCh2.Text = "Excitation";
            this.label19.AutoSize = true;
            point = new System.Drawing.Point(233, 19);
            this.label19.Location = point;
            this.label19.Name = "label19";
            size = new System.Drawing.Size(20, 13);
            this.label19.Size = size;
            this.label19.TabIndex = 30;
            this.label19.Text = "Hz";
            this.ampUnits2.AutoSize = true;
            point = new System.Drawing.Point(117, 20);
            this.ampUnits2.Location = point;
            this.ampUnits2.Name = "ampUnits2";
            size = new System.Drawing.Size(22, 13);
            this.ampUnits2.Size = size;
            this.ampUnits2.TabIndex = 29;
            this.ampUnits2.Text = "mA";
            System.Drawing.Color buttonFace = System.Drawing.SystemColors.ButtonFace;
            this.helpButton.BackColor = buttonFace;
            point = new System.Drawing.Point(525, 303);
            this.helpButton.Location = point;
            this.helpButton.Name = "helpButton";
            size = new System.Drawing.Size(42, 23);
            this.helpButton.Size = size;
            this.helpButton.TabIndex = 57;
            this.helpButton.Text = "Help";
            this.helpButton.UseVisualStyleBackColor = false;
            buttonFace = System.Drawing.SystemColors.ButtonFace;
            this.closeButton.BackColor = buttonFace;
            this.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            point = new System.Drawing.Point(442, 302);
            this.closeButton.Location = point;
            this.closeButton.Name = "closeButton";
            size = new System.Drawing.Size(54, 23);
            this.closeButton.Size = size;
            this.closeButton.TabIndex = 56;
            this.closeButton.Text = "Cancel";
            this.closeButton.UseVisualStyleBackColor = false;
            this.closeButton.Click += new System.EventHandler(this.closeButton_Click);
            buttonFace = System.Drawing.SystemColors.ButtonFace;
            this.Ok_button.BackColor = buttonFace;
            this.Ok_button.DialogResult = System.Windows.Forms.DialogResult.OK;
            point = new System.Drawing.Point(348, 303);
            this.Ok_button.Location = point;
            this.Ok_button.Name = "Ok_button";
            size = new System.Drawing.Size(61, 23);
            this.Ok_button.Size = size;
            this.Ok_button.TabIndex = 54;
            this.Ok_button.Text = "Ok";
            this.Ok_button.UseVisualStyleBackColor = false;
            this.Ok_button.Click += new System.EventHandler(this.Ok_button_Click);
            this.groupBox3.Controls.Add(this.gbSettingsCh2);
            this.groupBox3.Controls.Add(this.gbPreampCh2);
            this.groupBox3.Controls.Add(this.gbExcitationCh2);
            this.groupBox3.Controls.Add(this.cbMainCh2);
            point = new System.Drawing.Point(312, 3);
            this.groupBox3.Location = point;
            this.groupBox3.Name = "groupBox3";
            size = new System.Drawing.Size(300, 265);
            this.groupBox3.Size = size;
            this.groupBox3.TabIndex = 1;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Channel 2";
            this.gbSettingsCh2.Controls.Add(this.lbSettings6Ch2);
            this.gbSettingsCh2.Controls.Add(this.lbSettings2Ch2);
            this.gbSettingsCh2.Controls.Add(this.lbSettings5Ch2);
            this.gbSettingsCh2.Controls.Add(this.lbSettings1Ch2);
            this.gbSettingsCh2.Controls.Add(this.measureCountCh2);
            this.gbSettingsCh2.Controls.Add(this.label18);
            this.gbSettingsCh2.Controls.Add(this.tbAvgTimeCh2);
            this.gbSettingsCh2.Enabled = false;
            point = new System.Drawing.Point(11, 173);
            this.gbSettingsCh2.Location = point;
            this.gbSettingsCh2.Name = "gbSettingsCh2";
            size = new System.Drawing.Size(280, 82);
            this.gbSettingsCh2.Size = size;
            this.gbSettingsCh2.TabIndex = 39;
            this.gbSettingsCh2.TabStop = false;
            this.gbSettingsCh2.Text = "Measurement Configuration";
            this.lbSettings6Ch2.AutoSize = true;
            point = new System.Drawing.Point(9, 58);
            this.lbSettings6Ch2.Location = point;
            this.lbSettings6Ch2.Name = "lbSettings6Ch2";
            size = new System.Drawing.Size(76, 13);
            this.lbSettings6Ch2.Size = size;
            this.lbSettings6Ch2.TabIndex = 33;
            this.lbSettings6Ch2.Text = "Measurements";
            this.lbSettings2Ch2.AutoSize = true;
            point = new System.Drawing.Point(10, 31);
            this.lbSettings2Ch2.Location = point;
            this.lbSettings2Ch2.Name = "lbSettings2Ch2";
            size = new System.Drawing.Size(30, 13);
            this.lbSettings2Ch2.Size = size;
            this.lbSettings2Ch2.TabIndex = 32;
            this.lbSettings2Ch2.Text = "Time";
            this.lbSettings5Ch2.AutoSize = true;
            point = new System.Drawing.Point(9, 47);
            this.lbSettings5Ch2.Location = point;
            this.lbSettings5Ch2.Name = "lbSettings5Ch2";
            size = new System.Drawing.Size(56, 13);
            this.lbSettings5Ch2.Size = size;
            this.lbSettings5Ch2.TabIndex = 31;
            this.lbSettings5Ch2.Text = "Number of";
            this.lbSettings1Ch2.AutoSize = true;
            point = new System.Drawing.Point(10, 19);
            this.lbSettings1Ch2.Location = point;
            this.lbSettings1Ch2.Name = "lbSettings1Ch2";
            size = new System.Drawing.Size(55, 13);
            this.lbSettings1Ch2.Size = size;
            this.lbSettings1Ch2.TabIndex = 30;
            this.lbSettings1Ch2.Text = "Averaging";
            point = new System.Drawing.Point(88, 48);
            this.measureCountCh2.Location = point;
            this.measureCountCh2.Name = "measureCountCh2";
            size = new System.Drawing.Size(43, 20);
            this.measureCountCh2.Size = size;
            this.measureCountCh2.TabIndex = 28;
            this.measureCountCh2.Text = "0";
            this.measureCountCh2.Validating += new System.ComponentModel.CancelEventHandler(this.measureCountCh2_Validating);
            this.label18.AutoSize = true;
            this.label18.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            point = new System.Drawing.Point(133, 24);
            this.label18.Location = point;
            this.label18.Name = "label18";
            size = new System.Drawing.Size(24, 13);
            this.label18.Size = size;
            this.label18.TabIndex = 23;
            this.label18.Text = "sec";
            point = new System.Drawing.Point(88, 20);
            this.tbAvgTimeCh2.Location = point;
            this.tbAvgTimeCh2.Name = "tbAvgTimeCh2";
            size = new System.Drawing.Size(43, 20);
            this.tbAvgTimeCh2.Size = size;
            this.tbAvgTimeCh2.TabIndex = 24;
            this.tbAvgTimeCh2.Text = "1";
            this.tbAvgTimeCh2.TextChanged += new System.EventHandler(this.tbAvgTimeCh2_TextChanged);
            this.tbAvgTimeCh2.Validating += new System.ComponentModel.CancelEventHandler(this.tbAvgTimeCh2_Validating);
            this.gbPreampCh2.Controls.Add(this.lblGainCh2);
            this.gbPreampCh2.Controls.Add(this.label9);
            this.gbPreampCh2.Controls.Add(this.label10);
            this.gbPreampCh2.Controls.Add(this.cbCh2Wiring);
            this.gbPreampCh2.Controls.Add(this.label20);
            this.gbPreampCh2.Controls.Add(this.gainBox2);
            this.gbPreampCh2.Controls.Add(this.label21);
            this.gbPreampCh2.Controls.Add(this.label22);
            this.gbPreampCh2.Controls.Add(this.cbAutoRangeCh2);
            this.gbPreampCh2.Enabled = false;
            point = new System.Drawing.Point(11, 98);
            this.gbPreampCh2.Location = point;
            this.gbPreampCh2.Name = "gbPreampCh2";
            size = new System.Drawing.Size(280, 70);
            this.gbPreampCh2.Size = size;
            this.gbPreampCh2.TabIndex = 36;
            this.gbPreampCh2.TabStop = false;
            this.gbPreampCh2.Text = "Preamp";
            this.lblGainCh2.AutoSize = true;
            point = new System.Drawing.Point(142, 19);
            this.lblGainCh2.Location = point;
            this.lblGainCh2.Name = "lblGainCh2";
            size = new System.Drawing.Size(18, 13);
            this.lblGainCh2.Size = size;
            this.lblGainCh2.TabIndex = 43;
            this.lblGainCh2.Text = "x1";
            this.label9.AutoSize = true;
            point = new System.Drawing.Point(11, 52);
            this.label9.Location = point;
            this.label9.Name = "label9";
            size = new System.Drawing.Size(40, 13);
            this.label9.Size = size;
            this.label9.TabIndex = 42;
            this.label9.Text = " Wiring";
            this.label10.AutoSize = true;
            point = new System.Drawing.Point(14, 39);
            this.label10.Location = point;
            this.label10.Name = "label10";
            size = new System.Drawing.Size(42, 13);
            this.label10.Size = size;
            this.label10.TabIndex = 41;
            this.label10.Text = "Sample";
            this.cbCh2Wiring.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbCh2Wiring.FormattingEnabled = true;
            objArray6 = new object[] { "4-wire", "2-wire" };
            this.cbCh2Wiring.Items.AddRange(objArray6);
            point = new System.Drawing.Point(70, 42);
            this.cbCh2Wiring.Location = point;
            this.cbCh2Wiring.Name = "cbCh2Wiring";
            size = new System.Drawing.Size(63, 21);
            this.cbCh2Wiring.Size = size;
            this.cbCh2Wiring.TabIndex = 40;
            this.cbCh2Wiring.SelectedIndexChanged += new System.EventHandler(this.cbWiringCh2_SelectedIndexChanged);
            this.label20.AutoSize = true;
            point = new System.Drawing.Point(142, 57);
            this.label20.Location = point;
            this.label20.Name = "label20";
            size = new System.Drawing.Size(0, 13);
            this.label20.Size = size;
            this.label20.TabIndex = 17;
            this.gainBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.gainBox2.FormattingEnabled = true;
            objArray6 = new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4 mV", "1.3 mV", "440 uV", "130 uV", "44 uV" };
            this.gainBox2.Items.AddRange(objArray6);
            point = new System.Drawing.Point(71, 15);
            this.gainBox2.Location = point;
            this.gainBox2.Name = "gainBox2";
            size = new System.Drawing.Size(63, 21);
            this.gainBox2.Size = size;
            this.gainBox2.TabIndex = 15;
            this.gainBox2.SelectedIndexChanged += new System.EventHandler(this.gainBox2_SelectedIndexChanged);
            this.label21.AutoSize = true;
            point = new System.Drawing.Point(142, 32);
            this.label21.Location = point;
            this.label21.Name = "label21";
            size = new System.Drawing.Size(0, 13);
            this.label21.Size = size;
            this.label21.TabIndex = 16;
            this.label22.AutoSize = true;
            this.label22.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            point = new System.Drawing.Point(14, 18);
            this.label22.Location = point;
            this.label22.Name = "label22";
            size = new System.Drawing.Size(39, 13);
            this.label22.Size = size;
            this.label22.TabIndex = 19;
            this.label22.Text = "Range";
            this.cbAutoRangeCh2.AutoSize = true;
            point = new System.Drawing.Point(164, 41);
            this.cbAutoRangeCh2.Location = point;
            this.cbAutoRangeCh2.Name = "cbAutoRangeCh2";
            size = new System.Drawing.Size(75, 17);
            this.cbAutoRangeCh2.Size = size;
            this.cbAutoRangeCh2.TabIndex = 9;
            this.cbAutoRangeCh2.Text = "Autorange";
            this.cbAutoRangeCh2.UseVisualStyleBackColor = true;
            this.cbAutoRangeCh2.CheckedChanged += new System.EventHandler(this.cbAutoRangeCh2_CheckedChanged);
            this.cbMainCh2.FormattingEnabled = true;
            objArray = new object[] { "Do Nothing", "Start Excitation", "Start Continuous Measure", "Perform N-Measurements", "Stop Measurement", "Stop Excitation" };
            this.cbMainCh2.Items.AddRange(objArray);
            point = new System.Drawing.Point(11, 19);
            this.cbMainCh2.Location = point;
            this.cbMainCh2.Name = "cbMainCh2";
            size = new System.Drawing.Size(259, 21);
            this.cbMainCh2.Size = size;
            this.cbMainCh2.TabIndex = 63;
            this.cbMainCh2.Text = "Do Nothing";
            this.cbMainCh2.SelectedIndexChanged += new System.EventHandler(this.cbMainCh2_SelectedIndexChanged);
            System.Drawing.Color control = System.Drawing.SystemColors.Control;
            this.panel1.BackColor = control;
            this.panel1.Controls.Add(this.cbUseExisting);
            this.panel1.Controls.Add(this.logDataButton);
            this.panel1.Controls.Add(this.helpButton);
            this.panel1.Controls.Add(this.closeButton);
            this.panel1.Controls.Add(this.Ok_button);
            this.panel1.Controls.Add(this.groupBox3);
            this.panel1.Controls.Add(this.groupBox1);
            point = new System.Drawing.Point(-1, 0);
            this.panel1.Location = point;
            this.panel1.Name = "panel1";
            size = new System.Drawing.Size(619, 329);
            this.panel1.Size = size;
            this.panel1.TabIndex = 1;
            buttonFace = System.Drawing.SystemColors.ButtonFace;
            this.logDataButton.BackColor = buttonFace;
            point = new System.Drawing.Point(12, 302);
            this.logDataButton.Location = point;
            this.logDataButton.Name = "logDataButton";
            size = new System.Drawing.Size(86, 23);
            this.logDataButton.Size = size;
            this.logDataButton.TabIndex = 61;
            this.logDataButton.Text = "Data Logging";
            this.logDataButton.UseVisualStyleBackColor = false;
            this.logDataButton.Click += new System.EventHandler(this.logDataButton_Click);
            base.AcceptButton = this.Ok_button;
            System.Drawing.SizeF sizeF = new System.Drawing.SizeF(6f, 13f);
            this.AutoScaleDimensions = sizeF;
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            base.CancelButton = this.closeButton;
            size = new System.Drawing.Size(619, 331);
            this.ClientSize = size;
            base.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            base.Name = "ResistanceSeqMeasurementDlg";
            this.Text = "Advanced Resistance Command";
            base.TopMost = true;
            base.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.ResistanceSeqDlg_FormClosing);
            base.Shown += new System.EventHandler(this.ResistanceSeqDlg_Shown);
            this.gbSettingsCh1.ResumeLayout(false);
            this.gbSettingsCh1.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.gbPreampCh1.ResumeLayout(false);
            this.gbPreampCh1.PerformLayout();
            this.gbExcitationCh1.ResumeLayout(false);
            this.gbExcitationCh1.PerformLayout();
            this.gbExcitationCh2.ResumeLayout(false);
            this.gbExcitationCh2.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.gbSettingsCh2.ResumeLayout(false);
            this.gbSettingsCh2.PerformLayout();
            this.gbPreampCh2.ResumeLayout(false);
            this.gbPreampCh2.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            base.ShowInTaskbar = false;
            base.MinimizeBox = false;
            base.MaximizeBox = false;
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Cancel's DialogResult is Cancel. closingCanceled is cleared on each vetoed close, so
        /// this close normally goes through.
        /// </summary>
        private void closeButton_Click(object sender, System.EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// OK's DialogResult closes the form after this handler runs. Setting closingCanceled makes
        /// FormClosing veto that close and keep the dialog open.
        /// </summary>
        private void Ok_button_Click(object sender, System.EventArgs e)
        {
            // Throws on text that is not a number.
            double amplitude = double.Parse(tbACPeak_Ch1.Text);
            // Wiring index 1 is 2-wire, where the amplitude is in volts and is capped at 5. The
            // dialog stays open with focus on the amplitude box.
            if (cbCh1Wiring.SelectedIndex == 1 && amplitude > 5)
            {
                MessageBox.Show("Amplitude maximum is 5V for Samle Wiring 2-wire.");
                tbACPeak_Ch1.Focus();
                closingCanceled = true;
                return;
            }
            closingCanceled = false;
            // The command is empty when each channel either does nothing (0) or performs N
            // measurements (3) with a count of 0. In that case the close is vetoed with a message.
            sbyte runMode1 = measure.runMode[0];
            if ((runMode1 == 0 || runMode1 == 3 && measure.get_MeasureCount(0) == 0))
            {
                sbyte runMode2 = measure.runMode[1];
                if (runMode2 == 0 || runMode2 == 3 && measure.get_MeasureCount(1) == 0)
                {
                    closingCanceled = true;
                    MessageBox.Show("At least one measurement must be performed by the sequence command.");
                }
            }

            // Copied even when the close is vetoed, so the command always carries the logging
            // dialog's latest settings.
            measure.MapFile = qdlg.MapFilePath;
            measure.DataMask = qdlg.DataMask;
        }

        /// <summary>
        /// Not gated by stopUpdates, so the frequency selections made in BindMeasure also store the
        /// frequency and apply the averaging-time minimum.
        /// </summary>
        private void cbFreqCh1_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            UpdateFrequency(0);
        }

        private void cbFreqCh2_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            UpdateFrequency(1);
        }

        /// <summary>
        /// Skipped before the form is shown, so selecting the stored range in BindMeasure does not
        /// rewrite the preamp settings it was decoded from.
        /// </summary>
        private void gainBox1_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (!stopUpdates)
                UpdateGain(0);
        }

        private void gainBox2_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (!stopUpdates)
                UpdateGain(1);
        }

        /// <summary>
        /// Shows the gain text for the selected range and encodes the range into preamp config, PGA
        /// gain and module gain. It is the inverse of the decoding in BindMeasure.
        /// </summary>
        private void UpdateGain(int ch)
        {
            int range;
            int wiring;
            if (ch == 0)
            {
                wiring = cbCh1Wiring.SelectedIndex;
                range = gainBox1.SelectedIndex;
            }
            else
            {
                wiring = cbCh2Wiring.SelectedIndex;
                range = gainBox2.SelectedIndex;
            }
            if (ch == 0)
            {
                lblGainCh1.Text = measure.RangeToGainStr(range);
            }
            else
            {
                lblGainCh2.Text = measure.RangeToGainStr(range);
            }
            // Any non-zero wiring (2-wire) uses config 2, and the index is encoded as it is.
            if (wiring != 0)
            {
                measure.set_PreampConfig(ch, 2);
            }
            else
            {
                // For 4-wire, indices 0 to 4 use config 1. Higher indices use config 3 and are
                // shifted down by 5 before encoding. An index of -1 (no selection) also takes this
                // branch.
                if (range < 0 || range > 4)
                {
                    measure.set_PreampConfig(ch, 3);
                    range -= 5;
                }
                else
                {
                    measure.set_PreampConfig(ch, 1);
                }
            }
            // Example: 4-wire index 7 uses config 3 and becomes 2. Then PGA gain 2/2 = 1 and
            // module gain 2%2 = 0. Index 3 on 4-wire gives PGA gain 1 and module gain 1.
            measure.set_PGAGain(ch, range / 2);
            measure.set_ModuleGain(ch, range % 2);
        }

        /// <summary>
        /// Stores the full permitted frequency for the selected index and raises the stored
        /// averaging time to two periods, rounded up to 0.01 s each, when it is shorter. See
        /// SetActionMode for the worked value.
        /// </summary>
        private void UpdateFrequency(int ch)
        {
            double minAvgTime1;
            double minAvgTime2;
            if (ch == 0)
            {
                // The index must be valid in freqlist. A SelectedIndex of -1 would throw here.
                measure.set_Frequency(0, freqlist[0][cbFreqCh1.SelectedIndex]);
                minAvgTime1 = Math.Ceiling(100d / measure.get_Frequency(0)) / 100 * 2;
                if (measure.get_AveragingTime(0) < minAvgTime1)
                {
                    tbAvgTimeCh1.Text = string.Format("{0:F}", minAvgTime1);
                    measure.set_AveragingTime(0, (float)minAvgTime1);
                    return;
                }
            }
            else
            {
                measure.set_Frequency(1, freqlist[1][cbFreqCh2.SelectedIndex]);
                minAvgTime2 = Math.Ceiling(100d / measure.get_Frequency(1)) / 100 * 2;
                if (measure.get_AveragingTime(1) < minAvgTime2)
                {
                    tbAvgTimeCh2.Text = string.Format("{0:F}", minAvgTime2);
                    measure.set_AveragingTime(1, (float)minAvgTime2);
                    return;
                }
            }
        }

        /// <summary>
        /// True when either channel is set to Perform N-Measurements (index 3). This is the only
        /// action for which the use-existing option is enabled.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        private bool UseCurrentExcitationAvailable()
        {
            return cbMainCh1.SelectedIndex == 3 || cbMainCh2.SelectedIndex == 3;
        }

        /// <summary>
        /// Swaps channel 1's range list to match the chosen wiring and resets the range to the
        /// first item. It is skipped before the form is shown, since BindMeasure has already loaded
        /// the correct list.
        /// </summary>
        private void cbCh1Wiring_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (stopUpdates)
            {
                return;
            }
            // Index 0 is 4-wire: voltage ranges and a mA amplitude unit.
            if (cbCh1Wiring.SelectedIndex == 0)
            {
                gainBox1.Items.Clear();
                gainBox1.Items.AddRange(new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4 mV", "1.3 mV", "440 uV", "130 uV", "44 uV" });
                gainBox1.Text = "4 V";
                // Because stopUpdates is already false, this selection runs UpdateGain. For
                // 4-wire, that stores config 1 with both gains 0.
                gainBox1.SelectedIndex = 0;
                ampUnits1.Text = "mA";
                return;
            }
            gainBox1.Items.Clear();
            gainBox1.Items.AddRange(new object[] { "400 nA", "130 nA", "40 nA", "13 nA", "4 nA", "1.3 nA" });
            gainBox1.Text = "400 nA";
            // For 2-wire, this selection runs UpdateGain, which stores config 2 with both gains 0.
            gainBox1.SelectedIndex = 0;
            // A 2-wire amplitude is in volts with a 5 V limit, so a larger value carried over from
            // mA is cut to 5, in the box and in measure. Parse throws on non-numeric text.
            if (double.Parse(tbACPeak_Ch1.Text) > 5)
            {
                tbACPeak_Ch1.Text = "5";
                measure.set_Amplitude(0, 5);
            }
            ampUnits1.Text = "V";
        }

        /// <summary>
        /// Channel 2 counterpart of the channel 1 wiring handler, with the same lists, units and
        /// reset to the first range.
        /// </summary>
        private void cbWiringCh2_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (stopUpdates)
            {
                return;
            }
            if (cbCh2Wiring.SelectedIndex == 0)
            {
                gainBox2.Items.Clear();
                gainBox2.Items.AddRange(new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4 mV", "1.3 mV", "440 uV", "130 uV", "44 uV" });
                gainBox2.Text = "4 V";
                gainBox2.SelectedIndex = 0;
                ampUnits2.Text = "mA";
                return;
            }
            gainBox2.Items.Clear();
            gainBox2.Items.AddRange(new object[] { "400 nA", "130 nA", "40 nA", "13 nA", "4 nA", "1.3 nA" });
            gainBox2.Text = "400 nA";
            gainBox2.SelectedIndex = 0;
            // Same 5 V cap as channel 1, applied to channel 2's box and command amplitude.
            if (double.Parse(tbACPeak_Ch2.Text) > 5)
            {
                tbACPeak_Ch2.Text = "5";
                measure.set_Amplitude(1, 5);
            }
            ampUnits2.Text = "V";
        }

        /// <summary>
        /// Opens the logging dialog. Its settings reach the command through the OK handler, which
        /// copies them whether or not this dialog was accepted.
        /// </summary>
        private void logDataButton_Click(object sender, System.EventArgs e)
        {
            if (qdlg.ShowDialog() == DialogResult.OK)
            {
                SetMeasureMapfilePath(qdlg.MapFilePath, qdlg.DataMask);
            }
        }

        /// <summary>
        /// Both action combos route to SetActionMode with their 1-based channel number.
        /// </summary>
        private void cbMainCh1_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetActionMode(1);
        }

        private void cbMainCh2_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetActionMode(2);
        }

        /// <summary>
        /// Keeps channel 1's amplitude within the range for its wiring. A value out of range is
        /// replaced by the nearer allowed value and focus stays in the box.
        /// </summary>
        private void tbACPeak_Ch1_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // When Validation.IsPositive rejects the text, it is replaced by the wiring's minimum
            // and focus is allowed to move on.
            if (!Validation.IsPositive(((System.Windows.Forms.TextBox)sender).Text))
            {
                ((System.Windows.Forms.TextBox)sender).Text = (cbCh1Wiring.SelectedIndex == 0) ? "0.00001" : "0.01";
                MessageBox.Show("AC Amplitude must be a positive numeric value.");
                return;
            }
            // For 4-wire the amplitude is in mA, from 0.00001 (10 nA) to 100. For example, 150
            // becomes 100 and 0.000001 becomes 0.00001.
            if (cbCh1Wiring.SelectedIndex == 0)
            {
                double amplitude = double.Parse(((System.Windows.Forms.TextBox)sender).Text);
                if ((amplitude < 0.00001 || amplitude > 100))
                {
                    MessageBox.Show("AC Amplitude must be between 10 nA and 100 mA");
                    if (amplitude < 0.00001)
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "0.00001";
                    }
                    else
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "100";
                    }
                    // Cancelling keeps focus in the box, so the user sees the corrected value
                    // before leaving.
                    e.Cancel = true;
                    return;
                }
            }
            else
            {
                // For 2-wire the amplitude is in volts, from 0.01 to 5. A value above 5 is
                // replaced by 3.5, not by 5.
                double amplitude = double.Parse(((System.Windows.Forms.TextBox)sender).Text);
                if ((amplitude < 0.01 || amplitude > 5))
                {
                    MessageBox.Show("AC Amplitude must be between 10 mV and 5 V.");
                    if (amplitude < 0.01)
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "0.01";
                    }
                    else
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "3.5";
                    }
                    e.Cancel = true;
                    return;
                }
            }
        }

        /// <summary>
        /// Channel 2 counterpart, with the same limits and replacement values. On a 4-wire range
        /// error the corrected text is set but focus is not held.
        /// </summary>
        private void tbACPeak_Ch2_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!Validation.IsPositive(((System.Windows.Forms.TextBox)sender).Text))
            {
                ((System.Windows.Forms.TextBox)sender).Text = (cbCh2Wiring.SelectedIndex == 0) ? "0.00001" : "0.01";
                MessageBox.Show("AC Amplitude must be a positive numeric value.");
                return;
            }
            if (cbCh2Wiring.SelectedIndex == 0)
            {
                double amplitude = double.Parse(((System.Windows.Forms.TextBox)sender).Text);
                if ((amplitude < 0.00001 || amplitude > 100))
                {
                    MessageBox.Show("AC Amplitude must be between 10 nA and 100 mA");
                    if (amplitude < 0.00001)
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "0.00001";
                    }
                    else
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "100";
                    }
                }
            }
            else
            {
                double amplitude = double.Parse(((System.Windows.Forms.TextBox)sender).Text);
                if ((amplitude < 0.01 || amplitude > 5))
                {
                    MessageBox.Show("AC Amplitude must be between 10 mV and 5 V.");
                    if (amplitude < 0.01)
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "0.01";
                    }
                    else
                    {
                        ((System.Windows.Forms.TextBox)sender).Text = "3.5";
                    }
                    e.Cancel = true;
                    return;
                }
            }
        }

        /// <summary>
        /// Checks channel 1's averaging time against two periods of the stored frequency, each
        /// rounded up to 0.01 s, and then against 0.5 s.
        /// </summary>
        private void tbAvgTimeCh1_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            double minAvgTime = Math.Ceiling(100d / measure.get_Frequency(0)) / 100 * 2;
            double avgTime;
            // Non-numeric text is replaced by the minimum, and focus stays in the box.
            if (!double.TryParse(((System.Windows.Forms.TextBox)sender).Text, out avgTime))
            {
                MessageBox.Show("Averaging time must be a numeric value.");
                ((System.Windows.Forms.TextBox)sender).Text = string.Format("{0:F}", minAvgTime);
                e.Cancel = true;
                return;
            }
            // A value below the frequency minimum is raised to it and the method returns. The 0.5
            // s check is skipped: at 10 Hz, 0.1 becomes "0.20".
            if (avgTime < minAvgTime)
            {
                MessageBox.Show(string.Format("Averaging time must be at least {0:F} s.", minAvgTime));
                ((System.Windows.Forms.TextBox)sender).Text = string.Format("{0:F}", minAvgTime);
                return;
            }
            // A value that passes the frequency minimum but is under 0.5 is raised to 0.5. At 10
            // Hz, 0.3 becomes 0.5.
            if (avgTime < 0.5)
            {
                ((System.Windows.Forms.TextBox)sender).Text = "0.5";
                MessageBox.Show("Averaging time must at least 0.5 s.");
            }
        }

        private void tbAvgTimeCh2_TextChanged(object sender, System.EventArgs e)
        {
        }

        /// <summary>
        /// Text that is not an integer, or that Validation.IsPositive rejects, is replaced by "1".
        /// Focus may still move on.
        /// </summary>
        private void measureCountCh1_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!Validation.IsInteger(((System.Windows.Forms.TextBox)sender).Text) || !Validation.IsPositive(((System.Windows.Forms.TextBox)sender).Text))
            {
                ((System.Windows.Forms.TextBox)sender).Text = "1";
                MessageBox.Show("Measure count must be positive.");
            }
        }

        /// <summary>
        /// Channel 2 counterpart, with the same rule and the same replacement of "1".
        /// </summary>
        private void measureCountCh2_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!Validation.IsInteger(((System.Windows.Forms.TextBox)sender).Text) || !Validation.IsPositive(((System.Windows.Forms.TextBox)sender).Text))
            {
                ((System.Windows.Forms.TextBox)sender).Text = "1";
                MessageBox.Show("Measure count must be positive.");
            }
        }

        /// <summary>
        /// With autorange on, the range box is disabled and its gain label hidden, and its
        /// selection follows the command's present range. That binding is one-way, so the box never
        /// writes back. Turning autorange off removes all of the box's bindings, so on/off cycles
        /// never stack them.
        /// </summary>
        private void cbAutoRangeCh1_CheckedChanged(object sender, System.EventArgs e)
        {
            gainBox1.Enabled = !cbAutoRangeCh1.Checked;
            lblGainCh1.Visible = !cbAutoRangeCh1.Checked;
            if (gainBox1.Enabled)
            {
                gainBox1.DataBindings.Clear();
                return;
            }
            gainBox1.DataBindings.Add("SelectedIndex", measure, "PresentRangeSettingCh1", false, DataSourceUpdateMode.Never);
        }

        /// <summary>
        /// Channel 2 counterpart, bound to PresentRangeSettingCh2.
        /// </summary>
        private void cbAutoRangeCh2_CheckedChanged(object sender, System.EventArgs e)
        {
            gainBox2.Enabled = !cbAutoRangeCh2.Checked;
            lblGainCh2.Visible = !cbAutoRangeCh2.Checked;
            if (gainBox2.Enabled)
            {
                gainBox2.DataBindings.Clear();
                return;
            }
            gainBox2.DataBindings.Add("SelectedIndex", measure, "PresentRangeSettingCh2", false, DataSourceUpdateMode.Never);
        }

        /// <summary>
        /// Vetoes one close when a handler has set closingCanceled, and clears the flag so the next
        /// close attempt proceeds.
        /// </summary>
        private void ResistanceSeqDlg_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (closingCanceled)
            {
                e.Cancel = true;
                closingCanceled = false;
            }
        }

        /// <summary>
        /// From here on, range and wiring changes made by the user update the command.
        /// </summary>
        private void ResistanceSeqDlg_Shown(object sender, EventArgs e)
        {
            stopUpdates = false;
        }

        /// <summary>
        /// Channel 2 counterpart of the averaging-time check, using channel 2's frequency.
        /// </summary>
        private void tbAvgTimeCh2_Validating(object sender, CancelEventArgs e)
        {
            double minAvgTime = Math.Ceiling(100d / measure.get_Frequency(1)) / 100 * 2;
            double avgTime;
            if (!double.TryParse(((System.Windows.Forms.TextBox)sender).Text, out avgTime))
            {
                MessageBox.Show("Averaging time must be a numeric value.");
                ((System.Windows.Forms.TextBox)sender).Text = string.Format("{0:F}", minAvgTime);
                e.Cancel = true;
                return;
            }
            if (avgTime < minAvgTime)
            {
                MessageBox.Show(string.Format("Averaging time must be at least {0:F} s.", minAvgTime));
                ((System.Windows.Forms.TextBox)sender).Text = string.Format("{0:F}", minAvgTime);
                return;
            }
            if (avgTime < 0.5)
            {
                ((System.Windows.Forms.TextBox)sender).Text = "0.5";
                MessageBox.Show("Averaging time must at least 0.5 s.");
            }
        }

        /// <summary>
        /// On the disposing path, the designer container is disposed and base disposal runs even if
        /// that throws. Otherwise only base disposal runs.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (!disposing)
            {
                base.Dispose(false);
                return;
            }
            try
            {
                DisposeComponents();
            }
            finally
            {
                base.Dispose(true);
            }
        }
    }
}
