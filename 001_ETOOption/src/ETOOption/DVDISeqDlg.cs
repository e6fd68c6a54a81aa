/*
 * Edits a dV/dI sequence measurement, held in a DVDIParams object, for one of two sample channels.
 * BindMeasure must run before the dialog is shown. It stores the object, fills the frequency list
 * from the hardware's permitted frequencies, and loads the range list and unit labels that match
 * the channel's wiring. The stopUpdates flag is set in the constructor and cleared when the form
 * is first shown, so selection events raised while controls are being filled do not write to the
 * measure object. After that, frequency and range choices are written to the measure object, while
 * the text boxes are checked by Validating handlers that clamp values and can hold focus.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ETOOption
{
	public partial class DVDISeqDlg : Form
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

		/// <summary>
		/// Set by BindMeasure. Handlers read and write it for the channel chosen by the Sample 1
		/// and Sample 2 radio buttons.
		/// </summary>
		private DVDIParams measure;

		/// <summary>
		/// When true, the next FormClosing is cancelled and the flag is reset, so exactly one close
		/// attempt is blocked.
		/// </summary>
		private bool closingCanceled;

		/// <summary>
		/// While true, frequency and range changes are not passed to measure, and a wiring change
		/// does not clamp the amplitude boxes.
		/// </summary>
		private bool stopUpdates;

		private Label lblGain;

		/// <summary>
		/// Holds the exact permitted frequencies, parallel to the cbFreq items, which only show
		/// truncated text. UpdateFrequency indexes it by cbFreq.SelectedIndex.
		/// </summary>
		private List<float> freqlist;

		/// <summary>
		/// The data-log map file dialog opened by the Data Logging button.
		/// </summary>
		protected QmapDlg qdlg;

		private TextBox tbSettlingCycles;

		private Label label2;

		private Label label4;

		private GroupBox groupBox3;

		private QuadrantPicker quadPicker;

		private Label label16;

		private Label label15;

		private Label label14;

		private Label label13;

		private ComboBox preampConfig;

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

		private ComboBox rangeBox;

		private ComboBox cbFreq;

		private Label label1;

		private Label _ACPeakLabel;

		private Label rangeLabel;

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

		private RadioButton radioButton4;

		private RadioButton radioButton3;

		private Label label5;

		private Label label6;

		private ComboBox cbWiring;

		private Button DataLog;

		private System.ComponentModel.Container components;

		public DVDISeqDlg()
		{
			// If any step below throws, the finally block disposes the partly built form before
			// the exception leaves the constructor.
			bool constructed = false;
			try
			{
				this.InitializeComponent();
				this.freqlist = new List<float>();
				// The quadrant picker is created here rather than in InitializeComponent and
				// placed by hand inside the DC Sweep group box.
				this.quadPicker = new QuadrantPicker();
				this.quadPicker.Location = new Point(60, 24);
				this.quadPicker.Name = "quadPicker";
				this.quadPicker.Size = new Size(131, 57);
				this.quadPicker.TabIndex = 5;
				this.groupBox3.Controls.Add(this.quadPicker);
				this.stopUpdates = true;
				this.closingCanceled = false;
				this.qdlg = new QmapDlg();
				// A default path only; BindMeasure replaces it with the measure's own map file.
				this.qdlg.MapFilePath = ACTApplication.Instance().DefaultMapfilePath;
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
		/// Returns false and binds nothing when rMeasure is not a DVDIParams. GetFreqRange runs
		/// first in either case, using whichever sample radio button is checked at that moment.
		/// </summary>
		public bool BindMeasure(CommandParamsBase rMeasure)
		{
			bool result = false;
			this.measure = (rMeasure as DVDIParams);
			this.GetFreqRange();
			if (this.measure != null)
			{
				result = true;
				// This binding ties Sample 2's Checked state to ChannelSelect and updates it as
				// soon as the button changes. The lines after it then check the radio button that
				// matches the stored channel.
				this.rbSample2Select.DataBindings.Add("Checked", this.measure, "ChannelSelect", false, DataSourceUpdateMode.OnPropertyChanged);
				if (this.measure.ChannelSelect == 0)
				{
					this.rbSample1Select.Checked = true;
				}
				else
				{
					this.rbSample2Select.Checked = true;
				}
				this.qdlg.MapFilePath = this.measure.MapFile;
				this.qdlg.DataMask = this.measure.DataMask;
				this.quadPicker.SetQuadrants(this.measure.get_QuadrantStart(this.measure.ChannelSelect), this.measure.get_QuadrantEnd(this.measure.ChannelSelect));
				// Wiring 0 (4-wire) offers voltage ranges with amplitudes in mA. Any other value
				// offers current ranges with amplitudes in V. This replaces the list set by
				// InitializeComponent.
				if (this.measure.get_WireSetup(this.measure.ChannelSelect) == 0)
				{
					this.gainBox.Items.Clear();
					this.gainBox.Items.AddRange(new object[]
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
					this.dcAmpLabel1.Text = "mA";
					this.dcAmpLabel2.Text = "mA";
					this.ampLabel.Text = "mA";
				}
				else
				{
					this.gainBox.Items.Clear();
					this.gainBox.Items.AddRange(new object[]
					{
						"400 nA",
						"130 nA",
						"40 nA",
						"13 nA",
						"4 nA",
						"1.3 nA"
					});
					this.gainBox.Text = "400 nA";
					this.dcAmpLabel1.Text = "V";
					this.dcAmpLabel2.Text = "V";
					this.ampLabel.Text = "V";
				}
				this.BindChannel(this.measure.ChannelSelect);
			}
			return result;
		}

		private void DisposeComponents()
		{
			if (this.components != null) {
				this.components.Dispose();
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				try
				{
					this.DisposeComponents();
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

		protected void SetMeasureMapfilePath(string path, int mask)
		{
		}

		protected void UpdateFrequency()
		{
			int ch = 0;
			if (this.rbSample2Select.Checked)
			{
				ch = 1;
			}
			// The selected index picks the exact value from freqlist, so cbFreq must have a
			// selection before this runs.
			this.measure.set_Frequency(ch, this.freqlist[this.cbFreq.SelectedIndex]);
			// Minimum averaging time is two periods, each rounded up to 0.01 s. At 30 Hz: 100/30 =
			// 3.33, ceiling 4, /100 = 0.04, ×2 = 0.08 s.
			double minAvgTime = Math.Ceiling(100.0 / this.measure.get_Frequency(ch)) / 100.0 * 2.0;
			// Only a stored averaging time below the minimum is raised, in both the text box and
			// measure; a longer one is kept.
			if (this.measure.get_AveragingTime(ch) < minAvgTime)
			{
				this.tbAvgTime.Text = string.Format("{0:F}", minAvgTime);
				this.measure.set_AveragingTime(ch, (float)minAvgTime);
			}
		}

		protected void UpdateGain(int ch)
		{
			int wireSetup = this.cbWiring.SelectedIndex;
			int selectedIndex = this.gainBox.SelectedIndex;
			// The gain label uses the unshifted list index.
			this.lblGain.Text = this.measure.RangeToGainStr(selectedIndex);
			// The wiring comes from cbWiring as shown, not from the measure. In 4-wire mode,
			// indices 0–4 use preamp config 1, and 5–10 use config 3 with the index shifted down
			// by 5. Other wiring uses config 2.
			if (wireSetup == 0)
			{
				if (selectedIndex >= 0 && selectedIndex <= 4)
				{
					this.measure.set_PreampConfig(ch, 1);
				}
				else
				{
					this.measure.set_PreampConfig(ch, 3);
					selectedIndex -= 5;
				}
			}
			else
			{
				this.measure.set_PreampConfig(ch, 2);
			}
			// The remaining index is split into PGA gain (index/2) and module gain (index%2). For
			// example, index 7 becomes 2 after the shift, which gives PGA gain 1 and module gain
			// 0.
			this.measure.set_PGAGain(ch, selectedIndex / 2);
			this.measure.set_ModuleGain(ch, selectedIndex % 2);
		}

		protected void GetFreqRange()
		{
			int ch = 0;
			if (this.rbSample2Select.Checked)
			{
				ch = 1;
			}
			this.cbFreq.Items.Clear();
			this.freqlist.Clear();
			int maxLength = 0;
			ACTApplication app = ACTApplication.Instance();
			int i = 0;
			// The if guarding a do-while behaves as a plain while loop, so an empty frequency
			// array adds no items.
			if (i < app.ACTHW.get_PermittedDVDIFrequencies(ch).Length)
			{
				do
				{
					float frequency = app.ACTHW.get_PermittedDVDIFrequencies(ch)[i];
					this.freqlist.Add(frequency);
					// Display text is truncated, not rounded, to one decimal: 12.37 Hz shows as
					// "12.3".
					string text = ((float)(Math.Truncate(frequency * 10.0) / 10.0)).ToString();
					if (text.Length > maxLength)
					{
						maxLength = text.Length;
					}
					this.cbFreq.Items.Add(text);
					i++;
				}
				while (i < app.ACTHW.get_PermittedDVDIFrequencies(ch).Length);
			}
			// The box starts on the first permitted frequency.
			float firstFrequency = app.ACTHW.get_PermittedDVDIFrequencies(ch)[0];
			this.cbFreq.Text = ((float)(Math.Truncate(firstFrequency * 10.0) / 10.0)).ToString();
			// Allows about 10 pixels per character of the longest entry plus 4, but never narrower
			// than the box. A 5-character entry gives 54.
			this.cbFreq.DropDownWidth = Math.Max(maxLength * 10 + 4, this.cbFreq.Size.Width);
		}

		/// <summary>
		/// Builds the controls and attaches every selection and Validating handler below; the
		/// measure-dependent lists are refreshed later by BindMeasure.
		/// </summary>
		private void InitializeComponent()
		{
			this.label4 = new Label();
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
			this.preampConfig = new ComboBox();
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
			this.rangeBox = new ComboBox();
			this.rangeLabel = new Label();
			this.tbAvgTime = new TextBox();
			this.averageUnitLabel = new Label();
			this.panel1 = new Panel();
			this.DataLog = new Button();
			this.radioButton4 = new RadioButton();
			this.groupBox4 = new GroupBox();
			this.rbSample1Select = new RadioButton();
			this.rbSample2Select = new RadioButton();
			this.radioButton3 = new RadioButton();
			this.helpButton = new Button();
			this.cancelButton = new Button();
			this.okButton = new Button();
			this.gbUnnamed3 = new GroupBox();
			this.label11 = new Label();
			this.tbSettlingCycles = new TextBox();
			this.label2 = new Label();
			this.groupBox3.SuspendLayout();
			this.gbEnable.SuspendLayout();
			this.gbUnnamed.SuspendLayout();
			this.panel1.SuspendLayout();
			this.groupBox4.SuspendLayout();
			this.gbUnnamed3.SuspendLayout();
			base.SuspendLayout();
			this.label4.AutoSize = true;
			this.label4.Location = new Point(26, 390);
			this.label4.Name = "label4";
			this.label4.Size = new Size(69, 13);
			this.label4.TabIndex = 13;
			this.label4.Text = "Configuration";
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
			this.groupBox3.Location = new Point(222, 11);
			this.groupBox3.Name = "groupBox3";
			this.groupBox3.Size = new Size(201, 228);
			this.groupBox3.TabIndex = 51;
			this.groupBox3.TabStop = false;
			this.groupBox3.Text = "DC Sweep";
			this.label16.AutoSize = true;
			this.label16.Location = new Point(42, 71);
			this.label16.Name = "label16";
			this.label16.Size = new Size(12, 13);
			this.label16.TabIndex = 4;
			this.label16.Text = "-l";
			this.cbRampToStart.AutoSize = true;
			this.cbRampToStart.Location = new Point(48, 189);
			this.cbRampToStart.Name = "cbRampToStart";
			this.cbRampToStart.Size = new Size(132, 17);
			this.cbRampToStart.TabIndex = 36;
			this.cbRampToStart.Text = "Ramp to Starting Point";
			this.cbRampToStart.UseVisualStyleBackColor = true;
			this.label15.AutoSize = true;
			this.label15.Location = new Point(41, 48);
			this.label15.Name = "label15";
			this.label15.Size = new Size(13, 13);
			this.label15.TabIndex = 3;
			this.label15.Text = "0";
			this.dcAmpLabel2.AutoSize = true;
			this.dcAmpLabel2.Location = new Point(167, 134);
			this.dcAmpLabel2.Name = "dcAmpLabel2";
			this.dcAmpLabel2.Size = new Size(22, 13);
			this.dcAmpLabel2.TabIndex = 35;
			this.dcAmpLabel2.Text = "mA";
			this.label14.AutoSize = true;
			this.label14.Location = new Point(39, 22);
			this.label14.Name = "label14";
			this.label14.Size = new Size(15, 13);
			this.label14.TabIndex = 2;
			this.label14.Text = "+l";
			this.dcAmpLabel1.AutoSize = true;
			this.dcAmpLabel1.Location = new Point(167, 108);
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
			this.tbSteps.Location = new Point(120, 157);
			this.tbSteps.Name = "tbSteps";
			this.tbSteps.Size = new Size(45, 20);
			this.tbSteps.TabIndex = 33;
			this.tbSteps.Text = "10";
			this.tbSteps.Validating += new CancelEventHandler(this.tbSteps_Validating);
			this.tbSteps.Validated += new EventHandler(this.tbSteps_Validated);
			this.tbDCPeak.Location = new Point(120, 105);
			this.tbDCPeak.Name = "tbDCPeak";
			this.tbDCPeak.Size = new Size(45, 20);
			this.tbDCPeak.TabIndex = 29;
			this.tbDCPeak.Text = "100";
			this.tbDCPeak.Validating += new CancelEventHandler(this.tbDCPeak_Validating);
			this.tbDCPeak.Validated += new EventHandler(this.tbDCPeak_Validated);
			this.tbStepSize.Location = new Point(120, 131);
			this.tbStepSize.Name = "tbStepSize";
			this.tbStepSize.Size = new Size(45, 20);
			this.tbStepSize.TabIndex = 32;
			this.tbStepSize.Text = "10";
			this.tbStepSize.Validating += new CancelEventHandler(this.tbStepSize_Validating);
			this.tbStepSize.Validated += new EventHandler(this.tbStepSize_Validated);
			this.label10.AutoSize = true;
			this.label10.Location = new Point(37, 108);
			this.label10.Name = "label10";
			this.label10.Size = new Size(76, 13);
			this.label10.TabIndex = 28;
			this.label10.Text = "Max DC Offset";
			this.label8.AutoSize = true;
			this.label8.Location = new Point(61, 134);
			this.label8.Name = "label8";
			this.label8.Size = new Size(52, 13);
			this.label8.TabIndex = 31;
			this.label8.Text = "Step Size";
			this.label7.AutoSize = true;
			this.label7.Location = new Point(30, 160);
			this.label7.Name = "label7";
			this.label7.Size = new Size(83, 13);
			this.label7.TabIndex = 30;
			this.label7.Text = "Steps/Quadrant";
			this.preampConfig.FormattingEnabled = true;
			this.preampConfig.Items.AddRange(new object[]
			{
				"PGA",
				"HGA + PGA"
			});
			this.preampConfig.Location = new Point(100, 387);
			this.preampConfig.Name = "preampConfig";
			this.preampConfig.Size = new Size(61, 21);
			this.preampConfig.TabIndex = 14;
			this.preampConfig.Text = "PGA";
			this.gbEnable.Controls.Add(this.lblGain);
			this.gbEnable.Controls.Add(this.label5);
			this.gbEnable.Controls.Add(this.label6);
			this.gbEnable.Controls.Add(this.cbWiring);
			this.gbEnable.Controls.Add(this.cbAutoRange);
			this.gbEnable.Controls.Add(this.moduleGainLabel);
			this.gbEnable.Controls.Add(this.gainBox);
			this.gbEnable.Controls.Add(this.pgaGainLabel);
			this.gbEnable.Controls.Add(this.gainLabel);
			this.gbEnable.Location = new Point(7, 138);
			this.gbEnable.Name = "gbEnable";
			this.gbEnable.Size = new Size(204, 101);
			this.gbEnable.TabIndex = 41;
			this.gbEnable.TabStop = false;
			this.gbEnable.Text = "Preamp";
			this.lblGain.AutoSize = true;
			this.lblGain.Location = new Point(160, 24);
			this.lblGain.Name = "lblGain";
			this.lblGain.Size = new Size(18, 13);
			this.lblGain.TabIndex = 46;
			this.lblGain.Text = "x1";
			this.label5.AutoSize = true;
			this.label5.Location = new Point(20, 60);
			this.label5.Name = "label5";
			this.label5.Size = new Size(40, 13);
			this.label5.TabIndex = 45;
			this.label5.Text = " Wiring";
			this.label6.AutoSize = true;
			this.label6.Location = new Point(20, 46);
			this.label6.Name = "label6";
			this.label6.Size = new Size(42, 13);
			this.label6.TabIndex = 44;
			this.label6.Text = "Sample";
			this.cbWiring.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cbWiring.FormattingEnabled = true;
			this.cbWiring.Items.AddRange(new object[]
			{
				"4-wire",
				"2-wire"
			});
			this.cbWiring.Location = new Point(95, 50);
			this.cbWiring.Name = "cbWiring";
			this.cbWiring.Size = new Size(61, 21);
			this.cbWiring.TabIndex = 43;
			this.cbWiring.SelectedIndexChanged += new EventHandler(this.cbWiring_SelectedIndexChanged);
			this.cbAutoRange.AutoSize = true;
			this.cbAutoRange.Location = new Point(95, 80);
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
			this.gainBox.Items.AddRange(new object[]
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
			this.gainBox.Location = new Point(95, 21);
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
			this.gainLabel.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
			this.gainLabel.Location = new Point(21, 22);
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
			this.label23.Location = new Point(155, 21);
			this.label23.Name = "label23";
			this.label23.Size = new Size(20, 13);
			this.label23.TabIndex = 29;
			this.label23.Text = "Hz";
			this.ampLabel.AutoSize = true;
			this.ampLabel.Location = new Point(156, 48);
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
			this.gbUnnamed.Location = new Point(7, 60);
			this.gbUnnamed.Name = "gbUnnamed";
			this.gbUnnamed.Size = new Size(204, 72);
			this.gbUnnamed.TabIndex = 42;
			this.gbUnnamed.TabStop = false;
			this.gbUnnamed.Text = "AC Excitation";
			this.tbACPeak.Location = new Point(109, 45);
			this.tbACPeak.Name = "tbACPeak";
			this.tbACPeak.Size = new Size(45, 20);
			this.tbACPeak.TabIndex = 27;
			this.tbACPeak.Text = "100";
			this.tbACPeak.Validating += new CancelEventHandler(this.tbACPeak_Validating);
			this.cbFreq.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cbFreq.FormattingEnabled = true;
			this.cbFreq.Items.AddRange(new object[]
			{
				"10",
				"20",
				"30",
				"40",
				"50"
			});
			this.cbFreq.Location = new Point(109, 17);
			this.cbFreq.Margin = new Padding(3, 1, 3, 1);
			this.cbFreq.Name = "cbFreq";
			this.cbFreq.Size = new Size(46, 21);
			this.cbFreq.TabIndex = 10;
			this.cbFreq.SelectedIndexChanged += new EventHandler(this.cbFreq_SelectedIndexChanged);
			this.label1.AutoSize = true;
			this.label1.Font = new Font("Microsoft Sans Serif", 8f, FontStyle.Regular, GraphicsUnit.Point, 0);
			this.label1.Location = new Point(37, 21);
			this.label1.Name = "label1";
			this.label1.Size = new Size(57, 13);
			this.label1.TabIndex = 1;
			this.label1.Text = "Frequency";
			this.label1.Click += new EventHandler(this.label1_Click);
			this._ACPeakLabel.AutoSize = true;
			this._ACPeakLabel.Location = new Point(29, 48);
			this._ACPeakLabel.Name = "_ACPeakLabel";
			this._ACPeakLabel.Size = new Size(70, 13);
			this._ACPeakLabel.TabIndex = 4;
			this._ACPeakLabel.Text = "AC Amplitude";
			this.rangeBox.FormattingEnabled = true;
			this.rangeBox.Items.AddRange(new object[]
			{
				"100 nA",
				"1 uA",
				"10 uA",
				"100 uA",
				"1 mA",
				"10 mA",
				"100 mA "
			});
			this.rangeBox.Location = new Point(267, 349);
			this.rangeBox.Name = "rangeBox";
			this.rangeBox.Size = new Size(61, 21);
			this.rangeBox.TabIndex = 24;
			this.rangeBox.Text = "100 mA";
			this.rangeLabel.AutoSize = true;
			this.rangeLabel.Location = new Point(227, 352);
			this.rangeLabel.Name = "rangeLabel";
			this.rangeLabel.Size = new Size(39, 13);
			this.rangeLabel.TabIndex = 3;
			this.rangeLabel.Text = "Range";
			this.tbAvgTime.Location = new Point(108, 16);
			this.tbAvgTime.Name = "tbAvgTime";
			this.tbAvgTime.Size = new Size(46, 20);
			this.tbAvgTime.TabIndex = 24;
			this.tbAvgTime.Text = "1";
			this.tbAvgTime.Validating += new CancelEventHandler(this.tbAvgTime_Validating);
			this.averageUnitLabel.AutoSize = true;
			this.averageUnitLabel.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
			this.averageUnitLabel.Location = new Point(155, 20);
			this.averageUnitLabel.Name = "averageUnitLabel";
			this.averageUnitLabel.Size = new Size(24, 13);
			this.averageUnitLabel.TabIndex = 23;
			this.averageUnitLabel.Text = "sec";
			this.panel1.BackColor = SystemColors.Control;
			this.panel1.Controls.Add(this.DataLog);
			this.panel1.Controls.Add(this.radioButton4);
			this.panel1.Controls.Add(this.groupBox4);
			this.panel1.Controls.Add(this.rangeBox);
			this.panel1.Controls.Add(this.preampConfig);
			this.panel1.Controls.Add(this.label4);
			this.panel1.Controls.Add(this.radioButton3);
			this.panel1.Controls.Add(this.groupBox3);
			this.panel1.Controls.Add(this.rangeLabel);
			this.panel1.Controls.Add(this.helpButton);
			this.panel1.Controls.Add(this.cancelButton);
			this.panel1.Controls.Add(this.okButton);
			this.panel1.Controls.Add(this.gbEnable);
			this.panel1.Controls.Add(this.gbUnnamed3);
			this.panel1.Controls.Add(this.gbUnnamed);
			this.panel1.Location = new Point(1, 1);
			this.panel1.Name = "panel1";
			this.panel1.Size = new Size(426, 457);
			this.panel1.TabIndex = 1;
			this.DataLog.BackColor = SystemColors.ButtonFace;
			this.DataLog.Location = new Point(7, 295);
			this.DataLog.Name = "DataLog";
			this.DataLog.Size = new Size(79, 23);
			this.DataLog.TabIndex = 55;
			this.DataLog.Text = "Data Logging";
			this.DataLog.UseVisualStyleBackColor = false;
			this.DataLog.Click += new EventHandler(this.bnDataLog_Click);
			this.radioButton4.AutoSize = true;
			this.radioButton4.Location = new Point(72, 349);
			this.radioButton4.Name = "radioButton4";
			this.radioButton4.Size = new Size(53, 17);
			this.radioButton4.TabIndex = 28;
			this.radioButton4.TabStop = true;
			this.radioButton4.Text = "4-wire";
			this.radioButton4.UseVisualStyleBackColor = true;
			this.radioButton4.Visible = false;
			this.groupBox4.Controls.Add(this.rbSample1Select);
			this.groupBox4.Controls.Add(this.rbSample2Select);
			this.groupBox4.Location = new Point(7, 11);
			this.groupBox4.Name = "groupBox4";
			this.groupBox4.Size = new Size(204, 42);
			this.groupBox4.TabIndex = 54;
			this.groupBox4.TabStop = false;
			this.groupBox4.Text = "Select";
			this.rbSample1Select.AutoSize = true;
			this.rbSample1Select.Checked = true;
			this.rbSample1Select.Location = new Point(24, 17);
			this.rbSample1Select.Name = "rbSample1Select";
			this.rbSample1Select.Size = new Size(69, 17);
			this.rbSample1Select.TabIndex = 52;
			this.rbSample1Select.TabStop = true;
			this.rbSample1Select.Text = "Sample 1";
			this.rbSample1Select.UseVisualStyleBackColor = true;
			this.rbSample1Select.CheckedChanged += new EventHandler(this.rbSample1Select_CheckedChanged);
			this.rbSample2Select.AutoSize = true;
			this.rbSample2Select.Location = new Point(111, 17);
			this.rbSample2Select.Name = "rbSample2Select";
			this.rbSample2Select.Size = new Size(69, 17);
			this.rbSample2Select.TabIndex = 53;
			this.rbSample2Select.Text = "Sample 2";
			this.rbSample2Select.UseVisualStyleBackColor = true;
			this.rbSample2Select.CheckedChanged += new EventHandler(this.rbSample2Select_CheckedChanged);
			this.radioButton3.AutoSize = true;
			this.radioButton3.Location = new Point(11, 349);
			this.radioButton3.Name = "radioButton3";
			this.radioButton3.Size = new Size(53, 17);
			this.radioButton3.TabIndex = 27;
			this.radioButton3.TabStop = true;
			this.radioButton3.Text = "2-wire";
			this.radioButton3.UseVisualStyleBackColor = true;
			this.radioButton3.Visible = false;
			this.helpButton.BackColor = SystemColors.ButtonFace;
			this.helpButton.Location = new Point(372, 295);
			this.helpButton.Name = "helpButton";
			this.helpButton.Size = new Size(42, 23);
			this.helpButton.TabIndex = 49;
			this.helpButton.Text = "Help";
			this.helpButton.UseVisualStyleBackColor = false;
			this.helpButton.Click += new EventHandler(this.helpButton_Click);
			this.cancelButton.BackColor = SystemColors.ButtonFace;
			this.cancelButton.DialogResult = DialogResult.Cancel;
			this.cancelButton.Location = new Point(307, 295);
			this.cancelButton.Name = "cancelButton";
			this.cancelButton.Size = new Size(49, 23);
			this.cancelButton.TabIndex = 48;
			this.cancelButton.Text = "Cancel";
			this.cancelButton.UseVisualStyleBackColor = false;
			this.okButton.BackColor = SystemColors.ButtonFace;
			this.okButton.DialogResult = DialogResult.OK;
			this.okButton.Location = new Point(244, 295);
			this.okButton.Name = "okButton";
			this.okButton.Size = new Size(42, 23);
			this.okButton.TabIndex = 47;
			this.okButton.Text = "Ok";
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
			this.gbUnnamed3.Size = new Size(416, 45);
			this.gbUnnamed3.TabIndex = 43;
			this.gbUnnamed3.TabStop = false;
			this.gbUnnamed3.Text = "Settings";
			this.label11.AutoSize = true;
			this.label11.Location = new Point(364, 20);
			this.label11.Name = "label11";
			this.label11.Size = new Size(20, 13);
			this.label11.TabIndex = 27;
			this.label11.Text = "ms";
			this.tbSettlingCycles.Location = new Point(317, 17);
			this.tbSettlingCycles.Name = "tbSettlingCycles";
			this.tbSettlingCycles.Size = new Size(46, 20);
			this.tbSettlingCycles.TabIndex = 26;
			this.tbSettlingCycles.Text = "1";
			this.tbSettlingCycles.Validating += new CancelEventHandler(this.tbSettlingCycles_Validating);
			this.label2.AutoSize = true;
			this.label2.Location = new Point(234, 20);
			this.label2.Name = "label2";
			this.label2.Size = new Size(68, 13);
			this.label2.TabIndex = 25;
			this.label2.Text = "Settling Time";
			
			base.AcceptButton = this.okButton;
			
			this.AutoScaleDimensions = new SizeF(6f, 13f);
			this.AutoScaleMode = AutoScaleMode.Font;
			base.CancelButton = this.cancelButton;
			this.ClientSize = new Size(427, 323);
			
			this.Controls.Add(this.panel1);
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			
			this.Name = "DVDISeqDlg";
			this.ShowInTaskbar = false;
			this.Text = "dV/dI Sequence Dialog";
			this.TopMost = true;
			this.FormClosing += new FormClosingEventHandler(this.DVDISeqDlg_FormClosing);
			this.Shown += new EventHandler(this.DVDISeqDlg_Shown);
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
			base.ResumeLayout(false);
		}

		private void gainLabel_Click(object sender, EventArgs e)
		{
		}

		private void bnDataLog_Click(object sender, EventArgs e)
		{
			// Only an OK result passes the dialog's path and mask on; Cancel leaves everything
			// unchanged.
			if (this.qdlg.ShowDialog() == DialogResult.OK)
			{
				this.SetMeasureMapfilePath(this.qdlg.MapFilePath, this.qdlg.DataMask);
			}
		}

		private void rbSample1Select_CheckedChanged(object sender, EventArgs e)
		{
			if (this.rbSample1Select.Checked)
			{
				// Rebuilds the frequency list of the checked channel, then shows the channel's
				// stored settings in it; nothing is written to measure meanwhile. The gain label
				// stays hidden while autorange is on.
				bool stopped = this.stopUpdates;
				this.stopUpdates = true;
				this.GetFreqRange();
				this.BindChannel(0);
				this.stopUpdates = stopped;
				this.lblGain.Text = this.measure.RangeToGainStr(this.gainBox.SelectedIndex);
				this.lblGain.Visible = (!this.cbAutoRange.Checked);
			}
		}

		private void rbSample2Select_CheckedChanged(object sender, EventArgs e)
		{
			if (this.rbSample2Select.Checked)
			{
				// Same sequence as the Sample 1 handler, for channel 1.
				bool stopped = this.stopUpdates;
				this.stopUpdates = true;
				this.GetFreqRange();
				this.BindChannel(1);
				this.stopUpdates = stopped;
				this.lblGain.Text = this.measure.RangeToGainStr(this.gainBox.SelectedIndex);
				this.lblGain.Visible = (!this.cbAutoRange.Checked);
			}
		}

		private void cbWiring_SelectedIndexChanged(object sender, EventArgs e)
		{
			// The lists follow the wiring shown, also while a channel's stored wiring is shown;
			// the gain reset below reaches measure only when stopUpdates is clear.
			if (this.cbWiring.SelectedIndex == 0)
			{
				this.gainBox.Items.Clear();
				this.gainBox.Items.AddRange(new object[]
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
				this.gainBox.SelectedIndex = 0;
				this.dcAmpLabel1.Text = "mA";
				this.dcAmpLabel2.Text = "mA";
				this.ampLabel.Text = "mA";
			}
			else
			{
				this.gainBox.Items.Clear();
				this.gainBox.Items.AddRange(new object[]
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
				// In 2-wire mode amplitudes are in V with an upper limit of 10, so a larger AC
				// value or DC offset carried over from 4-wire mode is cut back, in the box and in
				// measure.
				if (!this.stopUpdates && double.Parse(this.tbACPeak.Text) > 10.0)
				{
					this.tbACPeak.Text = "10";
					this.measure.set_Amplitude(this.measure.ChannelSelect, 10f);
				}
				if (!this.stopUpdates && double.Parse(this.tbDCPeak.Text) > 10.0)
				{
					this.tbDCPeak.Text = "10";
					this.measure.set_DCAmplitude(this.measure.ChannelSelect, 10f);
				}
				this.dcAmpLabel1.Text = "V";
				this.dcAmpLabel2.Text = "V";
				this.ampLabel.Text = "V";
			}
		}

		private void cbFreq_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Ignored while controls are being filled, so loading the list does not overwrite the
			// stored frequency.
			if (!this.stopUpdates)
			{
				this.UpdateFrequency();
			}
		}

		private void tbStepSize_Validating(object sender, CancelEventArgs e)
		{
			// Invalid text is reset to 1, and e.Cancel keeps focus in the box.
			if (!Validation.IsGTZero(((TextBox)sender).Text))
			{
				MessageBox.Show("Step size must be an integer value greater than zero.");
				((TextBox)sender).Text = "1";
				e.Cancel = true;
			}
		}

		/// <summary>
		/// Limits depend on wiring. In 4-wire mode the DC offset must be at most 66.7 mA, at most
		/// 100 mA minus the stored AC amplitude, and at least twice the AC amplitude. In 2-wire
		/// mode it must be between 0.01 and 10 V.
		/// </summary>
		private void tbDCPeak_Validating(object sender, CancelEventArgs e)
		{
			if (!Validation.IsPositive(((TextBox)sender).Text))
			{
				MessageBox.Show("DC Peak must be a non-negative value.");
				((TextBox)sender).Text = "0";
				e.Cancel = true;
			}
			else if (this.cbWiring.SelectedIndex == 0)
			{
				// This clamp replaces the text but does not cancel, so focus can move on with
				// 66.7.
				if (double.Parse(((TextBox)sender).Text) > 66.7)
				{
					MessageBox.Show("DC Peak must not exceed 66.7 mA.");
					((TextBox)sender).Text = "66.7";
				}
				else
				{
					float amplitude = this.measure.get_Amplitude(this.measure.ChannelSelect);
					if (double.Parse(((TextBox)sender).Text) + amplitude > 100.0)
					{
						MessageBox.Show("The sum of AC Amplitude and Max DC Offset may not exceed 100 mA.");
						this.tbACPeak.Text = "33.3";
						((TextBox)sender).Text = "66.7";
						e.Cancel = true;
					}
					else if (double.Parse(((TextBox)sender).Text) < (double)(this.measure.get_Amplitude(this.measure.ChannelSelect) * 2f))
					{
						MessageBox.Show("DC Amplitude must be set to at least 2x AC Amplitude.");
						((TextBox)sender).Text = string.Format("{0:F}", this.measure.get_Amplitude(this.measure.ChannelSelect) * 2f);
						e.Cancel = true;
					}
				}
			}
			else
			{
				double offset = double.Parse(((TextBox)sender).Text);
				if (offset < 0.01 || offset > 10.0)
				{
					MessageBox.Show("AC Amplitude must be between 10 mV and 10 V.");
					if (offset < 0.01)
					{
						((TextBox)sender).Text = "0.01";
					}
					else
					{
						((TextBox)sender).Text = "10";
					}
					e.Cancel = true;
				}
			}
		}

		private void tbSteps_Validating(object sender, CancelEventArgs e)
		{
			// Invalid text is reset to 1 and focus is held, which keeps the later division by the
			// step count away from zero.
			if (!Validation.IsGTZInt(((TextBox)sender).Text))
			{
				MessageBox.Show("Step count must be a non-zero integer value.");
				((TextBox)sender).Text = "1";
				e.Cancel = true;
			}
		}

		private void tbDCPeak_Validated(object sender, EventArgs e)
		{
			// Step size follows from peak and count: peak 100 with 10 steps gives 10.
			float peak = Convert.ToSingle(this.tbDCPeak.Text);
			float stepSize = (float)((double)peak / (double)((float)Convert.ToInt32(this.tbSteps.Text)));
			this.tbStepSize.Text = stepSize.ToString();
		}

		private void tbStepSize_Validated(object sender, EventArgs e)
		{
			float peak = Convert.ToSingle(this.tbDCPeak.Text);
			float stepSize = Convert.ToSingle(this.tbStepSize.Text);
			// Step count is rounded to the nearest integer, at least 1, then step size is
			// recomputed so count × size equals the DC peak again. For example, peak 100 with size
			// 30 gives 3.33, rounded to 3 steps, so size becomes 33.333.
			int steps = Math.Max(1, (int)Math.Round((double)peak / (double)stepSize));
			float evenStepSize = (float)((double)peak / (double)((float)steps));
			this.tbStepSize.Text = evenStepSize.ToString();
			this.tbSteps.Text = string.Format("{0:D}", steps);
		}

		private void tbSteps_Validated(object sender, EventArgs e)
		{
			float peak = Convert.ToSingle(this.tbDCPeak.Text);
			// Same derivation as tbDCPeak_Validated, run when the count changes.
			float stepSize = (float)((double)peak / (double)((float)Convert.ToInt32(this.tbSteps.Text)));
			this.tbStepSize.Text = stepSize.ToString();
		}

		private void gainBox_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (!this.stopUpdates)
			{
				// The channel comes from the radio buttons, matching the one whose settings are
				// displayed.
				if (this.rbSample1Select.Checked)
				{
					this.UpdateGain(0);
				}
				else
				{
					this.UpdateGain(1);
				}
			}
		}

		private void label1_Click(object sender, EventArgs e)
		{
		}

		private void tbACPeak_Validating(object sender, CancelEventArgs e)
		{
			// Invalid text is reset to 1 without cancelling, so the remaining checks are skipped
			// and focus moves on.
			if (!Validation.IsGTZero(((TextBox)sender).Text))
			{
				((TextBox)sender).Text = "1";
				MessageBox.Show("AC Peak must be a non-negative value.");
			}
			else if (this.cbWiring.SelectedIndex == 0)
			{
				double amplitude = double.Parse(((TextBox)sender).Text);
				// Out-of-range values in 4-wire mode are clamped. The DC checks below then run on
				// the clamped text, not on the original entry.
				if (amplitude < 1E-05 || amplitude > 33.0)
				{
					MessageBox.Show("AC Amplitude must be between 10 nA and 33.3 mA");
					if (amplitude < 1E-05)
					{
						((TextBox)sender).Text = "0.00001";
					}
					else
					{
						((TextBox)sender).Text = "33.3";
					}
				}
				float dcAmplitude = this.measure.get_DCAmplitude(this.measure.ChannelSelect);
				// Checked against the DC amplitude stored in measure, not the DC text box. On
				// overflow, both boxes are set to the 33.3 / 66.7 split.
				if (double.Parse(((TextBox)sender).Text) + dcAmplitude > 100.0)
				{
					((TextBox)sender).Text = "33.3";
					this.tbDCPeak.Text = "66.7";
					MessageBox.Show("The sum of AC Amplitude and Max DC Offset may not exceed 100 mA.");
				}
				else if (double.Parse(((TextBox)sender).Text) > this.measure.get_DCAmplitude(this.measure.ChannelSelect) * 0.5)
				{
					double maxAmplitude = this.measure.get_DCAmplitude(this.measure.ChannelSelect) * 0.5;
					((TextBox)sender).Text = maxAmplitude.ToString();
					MessageBox.Show("AC Amplitude must be set to no more than 0.5x DC Amplitude.");
				}
			}
			else
			{
				double amplitude = double.Parse(((TextBox)sender).Text);
				if (amplitude < 0.01 || amplitude > 10.0)
				{
					MessageBox.Show("AC Amplitude must be between 10 mV and 10 V.");
					if (amplitude < 0.01)
					{
						((TextBox)sender).Text = "0.01";
					}
					else
					{
						((TextBox)sender).Text = "10";
					}
					e.Cancel = true;
				}
			}
		}

		private void tbAvgTime_Validating(object sender, CancelEventArgs e)
		{
			int ch = 0;
			if (this.rbSample2Select.Checked)
			{
				ch = 1;
			}
			// Same two-period minimum as UpdateFrequency, taken from the frequency stored in
			// measure. It exceeds the fixed 0.5 s floor only below 4 Hz, where ceiling(100/f)
			// passes 25.
			double minAvgTime = Math.Ceiling(100.0 / this.measure.get_Frequency(ch)) / 100.0 * 2.0;
			double avgTime = 0.0;
			// Non-numeric text is reset to 1 and focus is held. A value under 0.5 is raised to 0.5
			// and focus moves on. A value under the frequency minimum is raised to it and focus is
			// held.
			if (!double.TryParse(((TextBox)sender).Text, out avgTime))
			{
				((TextBox)sender).Text = "1";
				MessageBox.Show("Averaging time must be a numeric value.");
				e.Cancel = true;
			}
			else if (avgTime < 0.5)
			{
				((TextBox)sender).Text = "0.5";
				MessageBox.Show("Averaging time must at least 0.5 s.");
			}
			else if (avgTime < minAvgTime)
			{
				MessageBox.Show(string.Format("Averaging time must be at least {0:F} s.", minAvgTime));
				((TextBox)sender).Text = string.Format("{0:F}", minAvgTime);
				e.Cancel = true;
			}
		}

		private void tbSettlingCycles_Validating(object sender, CancelEventArgs e)
		{
			// Failing text is reset to 1 without cancelling.
			if (!Validation.IsGTZero(((TextBox)sender).Text))
			{
				((TextBox)sender).Text = "1";
				MessageBox.Show("Settling time must be greater than zero.");
			}
		}

		private void DVDISeqDlg_FormClosing(object sender, FormClosingEventArgs e)
		{
			if (this.closingCanceled)
			{
				e.Cancel = true;
				this.closingCanceled = false;
			}
		}

		/// <summary>
		/// Autorange hides the range choice: the gain box is disabled and its gain label hidden.
		/// </summary>
		private void cbAutoRange_CheckedChanged(object sender, EventArgs e)
		{
			this.gainBox.Enabled = (!this.cbAutoRange.Checked);
			this.lblGain.Visible = (!this.cbAutoRange.Checked);
		}

		private void DVDISeqDlg_Shown(object sender, EventArgs e)
		{
			// From here on, selection changes made by the user are written to measure.
			this.stopUpdates = false;
		}

		private void helpButton_Click(object sender, EventArgs e)
		{
			// Opens the manual, located relative to the option's base directory, at the "ETO
			// dV/dI" keyword index entry.
			Help.ShowHelp(this, ETOOptionInterface.baseDirectory + "\\MultiVu\\qm10 Electrical Transport Option Manual.chm", HelpNavigator.KeywordIndex, "ETO dV/dI");
		}
	}
}
