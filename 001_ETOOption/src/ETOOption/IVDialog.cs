/*
 * Holds a dialog that edits IV sweep settings for two channels and starts or stops the
 * measurement. The measure object holds both channels' values. BindChannel binds the shared
 * controls to one channel's properties and copies that channel's stored gain, waveform and
 * frequency onto the screen. The other handlers write user edits back into measure for the
 * selected channel. The Measure button starts a run through StartMeasure, after which a 500 ms
 * timer polls measure to flip the button between Measure and Stop, advance the progress bar and
 * reset the dialog when the run ends; closing only hides the form.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using ETOOption;

namespace ETOOption
{
	public partial class IVDialog : ETOBaseForm
	{
		private System.Windows.Forms.CheckBox cbAutoSave;
		private System.Windows.Forms.Timer stopCheckTimer;

		private System.Windows.Forms.RadioButton rbInvertedTriangle;
		private System.Windows.Forms.RadioButton rbInvertedCarrot;
		private System.Windows.Forms.RadioButton rbCarrot;
		private System.Windows.Forms.RadioButton rbTriangle;
		private System.Windows.Forms.PictureBox pictureBox1;
		private System.Windows.Forms.PictureBox pictureBox4;
		private System.Windows.Forms.PictureBox pictureBox3;
		private System.Windows.Forms.PictureBox pictureBox2;
		private System.Windows.Forms.ProgressBar measureProgress;
		private System.Windows.Forms.CheckBox cbDriveFeedback;
		/// <summary>
		/// Holds both channels' settings; the controls edit it and the timer polls it for the run's
		/// state. It is created by CreateMeasure in the constructor.
		/// </summary>
		private IVParams measure;
		private System.Windows.Forms.Label lblGain;
		/// <summary>
		/// Raw permitted frequencies, kept in the same order as the truncated strings GetFreqRange
		/// adds to cbFreq, so that a cbFreq index picks the exact value to send to measure.
		/// </summary>
		private List<float> freqlist;
        /// <summary>
        /// Data-logging dialog, given the default map file path at construction and passed to
        /// RunLoggedMeasure on each run.
        /// </summary>
        protected QmapDlg qdlg;
		/// <summary>
		/// Set while a channel's stored settings are shown, so that the handlers write nothing.
		/// </summary>
		private bool stopUpdates;

        /// <summary>
        /// If any step fails, the partly built form is disposed before the exception is rethrown,
        /// so its controls and timer are released.
        /// </summary>
        public IVDialog()
		{
			//
			// Required for Windows Form Designer support
			//
            try
            {
                InitializeComponent();
                freqlist = new List<float>();
                qdlg = new QmapDlg();
                qdlg.MapFilePath = ACTApplication.Instance().DefaultMapfilePath;
                CreateMeasure();
                measuring = false;
            }
            catch
            {
                base.Dispose(true);
                throw;
            }
        }

        public bool OkToRunMeasure()
        {
            // Refuses a new run while measure reports a sequence measurement in progress.
            return measure.CheckSequenceMeasureRunning() ? false : true;
        }

        public void BindChannel(int ch)
        {
            if(measure != null)
            {
                measure.ChannelSelect = ch;
                tbSweepCount.DataBindings.Clear();
                tbACPeak.DataBindings.Clear();
                cbAutoRange.DataBindings.Clear();
                cbWiring.DataBindings.Clear();
                cbDriveFeedback.DataBindings.Clear();

                if(ch == 0)
                {
                    tbSweepCount.DataBindings.Add("Text", measure, "SweepCount1", false, DataSourceUpdateMode.OnValidation);
                    tbACPeak.DataBindings.Add("Text", measure, "Amplitude1", false, DataSourceUpdateMode.OnValidation);
                    cbAutoRange.DataBindings.Add("Checked", measure, "AutoRange1", false, DataSourceUpdateMode.OnValidation);
                    cbWiring.DataBindings.Add("SelectedIndex", measure, "WireSetup1", false, DataSourceUpdateMode.OnPropertyChanged);
                    cbDriveFeedback.DataBindings.Add("Checked", measure, "DisableDriveFeedbackCh1", false, DataSourceUpdateMode.OnValidation);
                }
                else if(ch == 1)
                {
                    tbSweepCount.DataBindings.Add("Text", measure, "SweepCount2", false, DataSourceUpdateMode.OnValidation);
                    tbACPeak.DataBindings.Add("Text", measure, "Amplitude2", false, DataSourceUpdateMode.OnValidation);
                    cbAutoRange.DataBindings.Add("Checked", measure, "AutoRange2", false, DataSourceUpdateMode.OnValidation);
                    cbWiring.DataBindings.Add("SelectedIndex", measure, "WireSetup2", false, DataSourceUpdateMode.OnPropertyChanged);
                    cbDriveFeedback.DataBindings.Add("Checked", measure, "DisableDriveFeedbackCh2", false, DataSourceUpdateMode.OnValidation);
                }

                // Rebuilds the gain list index from stored settings, the inverse of UpdateGain: a
                // preamp config of 3 or more adds 5, skipping the first five entries of the 4-wire
                // list. Example: PGA 1, module 1, preamp 3 gives 1*2+1+5 = 8, the entry 440 uV.
                int preampcfg = (measure.get_PreampConfig(ch) >= 3) ? 5 : 0;
                int gainindex = measure.get_PGAGain(ch) * 2 + measure.get_ModuleGain(ch) + preampcfg;
                gainBox.SelectedIndex = gainindex;
                string gainstring = gainBox.Items[gainindex].ToString();
                gainBox.Text = gainstring;

                // A waveform value outside the four cases leaves the radio buttons as they were.
                switch(measure.get_Waveform(ch))
                {
                    case (int)IVWaveform.kTriangle:
                        rbTriangle.Checked = true;
                        break;
                    case (int)IVWaveform.kInvertedTriangle:
                        rbInvertedTriangle.Checked = true;
                        break;
                    case (int)IVWaveform.kCarrot:
                        rbCarrot.Checked = true;
                        break;
                    case (int)IVWaveform.kInvertedCarrot:
                        rbInvertedCarrot.Checked = true;
                        break;
                }
                // Truncates to one decimal, then formats with the culture's default decimals, so
                // 12.37 becomes 12.3 and shows as 12.30 where two decimals are used. The list
                // selection is found by exact float match against freqlist.
                string s = String.Format("{0:F}",Math.Truncate(measure.get_Frequency(ch) * 10) / 10);
                for(int i = 0; i < cbFreq.Items.Count; i++)
                {
                    float freq = freqlist[i];
                    if(freq == measure.get_Frequency(ch))
                    {
                        cbFreq.SelectedIndex = i;
                        break;
                    }
                }
                cbFreq.Text = s;
            }
        }

		/// <summary>
		/// Takes the channel from the channel radio buttons, not from measure.ChannelSelect.
		/// </summary>
		protected void StartMeasure()
		{
			int ch = 0;
			if(rbSample2Select.Checked)
				ch = 1;

            // Pushes the on-screen frequency and gain into measure in case no change event fired.
            // They are the selected channel's; the other channel keeps its own gain.
            UpdateFrequency();
            UpdateGain(ch);

            RunLoggedMeasure(measure, qdlg);
			// Sizes the progress bar from an estimate: est1, plus est1*3 divided by the frequency,
			// plus a tenth of est1, plus 70. Example: est1 100 at 10 Hz gives 10+70+30 = 110
			// steps; the timer adds one step per tick once no request is pending.
			float est1 = measure[ch];
			float est4 = est1 * 3 / measure.get_Frequency(ch);
			float est = (float)(est1 * .1 + 70 + est4); //node wait measurements
			measureProgress.Maximum = (int)est;
			// Starts the polling that re-enables the button, flips its text and detects the end of
			// the run.
			stopCheckTimer.Enabled = true;
            ACTApplication.Instance().actConsoleDlg.StartProgressBar(est);
        }

		protected void StopMeasure()
		{
			measure.StopMeasure();
		}

		protected void SetMeasureMapfilePath(string path, int mask)
		{
		}

		/// <summary>
		/// Sends the exact freqlist value at the combo box's index, not the shown text, to the
		/// channel chosen by the radio buttons. A selection in cbFreq is needed.
		/// </summary>
		protected void UpdateFrequency()
		{
			if(rbSample1Select.Checked)
				measure.set_Frequency(0, freqlist[cbFreq.SelectedIndex]);
			else
				measure.set_Frequency(1, freqlist[cbFreq.SelectedIndex]);
		}

		/// <summary>
		/// Turns the gain list index into preamp config, PGA gain and module gain for ch. In 4-wire
		/// mode, indices 0 to 4 use config 1, and 5 to 10 use config 3 with 5 subtracted. 2-wire
		/// mode uses config 2 and keeps the index as is. The index then splits into PGA = range/2
		/// and module = range%2. Example: 4-wire index 7 gives config 3, range 2, PGA 1, module 0.
		/// The label text is taken before the subtraction.
		/// </summary>
		protected void UpdateGain(int ch)
		{
			int wiresel = cbWiring.SelectedIndex;
			int range = gainBox.SelectedIndex;
            lblGain.Text = measure.RangeToGainStr(range);
			if(wiresel == 0)	//4 wire setup, internal preamp gains only
			{
				if(range >= 0 && range <= 4)
					measure.set_PreampConfig(ch, 1);
				else
				{
					measure.set_PreampConfig(ch, 3);
					range = range-5;
				}
			}
			else	//wiresel == 1, 2 wire setup, external preamp gains only
				measure.set_PreampConfig(ch, 2);

			measure.set_PGAGain(ch, range/2);
            measure.set_ModuleGain(ch, range % 2);
		}

		/// <summary>
		/// Fills cbFreq with each permitted frequency truncated to one decimal, keeps the raw
		/// values in freqlist, and shows the first one.
		/// </summary>
		protected void GetFreqRange()
		{
			int ch = 0;
			if(rbSample2Select.Checked)
				ch = 1;
			ACTApplication app = ACTApplication.Instance();
			cbFreq.Items.Clear();

			int len = 0;
			int max = 0;
			for(int i = 0; i < app.ACTHW.get_PermittedIVFrequencies(ch).Length; i++)
			{
				float val = app.ACTHW.get_PermittedIVFrequencies(ch)[i];
				freqlist.Add(val);
				float val2 = (float)(Math.Truncate(val * 10) / 10);
				string s = val2.ToString();
				if(s.Length > len)
					len = s.Length;
				cbFreq.Items.Add(s);
			}
			float val3 = app.ACTHW.get_PermittedIVFrequencies(ch)[0];
			float val4 = (float)(Math.Truncate(val3 * 10) / 10);
			string smax = val4.ToString();
			cbFreq.Text = smax;
			// The drop-down gets about 10 pixels per character of the longest string plus 4, and
			// is never narrower than the box. Example: 6 characters gives 64, wider than 53, so 64
			// is used.
			int n = len * 10 + 4;
			System.Drawing.Size size = cbFreq.Size;
			int w = size.Width;
			if(n < w)
				max=w;
			else
				max = n;
			cbFreq.DropDownWidth = max;
		}

		protected void SetWaveform(int wf)
		{
            // Writes to measure.ChannelSelect, the channel last bound, rather than reading the
            // radio buttons.
            measure.set_Waveform(measure.ChannelSelect, wf);
		}

		private void DisposeComponents()
		{
			if(components != null) 
			{
				components.Dispose();
			}
		}

        #region Windows Form Designer generated code
        private System.Windows.Forms.GroupBox gbUnnamed;
		private System.Windows.Forms.Label ampUnits;
		private System.Windows.Forms.TextBox tbACPeak;
		private System.Windows.Forms.ComboBox cbFreq;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label _ACPeakLabel;
		private System.Windows.Forms.GroupBox gbEnable;
		private System.Windows.Forms.Label moduleGainLabel;
		private System.Windows.Forms.ComboBox gainBox;
		private System.Windows.Forms.Label pgaGainLabel;
		private System.Windows.Forms.Label gainLabel;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.GroupBox groupBox3;
		private System.Windows.Forms.RadioButton rbSample2Select;
		private System.Windows.Forms.RadioButton rbSample1Select;
		private System.Windows.Forms.GroupBox gbWaveform;
		private System.Windows.Forms.Button helpButton;
		private System.Windows.Forms.Button closeButton;
		private System.Windows.Forms.Button okButton;
		private System.Windows.Forms.CheckBox cbAutoRange;
		private System.Windows.Forms.Label label17;
		private System.Windows.Forms.TextBox tbSweepCount;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.ComboBox cbWiring;
		private System.Windows.Forms.Button dataLoggingButton;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// The gain list order set here must match the index arithmetic in UpdateGain and
		/// BindChannel; SelectedIndexChanged replaces the list whenever the wiring changes.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(IVDialog));
            this.gbUnnamed = new System.Windows.Forms.GroupBox();
            this.cbDriveFeedback = new System.Windows.Forms.CheckBox();
            this.label2 = new System.Windows.Forms.Label();
            this.ampUnits = new System.Windows.Forms.Label();
            this.tbACPeak = new System.Windows.Forms.TextBox();
            this.cbFreq = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this._ACPeakLabel = new System.Windows.Forms.Label();
            this.gbEnable = new System.Windows.Forms.GroupBox();
            this.lblGain = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.cbAutoRange = new System.Windows.Forms.CheckBox();
            this.label4 = new System.Windows.Forms.Label();
            this.cbWiring = new System.Windows.Forms.ComboBox();
            this.moduleGainLabel = new System.Windows.Forms.Label();
            this.gainBox = new System.Windows.Forms.ComboBox();
            this.pgaGainLabel = new System.Windows.Forms.Label();
            this.gainLabel = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.measureProgress = new System.Windows.Forms.ProgressBar();
            this.cbAutoSave = new System.Windows.Forms.CheckBox();
            this.dataLoggingButton = new System.Windows.Forms.Button();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.rbSample2Select = new System.Windows.Forms.RadioButton();
            this.rbSample1Select = new System.Windows.Forms.RadioButton();
            this.gbWaveform = new System.Windows.Forms.GroupBox();
            this.pictureBox4 = new System.Windows.Forms.PictureBox();
            this.pictureBox3 = new System.Windows.Forms.PictureBox();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.rbInvertedTriangle = new System.Windows.Forms.RadioButton();
            this.rbInvertedCarrot = new System.Windows.Forms.RadioButton();
            this.rbCarrot = new System.Windows.Forms.RadioButton();
            this.rbTriangle = new System.Windows.Forms.RadioButton();
            this.label17 = new System.Windows.Forms.Label();
            this.tbSweepCount = new System.Windows.Forms.TextBox();
            this.helpButton = new System.Windows.Forms.Button();
            this.closeButton = new System.Windows.Forms.Button();
            this.okButton = new System.Windows.Forms.Button();
            this.stopCheckTimer = new System.Windows.Forms.Timer(this.components);
            this.gbUnnamed.SuspendLayout();
            this.gbEnable.SuspendLayout();
            this.panel1.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.gbWaveform.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // gbUnnamed
            // 
            this.gbUnnamed.Controls.Add(this.cbDriveFeedback);
            this.gbUnnamed.Controls.Add(this.label2);
            this.gbUnnamed.Controls.Add(this.ampUnits);
            this.gbUnnamed.Controls.Add(this.tbACPeak);
            this.gbUnnamed.Controls.Add(this.cbFreq);
            this.gbUnnamed.Controls.Add(this.label1);
            this.gbUnnamed.Controls.Add(this._ACPeakLabel);
            this.gbUnnamed.Location = new System.Drawing.Point(2, 49);
            this.gbUnnamed.Name = "gbUnnamed";
            this.gbUnnamed.Size = new System.Drawing.Size(189, 94);
            this.gbUnnamed.TabIndex = 53;
            this.gbUnnamed.TabStop = false;
            this.gbUnnamed.Text = "Excitation";
            // 
            // cbDriveFeedback
            // 
            this.cbDriveFeedback.AutoSize = true;
            this.cbDriveFeedback.Location = new System.Drawing.Point(22, 71);
            this.cbDriveFeedback.Name = "cbDriveFeedback";
            this.cbDriveFeedback.Size = new System.Drawing.Size(140, 17);
            this.cbDriveFeedback.TabIndex = 38;
            this.cbDriveFeedback.Text = "Disable Drive Feedback";
            this.cbDriveFeedback.UseVisualStyleBackColor = true;
            this.cbDriveFeedback.CheckedChanged += new System.EventHandler(this.cbDriveFeedback_CheckedChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(155, 21);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(20, 13);
            this.label2.TabIndex = 37;
            this.label2.Text = "Hz";
            // 
            // ampUnits
            // 
            this.ampUnits.AutoSize = true;
            this.ampUnits.Location = new System.Drawing.Point(153, 47);
            this.ampUnits.Name = "ampUnits";
            this.ampUnits.Size = new System.Drawing.Size(22, 13);
            this.ampUnits.TabIndex = 34;
            this.ampUnits.Text = "mA";
            // 
            // tbACPeak
            // 
            this.tbACPeak.Location = new System.Drawing.Point(96, 44);
            this.tbACPeak.Name = "tbACPeak";
            this.tbACPeak.Size = new System.Drawing.Size(53, 20);
            this.tbACPeak.TabIndex = 27;
            this.tbACPeak.Text = "100";
            this.tbACPeak.Validating += new System.ComponentModel.CancelEventHandler(this.tbACPeak_Validating);
            // 
            // cbFreq
            // 
            this.cbFreq.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbFreq.FormattingEnabled = true;
            this.cbFreq.Items.AddRange(new object[] {
            "10",
            "20",
            "30",
            "40",
            "50"});
            this.cbFreq.Location = new System.Drawing.Point(96, 18);
            this.cbFreq.Margin = new System.Windows.Forms.Padding(3, 1, 3, 1);
            this.cbFreq.Name = "cbFreq";
            this.cbFreq.Size = new System.Drawing.Size(53, 21);
            this.cbFreq.TabIndex = 10;
            this.cbFreq.SelectedIndexChanged += new System.EventHandler(this.cbFreq_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(26, 21);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(67, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Sweep Freq.";
            // 
            // _ACPeakLabel
            // 
            this._ACPeakLabel.AutoSize = true;
            this._ACPeakLabel.Location = new System.Drawing.Point(32, 47);
            this._ACPeakLabel.Name = "_ACPeakLabel";
            this._ACPeakLabel.Size = new System.Drawing.Size(51, 13);
            this._ACPeakLabel.TabIndex = 4;
            this._ACPeakLabel.Text = "Maximum";
            // 
            // gbEnable
            // 
            this.gbEnable.Controls.Add(this.lblGain);
            this.gbEnable.Controls.Add(this.label5);
            this.gbEnable.Controls.Add(this.cbAutoRange);
            this.gbEnable.Controls.Add(this.label4);
            this.gbEnable.Controls.Add(this.cbWiring);
            this.gbEnable.Controls.Add(this.moduleGainLabel);
            this.gbEnable.Controls.Add(this.gainBox);
            this.gbEnable.Controls.Add(this.pgaGainLabel);
            this.gbEnable.Controls.Add(this.gainLabel);
            this.gbEnable.Location = new System.Drawing.Point(2, 146);
            this.gbEnable.Name = "gbEnable";
            this.gbEnable.Size = new System.Drawing.Size(386, 52);
            this.gbEnable.TabIndex = 52;
            this.gbEnable.TabStop = false;
            this.gbEnable.Text = "Preamp";
            // 
            // lblGain
            // 
            this.lblGain.AutoSize = true;
            this.lblGain.Location = new System.Drawing.Point(120, 24);
            this.lblGain.Name = "lblGain";
            this.lblGain.Size = new System.Drawing.Size(18, 13);
            this.lblGain.TabIndex = 43;
            this.lblGain.Text = "x1";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(161, 31);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(40, 13);
            this.label5.TabIndex = 42;
            this.label5.Text = " Wiring";
            // 
            // cbAutoRange
            // 
            this.cbAutoRange.AutoSize = true;
            this.cbAutoRange.Location = new System.Drawing.Point(288, 22);
            this.cbAutoRange.Name = "cbAutoRange";
            this.cbAutoRange.Size = new System.Drawing.Size(75, 17);
            this.cbAutoRange.TabIndex = 9;
            this.cbAutoRange.Text = "Autorange";
            this.cbAutoRange.UseVisualStyleBackColor = true;
            this.cbAutoRange.Visible = false;
            this.cbAutoRange.CheckedChanged += new System.EventHandler(this.cbAutoRange_CheckedChanged);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(163, 17);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(42, 13);
            this.label4.TabIndex = 41;
            this.label4.Text = "Sample";
            // 
            // cbWiring
            // 
            this.cbWiring.AccessibleRole = System.Windows.Forms.AccessibleRole.None;
            this.cbWiring.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbWiring.FormattingEnabled = true;
            this.cbWiring.Items.AddRange(new object[] {
            "4-wire",
            "2-wire"});
            this.cbWiring.Location = new System.Drawing.Point(211, 20);
            this.cbWiring.Name = "cbWiring";
            this.cbWiring.Size = new System.Drawing.Size(63, 21);
            this.cbWiring.TabIndex = 40;
            this.cbWiring.SelectedIndexChanged += new System.EventHandler(this.cb1Wiring_SelectedIndexChanged);
            // 
            // moduleGainLabel
            // 
            this.moduleGainLabel.AutoSize = true;
            this.moduleGainLabel.Location = new System.Drawing.Point(142, 57);
            this.moduleGainLabel.Name = "moduleGainLabel";
            this.moduleGainLabel.Size = new System.Drawing.Size(0, 13);
            this.moduleGainLabel.TabIndex = 17;
            // 
            // gainBox
            // 
            this.gainBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.gainBox.FormattingEnabled = true;
            this.gainBox.Items.AddRange(new object[] {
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
            "44 uV"});
            this.gainBox.Location = new System.Drawing.Point(51, 20);
            this.gainBox.Name = "gainBox";
            this.gainBox.Size = new System.Drawing.Size(63, 21);
            this.gainBox.TabIndex = 15;
            this.gainBox.SelectedIndexChanged += new System.EventHandler(this.gainBox_SelectedIndexChanged);
            // 
            // pgaGainLabel
            // 
            this.pgaGainLabel.AutoSize = true;
            this.pgaGainLabel.Location = new System.Drawing.Point(142, 32);
            this.pgaGainLabel.Name = "pgaGainLabel";
            this.pgaGainLabel.Size = new System.Drawing.Size(0, 13);
            this.pgaGainLabel.TabIndex = 16;
            // 
            // gainLabel
            // 
            this.gainLabel.AutoSize = true;
            this.gainLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gainLabel.Location = new System.Drawing.Point(18, 24);
            this.gainLabel.Name = "gainLabel";
            this.gainLabel.Size = new System.Drawing.Size(29, 13);
            this.gainLabel.TabIndex = 19;
            this.gainLabel.Text = "Gain";
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.SystemColors.Control;
            this.panel1.Controls.Add(this.measureProgress);
            this.panel1.Controls.Add(this.cbAutoSave);
            this.panel1.Controls.Add(this.dataLoggingButton);
            this.panel1.Controls.Add(this.groupBox3);
            this.panel1.Controls.Add(this.gbWaveform);
            this.panel1.Controls.Add(this.helpButton);
            this.panel1.Controls.Add(this.closeButton);
            this.panel1.Controls.Add(this.okButton);
            this.panel1.Controls.Add(this.gbEnable);
            this.panel1.Controls.Add(this.gbUnnamed);
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(392, 244);
            this.panel1.TabIndex = 1;
            // 
            // measureProgress
            // 
            this.measureProgress.Location = new System.Drawing.Point(3, 229);
            this.measureProgress.Name = "measureProgress";
            this.measureProgress.Size = new System.Drawing.Size(385, 13);
            this.measureProgress.TabIndex = 64;
            // 
            // cbAutoSave
            // 
            this.cbAutoSave.AutoSize = true;
            this.cbAutoSave.Checked = true;
            this.cbAutoSave.CheckState = System.Windows.Forms.CheckState.Checked;
            this.cbAutoSave.Location = new System.Drawing.Point(107, 208);
            this.cbAutoSave.Name = "cbAutoSave";
            this.cbAutoSave.Size = new System.Drawing.Size(76, 17);
            this.cbAutoSave.TabIndex = 63;
            this.cbAutoSave.Text = "Auto Save";
            this.cbAutoSave.UseVisualStyleBackColor = true;
            this.cbAutoSave.Visible = false;
            // 
            // dataLoggingButton
            // 
            this.dataLoggingButton.Location = new System.Drawing.Point(2, 202);
            this.dataLoggingButton.Name = "dataLoggingButton";
            this.dataLoggingButton.Size = new System.Drawing.Size(81, 23);
            this.dataLoggingButton.TabIndex = 62;
            this.dataLoggingButton.Text = "Data Logging";
            this.dataLoggingButton.UseVisualStyleBackColor = true;
            this.dataLoggingButton.Click += new System.EventHandler(this.dataLoggingButton_Click);
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.rbSample2Select);
            this.groupBox3.Controls.Add(this.rbSample1Select);
            this.groupBox3.Location = new System.Drawing.Point(2, 3);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(189, 40);
            this.groupBox3.TabIndex = 61;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Select";
            // 
            // rbSample2Select
            // 
            this.rbSample2Select.AutoSize = true;
            this.rbSample2Select.Location = new System.Drawing.Point(102, 17);
            this.rbSample2Select.Name = "rbSample2Select";
            this.rbSample2Select.Size = new System.Drawing.Size(69, 17);
            this.rbSample2Select.TabIndex = 1;
            this.rbSample2Select.Text = "Channel 2";
            this.rbSample2Select.UseVisualStyleBackColor = true;
            this.rbSample2Select.CheckedChanged += new System.EventHandler(this.rbSample2Select_CheckedChanged);
            // 
            // rbSample1Select
            // 
            this.rbSample1Select.AutoSize = true;
            this.rbSample1Select.Checked = true;
            this.rbSample1Select.Location = new System.Drawing.Point(22, 17);
            this.rbSample1Select.Name = "rbSample1Select";
            this.rbSample1Select.Size = new System.Drawing.Size(69, 17);
            this.rbSample1Select.TabIndex = 0;
            this.rbSample1Select.TabStop = true;
            this.rbSample1Select.Text = "Channel 1";
            this.rbSample1Select.UseVisualStyleBackColor = true;
            this.rbSample1Select.CheckedChanged += new System.EventHandler(this.rbSample1Select_CheckedChanged);
            // 
            // gbWaveform
            // 
            this.gbWaveform.Controls.Add(this.pictureBox4);
            this.gbWaveform.Controls.Add(this.pictureBox3);
            this.gbWaveform.Controls.Add(this.pictureBox2);
            this.gbWaveform.Controls.Add(this.pictureBox1);
            this.gbWaveform.Controls.Add(this.rbInvertedTriangle);
            this.gbWaveform.Controls.Add(this.rbInvertedCarrot);
            this.gbWaveform.Controls.Add(this.rbCarrot);
            this.gbWaveform.Controls.Add(this.rbTriangle);
            this.gbWaveform.Controls.Add(this.label17);
            this.gbWaveform.Controls.Add(this.tbSweepCount);
            this.gbWaveform.Location = new System.Drawing.Point(199, 3);
            this.gbWaveform.Name = "gbWaveform";
            this.gbWaveform.Size = new System.Drawing.Size(189, 140);
            this.gbWaveform.TabIndex = 60;
            this.gbWaveform.TabStop = false;
            this.gbWaveform.Text = "Waveform Select";
            // 
            // pictureBox4
            // 
            this.pictureBox4.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox4.BackgroundImage")));
            this.pictureBox4.InitialImage = ((System.Drawing.Image)(resources.GetObject("pictureBox4.InitialImage")));
            this.pictureBox4.Location = new System.Drawing.Point(124, 75);
            this.pictureBox4.Name = "pictureBox4";
            this.pictureBox4.Size = new System.Drawing.Size(23, 12);
            this.pictureBox4.TabIndex = 32;
            this.pictureBox4.TabStop = false;
            // 
            // pictureBox3
            // 
            this.pictureBox3.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox3.BackgroundImage")));
            this.pictureBox3.InitialImage = ((System.Drawing.Image)(resources.GetObject("pictureBox3.InitialImage")));
            this.pictureBox3.Location = new System.Drawing.Point(44, 75);
            this.pictureBox3.Name = "pictureBox3";
            this.pictureBox3.Size = new System.Drawing.Size(23, 12);
            this.pictureBox3.TabIndex = 31;
            this.pictureBox3.TabStop = false;
            // 
            // pictureBox2
            // 
            this.pictureBox2.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox2.BackgroundImage")));
            this.pictureBox2.ErrorImage = ((System.Drawing.Image)(resources.GetObject("pictureBox2.ErrorImage")));
            this.pictureBox2.InitialImage = ((System.Drawing.Image)(resources.GetObject("pictureBox2.InitialImage")));
            this.pictureBox2.Location = new System.Drawing.Point(124, 30);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(42, 23);
            this.pictureBox2.TabIndex = 30;
            this.pictureBox2.TabStop = false;
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.BackgroundImage")));
            this.pictureBox1.InitialImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.InitialImage")));
            this.pictureBox1.Location = new System.Drawing.Point(43, 30);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(43, 23);
            this.pictureBox1.TabIndex = 29;
            this.pictureBox1.TabStop = false;
            // 
            // rbInvertedTriangle
            // 
            this.rbInvertedTriangle.AutoSize = true;
            this.rbInvertedTriangle.Location = new System.Drawing.Point(104, 36);
            this.rbInvertedTriangle.Name = "rbInvertedTriangle";
            this.rbInvertedTriangle.Size = new System.Drawing.Size(14, 13);
            this.rbInvertedTriangle.TabIndex = 28;
            this.rbInvertedTriangle.TabStop = true;
            this.rbInvertedTriangle.UseVisualStyleBackColor = true;
            this.rbInvertedTriangle.CheckedChanged += new System.EventHandler(this.rbInvertedTriangle_CheckedChanged);
            // 
            // rbInvertedCarrot
            // 
            this.rbInvertedCarrot.AutoSize = true;
            this.rbInvertedCarrot.Location = new System.Drawing.Point(104, 75);
            this.rbInvertedCarrot.Name = "rbInvertedCarrot";
            this.rbInvertedCarrot.Size = new System.Drawing.Size(14, 13);
            this.rbInvertedCarrot.TabIndex = 27;
            this.rbInvertedCarrot.TabStop = true;
            this.rbInvertedCarrot.UseVisualStyleBackColor = true;
            this.rbInvertedCarrot.CheckedChanged += new System.EventHandler(this.rbInvertedCarrot_CheckedChanged);
            // 
            // rbCarrot
            // 
            this.rbCarrot.AutoSize = true;
            this.rbCarrot.Location = new System.Drawing.Point(23, 75);
            this.rbCarrot.Name = "rbCarrot";
            this.rbCarrot.Size = new System.Drawing.Size(14, 13);
            this.rbCarrot.TabIndex = 26;
            this.rbCarrot.TabStop = true;
            this.rbCarrot.UseVisualStyleBackColor = true;
            this.rbCarrot.CheckedChanged += new System.EventHandler(this.rbCarrot_CheckedChanged);
            // 
            // rbTriangle
            // 
            this.rbTriangle.AutoSize = true;
            this.rbTriangle.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.rbTriangle.Location = new System.Drawing.Point(23, 36);
            this.rbTriangle.Name = "rbTriangle";
            this.rbTriangle.Size = new System.Drawing.Size(14, 13);
            this.rbTriangle.TabIndex = 25;
            this.rbTriangle.TabStop = true;
            this.rbTriangle.UseVisualStyleBackColor = true;
            this.rbTriangle.CheckedChanged += new System.EventHandler(this.rbTriangle_CheckedChanged);
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(6, 111);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(112, 13);
            this.label17.TabIndex = 21;
            this.label17.Text = "IV Sweeps to average";
            // 
            // tbSweepCount
            // 
            this.tbSweepCount.Location = new System.Drawing.Point(123, 108);
            this.tbSweepCount.Name = "tbSweepCount";
            this.tbSweepCount.Size = new System.Drawing.Size(39, 20);
            this.tbSweepCount.TabIndex = 24;
            this.tbSweepCount.Text = "1";
            this.tbSweepCount.Validating += new System.ComponentModel.CancelEventHandler(this.tbSweepCount_Validating);
            // 
            // helpButton
            // 
            this.helpButton.Location = new System.Drawing.Point(346, 202);
            this.helpButton.Name = "helpButton";
            this.helpButton.Size = new System.Drawing.Size(42, 23);
            this.helpButton.TabIndex = 59;
            this.helpButton.Text = "Help";
            this.helpButton.UseVisualStyleBackColor = true;
            this.helpButton.Click += new System.EventHandler(this.helpButton_Click);
            // 
            // closeButton
            // 
            this.closeButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.closeButton.Location = new System.Drawing.Point(285, 202);
            this.closeButton.Name = "closeButton";
            this.closeButton.Size = new System.Drawing.Size(51, 23);
            this.closeButton.TabIndex = 58;
            this.closeButton.Text = "Close";
            this.closeButton.UseVisualStyleBackColor = true;
            this.closeButton.Click += new System.EventHandler(this.closeButton_Click);
            // 
            // okButton
            // 
            this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okButton.Location = new System.Drawing.Point(218, 202);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(61, 23);
            this.okButton.TabIndex = 57;
            this.okButton.Text = "Measure";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new System.EventHandler(this.measureButton_Click);
            // 
            // stopCheckTimer
            // 
            this.stopCheckTimer.Interval = 500;
            this.stopCheckTimer.Tick += new System.EventHandler(this.stopCheckTimer_Tick);
            // 
            // IVDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(390, 245);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "IVDialog";
            this.Text = "IV Measurement";
            this.TopMost = true;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.IVDialog_FormClosing);
            this.gbUnnamed.ResumeLayout(false);
            this.gbUnnamed.PerformLayout();
            this.gbEnable.ResumeLayout(false);
            this.gbEnable.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.gbWaveform.ResumeLayout(false);
            this.gbWaveform.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);

        }
        #endregion

        #region Event handlers
        private void measureButton_Click(object sender, System.EventArgs e)
		{
            // The button stays disabled until stopCheckTimer_Tick sees no pending request. That
            // tick also flips the text between Measure and Stop, so a later click reaches
            // StopMeasure.
            okButton.Enabled = false;
            if(okButton.Text == "Measure")
            {
                if (OkToRunMeasure() == true)
                {
                    ACTApplication app = ACTApplication.Instance();
                    // Data records go to the console while measuring; the timer removes this
                    // handler when the run ends or stops.
                    app.grabber.trecHandler += app.actConsoleDlg.DataCallback;
                    measuring = true;
                    StartMeasure();
                }
                else
                    okButton.Enabled = true;
            }
            else
            {
                StopMeasure();
            }
		}

		private void closeButton_Click(object sender, System.EventArgs e)
		{
			// The form is hidden rather than closed, so it and its bindings stay alive, and the
			// console's measurement selection is restored.
			if(measuring)
				MessageBox.Show("Dialog may not be closed while a measurement is running.");
			else
			{
				Visible = false;
				ACTApplication.Instance().actConsoleDlg.RestoreMeasurementSelect();
			}
		}

		private void helpButton_Click(object sender, System.EventArgs e)
		{
			Help.ShowHelp(this,ETOOptionInterface.baseDirectory + @"\MultiVu\qm10 Electrical Transport Option Manual.chm",HelpNavigator.KeywordIndex, "Current-Voltage Curves");
		}

		private void dataLoggingButton_Click(object sender, System.EventArgs e)
		{
            // The chosen path and mask are passed on only when the user confirms the dialog.
            if(qdlg.ShowDialog() == DialogResult.OK)
                SetMeasureMapfilePath(qdlg.MapFilePath, qdlg.DataMask);
		}

		private void cb1Wiring_SelectedIndexChanged(object sender, System.EventArgs e) 
		{
			SelectedIndexChanged();
		}

		private void rbSample1Select_CheckedChanged(object sender, System.EventArgs e)
		{
			// CheckedChanged also fires for the button being cleared, so only the newly checked
			// one rebinds. stopUpdates is raised around BindChannel only; the label refresh after
			// it still runs.
			if(rbSample1Select.Checked)
			{
				stopUpdates = true;
				BindChannel(0);
				stopUpdates = false;
				lblGain.Text = measure.RangeToGainStr(gainBox.SelectedIndex);
				lblGain.Visible = (cbAutoRange.Checked == false);
			}
		}

		private void rbSample2Select_CheckedChanged(object sender, System.EventArgs e)
		{
			if(rbSample2Select.Checked)
			{
				stopUpdates = true;
				BindChannel(1);
				stopUpdates = false;
				lblGain.Text = measure.RangeToGainStr(gainBox.SelectedIndex);
				lblGain.Visible = (cbAutoRange.Checked == false);
			}
		}

		private void cbFreq_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// Skipped while BindChannel is showing a stored channel, so the shown value is not
			// written back.
			if(!stopUpdates)
				UpdateFrequency();
		}

		private void gainBox_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			if(stopUpdates)
				return;
			// The channel comes from the radio buttons, matching UpdateFrequency.
			if(rbSample1Select.Checked)
				UpdateGain(0);
			else
				UpdateGain(1);
		}

		private void IVDialog_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			// ETOBaseForm has cancelled the close unless the option made the form closable on
			// shutdown, where it closes. Otherwise it is only hidden, which keeps bindings and
			// settings alive between uses.
			if(!e.Cancel)
				return;
			if(measuring)
				MessageBox.Show("Dialog may not be closed while measurement is running.");
			else
			{
				Visible = false;
				ACTApplication.Instance().actConsoleDlg.RestoreMeasurementSelect();
			}
		}

		/// <summary>
		/// Runs every 500 ms while enabled. When IsSeqMeasureRunning returns true, the handler is
		/// removed, the bar and button reset and the timer stops. Once no request is pending, a
		/// still-disabled button gets its text flipped and is re-enabled, the bar advances by one,
		/// and a stopped command triggers the same reset.
		/// </summary>
		private void stopCheckTimer_Tick(object sender, System.EventArgs e)
		{
			ACTApplication app = ACTApplication.Instance();
			if(measure.IsSeqMeasureRunning())
			{
                app.grabber.trecHandler -= app.actConsoleDlg.DataCallback;
                measureProgress.Value = 0;
				okButton.Text = "Measure";
				measuring = false;
				stopCheckTimer.Enabled = false;
			}
			if(!MeasureBase.measureRequestPending)
			{
				if(!okButton.Enabled)
				{
					if(okButton.Text == "Measure")
						okButton.Text = "Stop";
					else
						okButton.Text = "Measure";
					okButton.Enabled = true;
				}
				measureProgress.Increment(1);
                measureProgress.Text = measureProgress.Value + "% Completed";
                MeasureBase mbase = measure.command as MeasureBase;
                if(mbase.measureStopped)
				{
                    app.grabber.trecHandler -= app.actConsoleDlg.DataCallback;
                    measureProgress.Value = 0;
					okButton.Text = "Measure";
					measuring = false;
					stopCheckTimer.Enabled = false;
				}
			}
		}

		/// <summary>
		/// The four waveform handlers run on both check and uncheck, and test neither Checked nor
		/// stopUpdates.
		/// </summary>
		private void rbTriangle_CheckedChanged(object sender, System.EventArgs e)
		{
			SetWaveform((int)IVWaveform.kTriangle);	
		}

		private void rbInvertedTriangle_CheckedChanged(object sender, System.EventArgs e)
		{
			SetWaveform((int)IVWaveform.kInvertedTriangle);
		}

		private void rbCarrot_CheckedChanged(object sender, System.EventArgs e)
		{
			SetWaveform((int)IVWaveform.kCarrot);
		}

		private void rbInvertedCarrot_CheckedChanged(object sender, System.EventArgs e)
		{
			SetWaveform((int)IVWaveform.kInvertedCarrot);
		}

		private void tbACPeak_Validating(object sender, CancelEventArgs e)
		{
			// Text failing IsPositive is replaced by the lower bound for the current wiring.
			if(!Validation.IsPositive(((TextBox)sender).Text))
			{
				((TextBox)sender).Text = (cbWiring.SelectedIndex == 0) ? "0.00001" : "0.01";
				MessageBox.Show("AC Peak must be a non-negative value.");
			}
			else
			{
                // 4-wire allows 0.00001 to 100 in the shown mA units, and 2-wire allows 0.01 to 10
                // V. Out-of-range values snap to the nearer bound, so 150 in 4-wire becomes 100.
                // e.Cancel is never set, so focus always moves on.
                if(cbWiring.SelectedIndex == 0)
                {
                    double val = double.Parse(((TextBox)sender).Text);
                    if(val < .00001 || val > 100)
                    {
                        MessageBox.Show("AC Amplitude must be between 10 nA and 100 mA");
                        if(val < .00001)
                            ((TextBox)sender).Text = "0.00001";
                        else
                            ((TextBox)sender).Text = "100";
                    }
                }
                else
                {
                    double val = double.Parse(((TextBox)sender).Text);
                    if(val < .01 || val > 10)
                    {
                        MessageBox.Show("AC Amplitude must be between 10 mV and 10 V.");
                        if (val < .01)
                            ((TextBox)sender).Text = "0.01";
                        else
                            ((TextBox)sender).Text = "10";
                    }
                }
            }
		}

		private void tbSweepCount_Validating(object sender, CancelEventArgs e)
		{
			// Text failing IsGTZInt is reset to 1, and focus is not held.
			if(!Validation.IsGTZInt(((TextBox)sender).Text))
			{
				((TextBox)sender).Text = "1";
				MessageBox.Show("Sweep count must be an integer value greater than zero.");
			}
		}

		private void cbAutoRange_CheckedChanged(object sender, System.EventArgs e)
		{
			// With autorange on, the gain box is disabled and its SelectedIndex follows the bound
			// channel's present range through an async binding. Turning autorange off drops that
			// binding.
			gainBox.Enabled = (cbAutoRange.Checked == false);
			lblGain.Visible = (cbAutoRange.Checked == false);
			if(gainBox.Enabled)
				gainBox.DataBindings.Clear();
			else
			{
				string channel;
				if(measure.ChannelSelect == 0)
					channel = "PresentRangeSettingCh1";
				else
                    channel = "PresentRangeSettingCh2";
                gainBox.DataBindings.Add(BindingHelpers.AsyncBindingHelper.GetBinding(gainBox, "SelectedIndex", measure, channel));
			}

		}

		private void cbDriveFeedback_CheckedChanged(object sender, System.EventArgs e)
		{

		}

		private void SelectedIndexChanged()
		{
			if(cbWiring.SelectedIndex==0)
			{
				// Clearing the items resets the selection. Setting index 0 afterwards raises the
				// gain event, so measure gets range 0 for the new list (unless stopUpdates is set,
				// while a channel's stored wiring is shown).
				gainBox.Items.Clear();
				gainBox.Items.AddRange(new object[]{"4 V","1.3 V","0.4 V",
							"130 mV","40 mV","13 mV","4.4 mV","1.3 mV","440 uV",
							"130 uV","44 uV"});
				gainBox.Text = "4 V";
				gainBox.SelectedIndex = 0;
				ampUnits.Text = "mA";
                if(!stopUpdates)
                {
                    if(measure.ChannelSelect == 0)
                        measure.set_DisableDriveFeedback(0, false);
                    else
                        measure.set_DisableDriveFeedback(1, false);
                }
                cbDriveFeedback.Enabled = true;
			}
			else
			{
				gainBox.Items.Clear();
				gainBox.Items.AddRange(new object[] {"400 nA","130 nA","40 nA","13 nA","4 nA","1.3 nA"});
				gainBox.Text = "400 nA";
				gainBox.SelectedIndex = 0;

				// 2-wire caps the amplitude at 10, on screen and in measure, unless a stored
				// channel is being shown.
				if(!stopUpdates && double.Parse(tbACPeak.Text) > 10)
				{
					tbACPeak.Text="10";
					measure.set_Amplitude(measure.ChannelSelect, 10);
				}
				ampUnits.Text = "V";
                // 4-wire clears the drive feedback disable flag for the bound channel, and 2-wire
                // sets it and greys out the check box.
                if(!stopUpdates)
                {
                    if(measure.ChannelSelect == 0)
                        measure.set_DisableDriveFeedback(0, true);
                    else
                        measure.set_DisableDriveFeedback(1, true);
                }
                cbDriveFeedback.Enabled = false;
			}
		}

		#endregion
		/// <summary>
		/// Components are released only when disposing, and base.Dispose still runs if that release
		/// throws.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				try
				{
					DisposeComponents();
				}
				finally
				{
					base.Dispose(true);
				}
			}
			else
			{
				base.Dispose(false);
			}
		}
	}
}
