/*
 * Edits dV/dI measurement settings for two channels and tracks a running measurement. The settings
 * cover AC excitation, the DC sweep, preamp range and wiring, and averaging and settling time.
 * Validating and change handlers check the control text and write values into the DVDIParams
 * object in `measure`, indexed by channel 0 or 1 according to the selected radio button. Switching
 * channel reloads that channel's frequency list from the hardware and shows its stored values
 * while stopUpdates suppresses write-back. Once enabled, stopCheckTimer polls the measurement,
 * toggles the Measure/Stop button, advances the progress bar and returns the dialog to idle when
 * the run ends.
 */
using BindingHelpers;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
namespace ETOOption
{
    public partial class DVDIDialog : ETOBaseForm
    {
        private CheckBox cbRampToStart;
        private Label dcAmpLabel2;
        private Label dcAmpLabel1;
        private TextBox tbSteps;
        private TextBox tbDCPeak;
        private TextBox tbStepSize;
        private Label label10;
        private Label label8;
        private Label label7;
        private Label label11;
        private CheckBox cbAutoSave;
        /// <summary>
        /// Created in the designer container, so Dispose releases it; it ticks every 333 ms while
        /// enabled.
        /// </summary>
        private System.Windows.Forms.Timer stopCheckTimer;
        private ProgressBar measureProgress;
        /// <summary>
        /// Per-channel settings store that the handlers write into with a channel index of 0 or 1,
        /// and that the timer polls for quadrant progress and stop state.
        /// </summary>
        private DVDIParams measure;
        /// <summary>
        /// The last quadrant and offset seen by the timer, used to count progress.
        /// </summary>
        private int lastQuadrant;
        private float lastQuadrantOffset;
        private Label lblGain;
        /// <summary>
        /// Exact permitted frequencies for the current channel, kept parallel to cbFreq's items,
        /// which show them truncated to one decimal; cbFreq.SelectedIndex maps back into this list.
        /// </summary>
        private List<float> freqlist;
        /// <summary>
        /// Set while a channel's stored settings are shown, so that the handlers write nothing.
        /// </summary>
        private bool stopUpdates;
        /// <summary>
        /// Map-file dialog opened by the Data Logging button; its path starts at the application's
        /// default map file path.
        /// </summary>
        protected QmapDlg qdlg;
        private TextBox tbSettlingCycles;
        private Label label2;
        private GroupBox groupBox3;
        /// <summary>
        /// Built in the constructor rather than in InitializeComponent, and hidden-selection state
        /// is toggled around measurements.
        /// </summary>
        private QuadrantPicker quadPicker;
        private Label label16;
        private Label label15;
        private Label label14;
        private Label label13;
        private GroupBox gbEnable;
        private Label moduleGainLabel;
        private ComboBox gainBox;
        private Label pgaGainLabel;
        private Label gainLabel;
        private CheckBox cbAutoRange;
        private Label averagingLabel;
        private Label label23;
        private Label ampLabel;
        private GroupBox gbUnnamed;
        private TextBox tbACPeak;
        private ComboBox cbFreq;
        private Label label1;
        private Label _ACPeakLabel;
        private TextBox tbAvgTime;
        private Label averageUnitLabel;
        private Panel panel1;
        private GroupBox groupBox4;
        private RadioButton rbSample1Select;
        private RadioButton rbSample2Select;
        private Button helpButton;
        private Button cancelButton;
        private Button okButton;
        private GroupBox gbUnnamed3;
        private Label label5;
        private Label label6;
        private ComboBox cbWiring;
        private Button DataLog;
        private IContainer components;

        public DVDIDialog()
        {
            this.InitializeComponent();
            this.freqlist = new List<float>();
            // The picker is created after InitializeComponent because it is added to groupBox3,
            // the DC Sweep group, which must already exist.
            this.quadPicker = new QuadrantPicker();
            this.quadPicker.Location = new Point(64, 22);
            this.quadPicker.Name = "quadPicker";
            this.quadPicker.Size = new Size(127, 58);
            this.quadPicker.TabIndex = 37;
            this.groupBox3.Controls.Add(this.quadPicker);
            this.qdlg = new QmapDlg();
            this.qdlg.MapFilePath = ACTApplication.Instance().DefaultMapfilePath;
            this.CreateMeasure();
            this.measuring = false;
        }

        public bool OkToRunMeasure()
        {
            // True when the measure object reports that no sequence measurement is running.
            return !this.measure.CheckSequenceMeasureRunning();
        }

        protected void StopMeasure()
        {
            // Besides asking the measurement to stop, this shows the picker's selection again and
            // empties the progress bar; the timer resets the rest of the idle state.
            this.measure.StopMeasure();
            this.quadPicker.HideSelect = false;
            this.quadPicker.Invalidate();
            this.measureProgress.Value = 0;
        }

        protected void SetMeasureMapfilePath(string path, int mask)
        {
        }

        /// <summary>
        /// Writes the chosen frequency for the selected channel, then raises that channel's
        /// averaging time if it is below two periods rounded up to 0.01 s.
        /// </summary>
        protected void UpdateFrequency()
        {
            if (this.rbSample1Select.Checked)
            {
                this.measure.set_Frequency(0, this.freqlist[this.cbFreq.SelectedIndex]);
                // For example, 30 Hz gives 100/30 = 3.33, ceiling 4, so 0.04 s per period and a
                // minimum of 0.08 s; 10 Hz gives 0.2 s.
                double minAvgTime = Math.Ceiling(100.0 / this.measure.get_Frequency(0)) / 100.0 * 2.0;
                if (this.measure.get_AveragingTime(0) < minAvgTime)
                {
                    this.tbAvgTime.Text = string.Format("{0:F}", minAvgTime);
                    this.measure.set_AveragingTime(0, (float)minAvgTime);
                }
            }
            else
            {
                this.measure.set_Frequency(1, this.freqlist[this.cbFreq.SelectedIndex]);
                double minAvgTime = Math.Ceiling(100.0 / this.measure.get_Frequency(1)) / 100.0 * 2.0;
                if (this.measure.get_AveragingTime(1) < minAvgTime)
                {
                    this.tbAvgTime.Text = string.Format("{0:F}", minAvgTime);
                    this.measure.set_AveragingTime(1, (float)minAvgTime);
                }
            }
        }

        /// <summary>
        /// Splits a gainBox index into preamp configuration, PGA gain and module gain for the given
        /// channel; the label uses the unshifted index.
        /// </summary>
        protected void UpdateGain(int ch)
        {
            int wiring = this.cbWiring.SelectedIndex;
            int range = this.gainBox.SelectedIndex;
            this.lblGain.Text = this.measure.RangeToGainStr(range);
            if (wiring == 0)
            {
                // 4-wire has 11 ranges: indices 0–4 use config 1, and 5–10 use config 3 with the
                // index shifted down by 5. For example, 7 becomes config 3, PGA 1, module 0.
                // 2-wire has 6 ranges, all on config 2.
                if (range >= 0 && range <= 4)
                    this.measure.set_PreampConfig(ch, 1);
                else
                {
                    this.measure.set_PreampConfig(ch, 3);
                    range = range - 5;
                }
            }
            else
                this.measure.set_PreampConfig(ch, 2);
            // The index is read as pairs: 3 gives PGA gain 1 and module gain 1, and 4 gives PGA 2
            // and module 0.
            this.measure.set_PGAGain(ch, range / 2);
            this.measure.set_ModuleGain(ch, range % 2);
        }

        /// <summary>
        /// Rebuilds cbFreq and freqlist together for the selected channel from the hardware's
        /// permitted frequencies, so their indices stay aligned.
        /// </summary>
        protected void GetFreqRange()
        {
            int ch = !this.rbSample2Select.Checked ? 0 : 1;
            ACTApplication app = ACTApplication.Instance();
            this.cbFreq.Items.Clear();
            this.freqlist.Clear();
            int maxLength = 0;
            if (0 < app.ACTHW.get_PermittedDVDIFrequencies(ch).Length)
            {
                int i = 0;
                do
                {
                    float permittedDviFrequency = app.ACTHW.get_PermittedDVDIFrequencies(ch)[i];
                    this.freqlist.Add(permittedDviFrequency);
                    // Display text is truncated, not rounded, to one decimal: 12.38 shows as
                    // "12.3", while freqlist keeps 12.38.
                    string str = ((float)(Math.Truncate(permittedDviFrequency * 10.0) / 10.0)).ToString();
                    if (str.Length > maxLength)
                        maxLength = str.Length;
                    this.cbFreq.Items.Add(str);
                    ++i;
                }
                while (i < app.ACTHW.get_PermittedDVDIFrequencies(ch).Length);
            }
            double firstFrequency = app.ACTHW.get_PermittedDVDIFrequencies(ch)[0];
            // With DropDownList style, setting Text selects the matching item, here the first
            // frequency.
            this.cbFreq.Text = ((float)(Math.Truncate(firstFrequency * 10.0) / 10.0)).ToString();
            // The drop-down is sized at about 10 pixels per character of the longest label plus 4,
            // but never narrower than the box.
            this.cbFreq.DropDownWidth = Math.Max(maxLength * 10 + 4, this.cbFreq.Size.Width);
        }

        /// <summary>
        /// Designer layout and event wiring. cbFreq's five items and gainBox's initial list are
        /// placeholders that GetFreqRange and the wiring handler replace. Autorange and Save to
        /// File start hidden, Measure is the accept button and Close is the cancel button.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            this.groupBox3 = new GroupBox();
            this.label16 = new Label();
            this.cbRampToStart = new CheckBox();
            this.label15 = new Label();
            this.dcAmpLabel2 = new Label();
            this.label14 = new Label();
            this.dcAmpLabel1 = new Label();
            this.label13 = new Label();
            this.tbSteps = new TextBox();
            this.tbDCPeak = new TextBox();
            this.tbStepSize = new TextBox();
            this.label10 = new Label();
            this.label8 = new Label();
            this.label7 = new Label();
            this.gbEnable = new GroupBox();
            this.lblGain = new Label();
            this.label5 = new Label();
            this.label6 = new Label();
            this.cbWiring = new ComboBox();
            this.cbAutoRange = new CheckBox();
            this.moduleGainLabel = new Label();
            this.gainBox = new ComboBox();
            this.pgaGainLabel = new Label();
            this.gainLabel = new Label();
            this.averagingLabel = new Label();
            this.label23 = new Label();
            this.ampLabel = new Label();
            this.gbUnnamed = new GroupBox();
            this.tbACPeak = new TextBox();
            this.cbFreq = new ComboBox();
            this.label1 = new Label();
            this._ACPeakLabel = new Label();
            this.tbAvgTime = new TextBox();
            this.averageUnitLabel = new Label();
            this.panel1 = new Panel();
            this.measureProgress = new ProgressBar();
            this.cbAutoSave = new CheckBox();
            this.DataLog = new Button();
            this.groupBox4 = new GroupBox();
            this.rbSample1Select = new RadioButton();
            this.rbSample2Select = new RadioButton();
            this.helpButton = new Button();
            this.cancelButton = new Button();
            this.okButton = new Button();
            this.gbUnnamed3 = new GroupBox();
            this.label11 = new Label();
            this.tbSettlingCycles = new TextBox();
            this.label2 = new Label();
            this.stopCheckTimer = new System.Windows.Forms.Timer(this.components);
            this.groupBox3.SuspendLayout();
            this.gbEnable.SuspendLayout();
            this.gbUnnamed.SuspendLayout();
            this.panel1.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.gbUnnamed3.SuspendLayout();
            this.SuspendLayout();
            this.groupBox3.Controls.Add(this.label16);
            this.groupBox3.Controls.Add(this.cbRampToStart);
            this.groupBox3.Controls.Add(this.label15);
            this.groupBox3.Controls.Add(this.dcAmpLabel2);
            this.groupBox3.Controls.Add(this.label14);
            this.groupBox3.Controls.Add(this.dcAmpLabel1);
            this.groupBox3.Controls.Add(this.label13);
            this.groupBox3.Controls.Add(this.tbSteps);
            this.groupBox3.Controls.Add(this.tbDCPeak);
            this.groupBox3.Controls.Add(this.tbStepSize);
            this.groupBox3.Controls.Add(this.label10);
            this.groupBox3.Controls.Add(this.label8);
            this.groupBox3.Controls.Add(this.label7);
            this.groupBox3.Location = new Point(222, 9);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new Size(201, 230);
            this.groupBox3.TabIndex = 51;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "DC Sweep";
            this.label16.AutoSize = true;
            this.label16.Location = new Point(42, 59);
            this.label16.Name = "label16";
            this.label16.Size = new Size(12, 13);
            this.label16.TabIndex = 4;
            this.label16.Text = "-l";
            this.cbRampToStart.AutoSize = true;
            this.cbRampToStart.Location = new Point(48, 202);
            this.cbRampToStart.Name = "cbRampToStart";
            this.cbRampToStart.Size = new Size(132, 17);
            this.cbRampToStart.TabIndex = 36;
            this.cbRampToStart.Text = "Ramp to Starting Point";
            this.cbRampToStart.UseVisualStyleBackColor = true;
            this.label15.AutoSize = true;
            this.label15.Location = new Point(41, 40);
            this.label15.Name = "label15";
            this.label15.Size = new Size(13, 13);
            this.label15.TabIndex = 3;
            this.label15.Text = "0";
            this.dcAmpLabel2.AutoSize = true;
            this.dcAmpLabel2.Location = new Point(167, 145);
            this.dcAmpLabel2.Name = "dcAmpLabel2";
            this.dcAmpLabel2.Size = new Size(22, 13);
            this.dcAmpLabel2.TabIndex = 35;
            this.dcAmpLabel2.Text = "mA";
            this.dcAmpLabel2.Click += new EventHandler(this.label18_Click);
            this.label14.AutoSize = true;
            this.label14.Location = new Point(39, 22);
            this.label14.Name = "label14";
            this.label14.Size = new Size(15, 13);
            this.label14.TabIndex = 2;
            this.label14.Text = "+l";
            this.dcAmpLabel1.AutoSize = true;
            this.dcAmpLabel1.Location = new Point(167, 119);
            this.dcAmpLabel1.Name = "dcAmpLabel1";
            this.dcAmpLabel1.Size = new Size(22, 13);
            this.dcAmpLabel1.TabIndex = 34;
            this.dcAmpLabel1.Text = "mA";
            this.label13.AutoSize = true;
            this.label13.Location = new Point(104, 82);
            this.label13.Name = "label13";
            this.label13.Size = new Size(30, 13);
            this.label13.TabIndex = 1;
            this.label13.Text = "Time";
            this.tbSteps.Location = new Point(120, 168);
            this.tbSteps.Name = "tbSteps";
            this.tbSteps.Size = new Size(45, 20);
            this.tbSteps.TabIndex = 33;
            this.tbSteps.Text = "10";
            this.tbSteps.Validating += new CancelEventHandler(this.tbSteps_Validating);
            this.tbSteps.Validated += new EventHandler(this.tbSteps_Validated);
            this.tbDCPeak.Location = new Point(120, 116);
            this.tbDCPeak.Name = "tbDCPeak";
            this.tbDCPeak.Size = new Size(45, 20);
            this.tbDCPeak.TabIndex = 29;
            this.tbDCPeak.Text = "100";
            this.tbDCPeak.Validating += new CancelEventHandler(this.tbDCPeak_Validating);
            this.tbDCPeak.Validated += new EventHandler(this.tbDCPeak_Validated);
            this.tbStepSize.Location = new Point(120, 142);
            this.tbStepSize.Name = "tbStepSize";
            this.tbStepSize.Size = new Size(45, 20);
            this.tbStepSize.TabIndex = 32;
            this.tbStepSize.Text = "5";
            this.tbStepSize.Validating += new CancelEventHandler(this.tbStepSize_Validating);
            this.tbStepSize.Validated += new EventHandler(this.tbStepSize_Validated);
            this.label10.AutoSize = true;
            this.label10.Location = new Point(37, 119);
            this.label10.Name = "label10";
            this.label10.Size = new Size(76, 13);
            this.label10.TabIndex = 28;
            this.label10.Text = "Max DC Offset";
            this.label8.AutoSize = true;
            this.label8.Location = new Point(61, 145);
            this.label8.Name = "label8";
            this.label8.Size = new Size(52, 13);
            this.label8.TabIndex = 31;
            this.label8.Text = "Step Size";
            this.label7.AutoSize = true;
            this.label7.Location = new Point(30, 171);
            this.label7.Name = "label7";
            this.label7.Size = new Size(83, 13);
            this.label7.TabIndex = 30;
            this.label7.Text = "Steps/Quadrant";
            this.gbEnable.Controls.Add(this.lblGain);
            this.gbEnable.Controls.Add(this.label5);
            this.gbEnable.Controls.Add(this.label6);
            this.gbEnable.Controls.Add(this.cbWiring);
            this.gbEnable.Controls.Add(this.cbAutoRange);
            this.gbEnable.Controls.Add(this.moduleGainLabel);
            this.gbEnable.Controls.Add(this.gainBox);
            this.gbEnable.Controls.Add(this.pgaGainLabel);
            this.gbEnable.Controls.Add(this.gainLabel);
            this.gbEnable.Location = new Point(7, 137);
            this.gbEnable.Name = "gbEnable";
            this.gbEnable.Size = new Size(204, 102);
            this.gbEnable.TabIndex = 41;
            this.gbEnable.TabStop = false;
            this.gbEnable.Text = "Preamp";
            this.lblGain.AutoSize = true;
            this.lblGain.Location = new Point(155, 21);
            this.lblGain.Name = "lblGain";
            this.lblGain.Size = new Size(18, 13);
            this.lblGain.TabIndex = 46;
            this.lblGain.Text = "x1";
            this.label5.AutoSize = true;
            this.label5.Location = new Point(18, 57);
            this.label5.Name = "label5";
            this.label5.Size = new Size(40, 13);
            this.label5.TabIndex = 45;
            this.label5.Text = " Wiring";
            this.label6.AutoSize = true;
            this.label6.Location = new Point(18, 43);
            this.label6.Name = "label6";
            this.label6.Size = new Size(42, 13);
            this.label6.TabIndex = 44;
            this.label6.Text = "Sample";
            this.cbWiring.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cbWiring.FormattingEnabled = true;
            this.cbWiring.Items.AddRange(new object[2]
            {
        "4-wire",
        "2-wire"
            });
            this.cbWiring.Location = new Point(87, 48);
            this.cbWiring.Name = "cbWiring";
            this.cbWiring.Size = new Size(61, 21);
            this.cbWiring.TabIndex = 43;
            this.cbWiring.SelectedIndexChanged += new EventHandler(this.cbWiring_SelectedIndexChanged);
            this.cbAutoRange.AutoSize = true;
            this.cbAutoRange.Location = new Point(87, 79);
            this.cbAutoRange.Name = "cbAutoRange";
            this.cbAutoRange.Size = new Size(75, 17);
            this.cbAutoRange.TabIndex = 9;
            this.cbAutoRange.Text = "Autorange";
            this.cbAutoRange.UseVisualStyleBackColor = true;
            this.cbAutoRange.Visible = false;
            this.cbAutoRange.CheckedChanged += new EventHandler(this.cbAutoRange_CheckedChanged);
            this.moduleGainLabel.AutoSize = true;
            this.moduleGainLabel.Location = new Point(142, 57);
            this.moduleGainLabel.Name = "moduleGainLabel";
            this.moduleGainLabel.Size = new Size(0, 13);
            this.moduleGainLabel.TabIndex = 17;
            this.gainBox.DropDownStyle = ComboBoxStyle.DropDownList;
            this.gainBox.FormattingEnabled = true;
            this.gainBox.Items.AddRange(new object[11]
            {
        "4 V",
        "1.3 V",
        "0.4 V",
        "130 mV",
        "40 mV",
        "13 mV",
        "4.4. mV",
        "1.3 mV",
        "440 uV",
        "130 uV",
        "44 uV"
            });
            this.gainBox.Location = new Point(87, 17);
            this.gainBox.Name = "gainBox";
            this.gainBox.Size = new Size(61, 21);
            this.gainBox.TabIndex = 15;
            this.gainBox.SelectedIndexChanged += new EventHandler(this.gainBox_SelectedIndexChanged);
            this.pgaGainLabel.AutoSize = true;
            this.pgaGainLabel.Location = new Point(142, 32);
            this.pgaGainLabel.Name = "pgaGainLabel";
            this.pgaGainLabel.Size = new Size(0, 13);
            this.pgaGainLabel.TabIndex = 16;
            this.gainLabel.AutoSize = true;
            this.gainLabel.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            this.gainLabel.Location = new Point(19, 21);
            this.gainLabel.Name = "gainLabel";
            this.gainLabel.Size = new Size(39, 13);
            this.gainLabel.TabIndex = 19;
            this.gainLabel.Text = "Range";
            this.gainLabel.Click += new EventHandler(this.gainLabel_Click);
            this.averagingLabel.AutoSize = true;
            this.averagingLabel.Location = new Point(23, 20);
            this.averagingLabel.Name = "averagingLabel";
            this.averagingLabel.Size = new Size(81, 13);
            this.averagingLabel.TabIndex = 21;
            this.averagingLabel.Text = "Averaging Time";
            this.label23.AutoSize = true;
            this.label23.Location = new Point(165, 23);
            this.label23.Name = "label23";
            this.label23.Size = new Size(20, 13);
            this.label23.TabIndex = 29;
            this.label23.Text = "Hz";
            this.ampLabel.AutoSize = true;
            this.ampLabel.Location = new Point(166, 50);
            this.ampLabel.Name = "ampLabel";
            this.ampLabel.Size = new Size(22, 13);
            this.ampLabel.TabIndex = 28;
            this.ampLabel.Text = "mA";
            this.gbUnnamed.Controls.Add(this.label23);
            this.gbUnnamed.Controls.Add(this.ampLabel);
            this.gbUnnamed.Controls.Add(this.tbACPeak);
            this.gbUnnamed.Controls.Add(this.cbFreq);
            this.gbUnnamed.Controls.Add(this.label1);
            this.gbUnnamed.Controls.Add(this._ACPeakLabel);
            this.gbUnnamed.Location = new Point(7, 57);
            this.gbUnnamed.Name = "gbUnnamed";
            this.gbUnnamed.Size = new Size(204, 74);
            this.gbUnnamed.TabIndex = 42;
            this.gbUnnamed.TabStop = false;
            this.gbUnnamed.Text = "AC Excitation";
            this.tbACPeak.Location = new Point(106, 47);
            this.tbACPeak.Name = "tbACPeak";
            this.tbACPeak.Size = new Size(56, 20);
            this.tbACPeak.TabIndex = 27;
            this.tbACPeak.Text = "100";
            this.tbACPeak.Validating += new CancelEventHandler(this.tbACPeak_Validating_1);
            this.cbFreq.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cbFreq.FormattingEnabled = true;
            this.cbFreq.Items.AddRange(new object[5]
            {
        "10",
        "20",
        "30",
        "40",
        "50"
            });
            this.cbFreq.Location = new Point(106, 19);
            this.cbFreq.Margin = new Padding(3, 1, 3, 1);
            this.cbFreq.Name = "cbFreq";
            this.cbFreq.Size = new Size(56, 21);
            this.cbFreq.TabIndex = 10;
            this.cbFreq.SelectedIndexChanged += new EventHandler(this.cbFreq_SelectedIndexChanged);
            this.label1.AutoSize = true;
            this.label1.Font = new Font("Microsoft Sans Serif", 8f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            this.label1.Location = new Point(71, 19);
            this.label1.Name = "label1";
            this.label1.Size = new Size(28, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Freq";
            this._ACPeakLabel.AutoSize = true;
            this._ACPeakLabel.Location = new Point(29, 50);
            this._ACPeakLabel.Name = "_ACPeakLabel";
            this._ACPeakLabel.Size = new Size(70, 13);
            this._ACPeakLabel.TabIndex = 4;
            this._ACPeakLabel.Text = "AC Amplitude";
            this.tbAvgTime.Location = new Point(108, 16);
            this.tbAvgTime.Name = "tbAvgTime";
            this.tbAvgTime.Size = new Size(46, 20);
            this.tbAvgTime.TabIndex = 24;
            this.tbAvgTime.Text = "100";
            this.tbAvgTime.Validating += new CancelEventHandler(this.tbAvgTime_Validating);
            this.averageUnitLabel.AutoSize = true;
            this.averageUnitLabel.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            this.averageUnitLabel.Location = new Point(155, 20);
            this.averageUnitLabel.Name = "averageUnitLabel";
            this.averageUnitLabel.Size = new Size(24, 13);
            this.averageUnitLabel.TabIndex = 23;
            this.averageUnitLabel.Text = "sec";
            this.panel1.BackColor = SystemColors.Control;
            this.panel1.Controls.Add(this.measureProgress);
            this.panel1.Controls.Add(this.cbAutoSave);
            this.panel1.Controls.Add(this.DataLog);
            this.panel1.Controls.Add(this.groupBox4);
            this.panel1.Controls.Add(this.groupBox3);
            this.panel1.Controls.Add(this.helpButton);
            this.panel1.Controls.Add(this.cancelButton);
            this.panel1.Controls.Add(this.okButton);
            this.panel1.Controls.Add(this.gbEnable);
            this.panel1.Controls.Add(this.gbUnnamed3);
            this.panel1.Controls.Add(this.gbUnnamed);
            this.panel1.Location = new Point(1, 1);
            this.panel1.Name = "panel1";
            this.panel1.Size = new Size(426, 338);
            this.panel1.TabIndex = 1;
            this.measureProgress.Location = new Point(6, 321);
            this.measureProgress.Name = "measureProgress";
            this.measureProgress.Size = new Size(417, 13);
            this.measureProgress.TabIndex = 57;
            this.cbAutoSave.AutoSize = true;
            this.cbAutoSave.Checked = true;
            this.cbAutoSave.CheckState = CheckState.Checked;
            this.cbAutoSave.Location = new Point(102, 298);
            this.cbAutoSave.Name = "cbAutoSave";
            this.cbAutoSave.Size = new Size(82, 17);
            this.cbAutoSave.TabIndex = 56;
            this.cbAutoSave.Text = "Save to File";
            this.cbAutoSave.UseVisualStyleBackColor = true;
            this.cbAutoSave.Visible = false;
            this.DataLog.BackColor = SystemColors.ButtonFace;
            this.DataLog.Location = new Point(7, 294);
            this.DataLog.Name = "DataLog";
            this.DataLog.Size = new Size(79, 23);
            this.DataLog.TabIndex = 55;
            this.DataLog.Text = "Data Logging";
            this.DataLog.UseVisualStyleBackColor = false;
            this.DataLog.Click += new EventHandler(this.bnDataLog_Click);
            this.groupBox4.Controls.Add(this.rbSample1Select);
            this.groupBox4.Controls.Add(this.rbSample2Select);
            this.groupBox4.Location = new Point(7, 9);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new Size(204, 42);
            this.groupBox4.TabIndex = 54;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Select";
            this.rbSample1Select.AutoSize = true;
            this.rbSample1Select.Checked = true;
            this.rbSample1Select.Location = new Point(24, 17);
            this.rbSample1Select.Name = "rbSample1Select";
            this.rbSample1Select.Size = new Size(73, 17);
            this.rbSample1Select.TabIndex = 52;
            this.rbSample1Select.TabStop = true;
            this.rbSample1Select.Text = "Channel 1";
            this.rbSample1Select.UseVisualStyleBackColor = true;
            this.rbSample1Select.CheckedChanged += new EventHandler(this.rbSample1Select_CheckedChanged);
            this.rbSample2Select.AutoSize = true;
            this.rbSample2Select.Location = new Point(111, 17);
            this.rbSample2Select.Name = "rbSample2Select";
            this.rbSample2Select.Size = new Size(73, 17);
            this.rbSample2Select.TabIndex = 53;
            this.rbSample2Select.Text = "Channel 2";
            this.rbSample2Select.UseVisualStyleBackColor = true;
            this.rbSample2Select.CheckedChanged += new EventHandler(this.rbSample2Select_CheckedChanged);
            this.helpButton.BackColor = SystemColors.ButtonFace;
            this.helpButton.Location = new Point(372, 294);
            this.helpButton.Name = "helpButton";
            this.helpButton.Size = new Size(42, 23);
            this.helpButton.TabIndex = 49;
            this.helpButton.Text = "Help";
            this.helpButton.UseVisualStyleBackColor = false;
            this.cancelButton.BackColor = SystemColors.ButtonFace;
            this.cancelButton.DialogResult = DialogResult.Cancel;
            this.cancelButton.Location = new Point(307, 294);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new Size(49, 23);
            this.cancelButton.TabIndex = 48;
            this.cancelButton.Text = "Close";
            this.cancelButton.UseVisualStyleBackColor = false;
            this.cancelButton.Click += new EventHandler(this.cancelButton_Click);
            this.okButton.BackColor = SystemColors.ButtonFace;
            this.okButton.DialogResult = DialogResult.OK;
            this.okButton.Location = new Point(222, 294);
            this.okButton.Name = "okButton";
            this.okButton.Size = new Size(64, 23);
            this.okButton.TabIndex = 47;
            this.okButton.Text = "Measure";
            this.okButton.UseVisualStyleBackColor = false;
            this.okButton.Click += new EventHandler(this.okButton_Click);
            this.gbUnnamed3.Controls.Add(this.label11);
            this.gbUnnamed3.Controls.Add(this.tbSettlingCycles);
            this.gbUnnamed3.Controls.Add(this.label2);
            this.gbUnnamed3.Controls.Add(this.averagingLabel);
            this.gbUnnamed3.Controls.Add(this.averageUnitLabel);
            this.gbUnnamed3.Controls.Add(this.tbAvgTime);
            this.gbUnnamed3.Location = new Point(7, 245);
            this.gbUnnamed3.Name = "gbUnnamed3";
            this.gbUnnamed3.Size = new Size(416, 46);
            this.gbUnnamed3.TabIndex = 43;
            this.gbUnnamed3.TabStop = false;
            this.gbUnnamed3.Text = "Settings";
            this.label11.AutoSize = true;
            this.label11.Location = new Point(365, 20);
            this.label11.Name = "label11";
            this.label11.Size = new Size(20, 13);
            this.label11.TabIndex = 27;
            this.label11.Text = "ms";
            this.tbSettlingCycles.Location = new Point(318, 17);
            this.tbSettlingCycles.Name = "tbSettlingCycles";
            this.tbSettlingCycles.Size = new Size(46, 20);
            this.tbSettlingCycles.TabIndex = 26;
            this.tbSettlingCycles.Text = "1";
            this.tbSettlingCycles.Validating += new CancelEventHandler(this.tbSettlingCycles_Validating);
            this.label2.AutoSize = true;
            this.label2.Location = new Point(235, 20);
            this.label2.Name = "label2";
            this.label2.Size = new Size(68, 13);
            this.label2.TabIndex = 25;
            this.label2.Text = "Settling Time";
            this.stopCheckTimer.Interval = 333;
            this.stopCheckTimer.Tick += new EventHandler(this.stopCheckTimer_Tick);
            this.AcceptButton = this.okButton;
            this.AutoScaleDimensions = new SizeF(6f, 13f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new Size(427, 343);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Name = nameof(DVDIDialog);
            this.ShowInTaskbar = false;
            this.Text = "dV/dI Dialog";
            this.TopMost = true;
            this.FormClosing += new FormClosingEventHandler(this.DVDIDialog_FormClosing);
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.gbEnable.ResumeLayout(false);
            this.gbEnable.PerformLayout();
            this.gbUnnamed.ResumeLayout(false);
            this.gbUnnamed.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.gbUnnamed3.ResumeLayout(false);
            this.gbUnnamed3.PerformLayout();
            this.ResumeLayout(false);
        }

        private void gainLabel_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Only an OK result from the map-file dialog passes its path and data mask on; cancelling
        /// leaves the settings unchanged.
        /// </summary>
        private void bnDataLog_Click(object sender, EventArgs e)
        {
            if (this.qdlg.ShowDialog() != DialogResult.OK)
                return;
            this.SetMeasureMapfilePath(this.qdlg.MapFilePath, this.qdlg.DataMask);
        }

        private void rbSample1Select_CheckedChanged(object sender, EventArgs e)
        {
            // CheckedChanged also fires on the radio being unchecked. Only the newly checked
            // channel reloads its frequency list and shows its stored settings in it.
            if (!this.rbSample1Select.Checked)
                return;
            this.stopUpdates = true;
            this.GetFreqRange();
            this.BindChannel(0);
            this.stopUpdates = false;
            // The gain label is refreshed here because the gainBox handler, which normally sets it
            // through UpdateGain, was suppressed while the channel's values were loaded.
            this.lblGain.Text = this.measure.RangeToGainStr(this.gainBox.SelectedIndex);
            this.lblGain.Visible = !this.cbAutoRange.Checked;
        }

        /// <summary>
        /// Same as the channel 1 handler, but loads channel index 1.
        /// </summary>
        private void rbSample2Select_CheckedChanged(object sender, EventArgs e)
        {
            if (!this.rbSample2Select.Checked)
                return;
            this.stopUpdates = true;
            this.GetFreqRange();
            this.BindChannel(1);
            this.stopUpdates = false;
            this.lblGain.Text = this.measure.RangeToGainStr(this.gainBox.SelectedIndex);
            this.lblGain.Visible = !this.cbAutoRange.Checked;
        }

        private void cbWiring_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Index 0 is "4-wire", in mA with 11 voltage ranges, and index 1 is "2-wire", in V
            // with 6 current ranges; UpdateGain reads the gainBox index under the same split.
            if (this.cbWiring.SelectedIndex == 0)
            {
                this.gainBox.Items.Clear();
                this.gainBox.Items.AddRange(new object[11]
                {
          "4 V",
          "1.3 V",
          "0.4 V",
          "130 mV",
          "40 mV",
          "13 mV",
          "4.4 mV",
          "1.3 mV",
          "440 uV",
          "130 uV",
          "44 uV"
                });
                this.gainBox.Text = "4 V";
                // Setting SelectedIndex raises gainBox_SelectedIndexChanged, so the preamp config
                // follows the new wiring (unless stopUpdates is set).
                this.gainBox.SelectedIndex = 0;
                this.dcAmpLabel1.Text = "mA";
                this.dcAmpLabel2.Text = "mA";
                this.ampLabel.Text = "mA";
                this.label10.Text = "Max DC Offset";
                this.label14.Text = "+I";
                this.label16.Text = "-I";
            }
            else
            {
                this.gainBox.Items.Clear();
                this.gainBox.Items.AddRange(new object[6]
                {
          "400 nA",
          "130 nA",
          "40 nA",
          "13 nA",
          "4 nA",
          "1.3 nA"
                });
                this.gainBox.Text = "400 nA";
                this.gainBox.SelectedIndex = 0;
                // 2-wire excitation is in volts with a 10 V maximum, so a larger AC value or DC
                // offset left from 4-wire mA is clamped.
                if (!this.stopUpdates && Convert.ToDouble(this.tbACPeak.Text) > 10.0)
                {
                    this.tbACPeak.Text = "10";
                    this.measure.set_Amplitude(this.measure.ChannelSelect, 10f);
                }
                if (!this.stopUpdates && Convert.ToDouble(this.tbDCPeak.Text) > 10.0)
                {
                    this.tbDCPeak.Text = "10";
                    this.measure.set_DCAmplitude(this.measure.ChannelSelect, 10f);
                }
                // Unit and sign labels follow the wiring, so the DC sweep axis reads ±V instead of
                // ±I.
                this.dcAmpLabel1.Text = "V";
                this.dcAmpLabel2.Text = "V";
                this.ampLabel.Text = "V";
                this.label10.Text = "Max DC Offset";
                this.label14.Text = "+V";
                this.label16.Text = "-V";
            }
        }

        private void label18_Click(object sender, EventArgs e)
        {
        }

        private void cbFreq_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Skipped while a channel's stored settings are shown, so the list rebuild does not
            // overwrite that channel's frequency or averaging time.
            if (!this.stopUpdates)
                this.UpdateFrequency();
        }

        private void tbStepSize_Validating(object sender, CancelEventArgs e)
        {
            // Cancelling keeps focus in the box and prevents tbStepSize_Validated from running, so
            // the step recompute only sees accepted text.
            if (Validation.IsGTZero(((Control)sender).Text))
                return;
            MessageBox.Show("Step size must be an integer value greater than zero.");
            e.Cancel = true;
        }

        private void tbDCPeak_Validating(object sender, CancelEventArgs e)
        {
            // After this first check sets "0" and cancels, the 2-wire check below still runs on
            // the new text.
            if (!Validation.IsPositive(((Control)sender).Text))
            {
                MessageBox.Show("DC Peak must be a non-negative value.");
                ((Control)sender).Text = "0";
                e.Cancel = true;
            }
            if (this.cbWiring.SelectedIndex != 1)
                return;
            double offset = Convert.ToDouble(((Control)sender).Text);
            // In 2-wire mode the offset must be 0.01–10 V. For example, 0.005 becomes "0.01", 12
            // becomes "10", and the "0" from above also becomes "0.01". 4-wire values get no upper
            // bound here; the AC handler checks the AC+DC sum.
            if (offset >= 0.01 && offset <= 10.0)
                return;
            MessageBox.Show("Max DC Offset must be between 10 mV and 10 V.");
            ((Control)sender).Text = offset >= 0.01 ? "10" : "0.01";
            e.Cancel = true;
        }

        private void tbSteps_Validating(object sender, CancelEventArgs e)
        {
            // This resets to "1" without cancelling, so tbSteps_Validated still runs and makes the
            // step size equal to the peak.
            if (Validation.IsGTZInt(((Control)sender).Text))
                return;
            MessageBox.Show("Step count must be a non-zero integer value.");
            ((Control)sender).Text = "1";
        }

        private void tbDCPeak_Validated(object sender, EventArgs e)
        {
            double peak = Convert.ToSingle(this.tbDCPeak.Text);
            int steps = Convert.ToInt32(this.tbSteps.Text);
            // Keeps the step count and recomputes the size: peak 100 with 10 steps gives 10.
            double stepSize = peak / steps;
            this.tbStepSize.Text = ((float)stepSize).ToString();
        }

        private void tbStepSize_Validated(object sender, EventArgs e)
        {
            double peak = Convert.ToSingle(this.tbDCPeak.Text);
            double stepSize = Convert.ToSingle(this.tbStepSize.Text);
            // The step count is rounded, to at least 1, then the size is recomputed so that steps
            // × size equals the peak. For example, peak 100 with size 7 gives 14 steps of 7.142857.
            int steps = Math.Max(1, (int)Math.Round(peak / stepSize));
            double evenStepSize = peak / steps;
            this.tbStepSize.Text = ((float)evenStepSize).ToString();
            this.tbSteps.Text = string.Format("{0:D}", steps);
        }

        private void tbSteps_Validated(object sender, EventArgs e)
        {
            // Keeps the peak and recomputes the size from the new count: peak 100 with 8 steps
            // gives 12.5.
            double stepSize = Convert.ToSingle(this.tbDCPeak.Text) / (double)Convert.ToInt32(this.tbSteps.Text);
            this.tbStepSize.Text = ((float)stepSize).ToString();
        }

        private void gainBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Skipped while a channel's settings are shown, so loading a stored range does not
            // rewrite that channel's preamp settings.
            if (this.stopUpdates)
                return;
            if (this.rbSample1Select.Checked)
                this.UpdateGain(0);
            else
                this.UpdateGain(1);
        }

        private void DVDIDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            // ETOBaseForm has cancelled the close unless the option made the form closable on
            // shutdown, where it closes. Otherwise the form is only hidden so it keeps its
            // settings, and it stays open while measuring.
            if (!e.Cancel)
                return;
            if (this.measuring)
            {
                MessageBox.Show("Dialog may not be closed while a measurement is running.");
            }
            else
            {
                this.Visible = false;
                ACTApplication.Instance().actConsoleDlg.RestoreMeasurementSelect();
            }
        }

        private void cancelButton_Click(object sender, EventArgs e)
        {
            // Same rule as closing the window: refused while measuring; otherwise the form is only
            // hidden and the console's measurement selection is restored.
            if (this.measuring)
            {
                MessageBox.Show("Dialog may not be closed while a measurement is running.");
            }
            else
            {
                this.Visible = false;
                ACTApplication.Instance().actConsoleDlg.RestoreMeasurementSelect();
            }
        }

        private void stopCheckTimer_Tick(object sender, EventArgs e)
        {
            // Nothing changes while a start or stop request is still pending, so the button and
            // progress reflect a settled state.
            if (MeasureBase.measureRequestPending)
                return;
            if (!this.okButton.Enabled)
            {
                // The button is disabled while a start or stop request is in flight; once that
                // request clears, it is re-enabled and its text flips between "Measure" and
                // "Stop".
                this.okButton.Text = !(this.okButton.Text == "Measure") ? "Measure" : "Stop";
                this.okButton.Enabled = true;
            }
            // The bar advances one step each time the quadrant or the offset within it changes.
            // lastQuadrant and lastQuadrantOffset hold the last values seen.
            if (this.lastQuadrant != this.measure.CurrentQuadrant || this.lastQuadrantOffset != this.measure.QuadrantOffset)
            {
                this.measureProgress.Increment(1);
                this.lastQuadrant = this.measure.CurrentQuadrant;
                this.lastQuadrantOffset = this.measure.QuadrantOffset;
            }
            this.measure.IsSeqMeasureRunning();
            // Polling continues until the command reports stopped or the sequence is no longer
            // running.
            if (!(this.measure.command as MeasureBase).measureStopped && !this.measure.IsSeqMeasureRunning())
                return;
            // Returns the dialog to idle: button text, picker display, progress and the last-seen
            // quadrant values are reset, and the timer stops itself until it is enabled again.
            this.okButton.Text = "Measure";
            this.measuring = false;
            this.quadPicker.DisplayProgress = false;
            this.quadPicker.HideSelect = false;
            this.measureProgress.Value = 0;
            this.lastQuadrant = 0;
            this.lastQuadrantOffset = 0.0f;
            this.stopCheckTimer.Enabled = false;
        }

        private void tbACPeak_Validating_1(object sender, CancelEventArgs e)
        {
            // A value that fails the check is replaced by "1" without cancelling, and the mode
            // checks below are skipped.
            if (!Validation.IsGTZero(((Control)sender).Text))
            {
                MessageBox.Show("AC Peak must be a non-negative value.");
                ((Control)sender).Text = "1";
            }
            else
            {
                if (this.cbWiring.SelectedIndex == 0)
                {
                    double amplitude = Convert.ToDouble(((Control)sender).Text);
                    // 4-wire amplitude is in mA and must be 0.00001–33.3. Out-of-range values are
                    // clamped to the nearer end with a message, but not cancelled.
                    if (amplitude < 1E-05 || amplitude > 33.3)
                    {
                        MessageBox.Show("AC Amplitude must be between 10 nA and 33.3 mA");
                        ((Control)sender).Text = amplitude >= 1E-05 ? "33.3" : "0.00001";
                    }
                    // Both limits use the channel's stored DC amplitude, not tbDCPeak's text. For
                    // example, with DC 40 an AC value of 30 passes the 100 mA sum (70), but
                    // exceeds half of DC (20), so it becomes "20".
                    if (Convert.ToDouble(((Control)sender).Text) + this.measure.get_DCAmplitude(this.measure.ChannelSelect) > 100.0)
                    {
                        ((Control)sender).Text = "33.3";
                        this.tbDCPeak.Text = "66.7";
                        MessageBox.Show("The sum of AC Amplitude and Max DC Offset may not exceed 100 mA.");
                    }
                    else if (Convert.ToDouble(((Control)sender).Text) > this.measure.get_DCAmplitude(this.measure.ChannelSelect) * 0.5)
                    {
                        double maxAmplitude = this.measure.get_DCAmplitude(this.measure.ChannelSelect) * 0.5;
                        ((Control)sender).Text = maxAmplitude.ToString();
                        MessageBox.Show("AC Amplitude must be set to no more than 0.5x DC Amplitude.");
                    }
                }
                else
                {
                    double amplitude = Convert.ToDouble(((Control)sender).Text);
                    // 2-wire amplitude is in volts; values outside 0.01–10 are clamped and the
                    // edit is cancelled, keeping focus in the box.
                    if (amplitude >= 0.01 && amplitude <= 10.0)
                        return;
                    MessageBox.Show("AC Amplitude must be between 10 mV and 10 V.");
                    ((Control)sender).Text = amplitude >= 0.01 ? "10" : "0.01";
                    e.Cancel = true;
                }
            }
        }

        private void tbAvgTime_Validating(object sender, CancelEventArgs e)
        {
            int ch = !this.rbSample2Select.Checked ? 0 : 1;
            // The minimum is the same two-period value that UpdateFrequency uses, computed from
            // the stored frequency of the selected channel.
            double minAvgTime = Math.Ceiling(100.0 / this.measure.get_Frequency(ch)) / 100.0 * 2.0;
            double avgTime;
            if (!double.TryParse(((Control)sender).Text, out avgTime))
            {
                ((Control)sender).Text = "1";
                MessageBox.Show("Averaging time must be a numeric value.");
                e.Cancel = true;
            }
            else if (avgTime < 0.5)
            {
                ((Control)sender).Text = "0.5";
                MessageBox.Show("Averaging time must at least 0.5 s.");
            }
            else
            {
                if (avgTime >= minAvgTime)
                    return;
                MessageBox.Show(string.Format("Averaging time must be at least {0:F} s.", minAvgTime));
                ((Control)sender).Text = string.Format("{0:F}", minAvgTime);
                e.Cancel = true;
            }
        }

        private void tbSettlingCycles_Validating(object sender, CancelEventArgs e)
        {
            double settlingTime;
            double.TryParse(((Control)sender).Text, out settlingTime);
            // Accepts values above 0 and up to 1000 ms. Neither branch cancels, so the corrected
            // text "1" or "1000" is kept as entered.
            if (!Validation.IsGTZero(((Control)sender).Text))
            {
                MessageBox.Show("Settling time must be greater than zero.");
                ((Control)sender).Text = "1";
            }
            else
            {
                if (settlingTime <= 1000.0)
                    return;
                MessageBox.Show("Settling time must be less than or equal to 1000ms.");
                ((Control)sender).Text = "1000";
            }
        }

        private void cbAutoRange_CheckedChanged(object sender, EventArgs e)
        {
            // With autorange on, the range box is disabled and its label hidden, because the range
            // is then taken from the measurement.
            this.gainBox.Enabled = !this.cbAutoRange.Checked;
            this.lblGain.Visible = !this.cbAutoRange.Checked;
            if (this.gainBox.Enabled)
            {
                this.gainBox.DataBindings.Clear();
            }
            else
            {
                // The binding follows the present-range property of the channel selected in
                // measure at the moment of the toggle, through AsyncBindingHelper; turning
                // autorange off removes it.
                string dataMember = !(this.measure.ChannelSelect == 0) ? "PresentRangeSettingCh2" : "PresentRangeSettingCh1";
                this.gainBox.DataBindings.Add(AsyncBindingHelper.GetBinding(this.gainBox, "SelectedIndex", this.measure, dataMember));
            }
        }

        protected override void Dispose(bool disposing)
        {
            // The designer container owns stopCheckTimer, so disposing it also stops and releases
            // the timer.
            if (disposing && this.components != null)
                this.components.Dispose();
            base.Dispose(disposing);
        }
    }
}
