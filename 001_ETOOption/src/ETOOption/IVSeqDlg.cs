/*
 * Lets the user edit the IV sweep settings for one of two sample channels, held in an IVParams
 * object. BindMeasure takes that object, fills the frequency list from the hardware's permitted
 * values, picks the gain list from the channel's wiring, and then calls BindChannel. BindChannel
 * attaches the channel's properties to the controls and reads its gain, waveform and frequency
 * back into the gain box, radio buttons and frequency box. Control handlers then write user
 * changes into measure. They only do so once stopUpdates is cleared when the dialog is shown, and
 * BindChannel sets it again around the wiring binding. Data logging choices are kept in a QmapDlg
 * and copied into measure only when OK is pressed.
 */
#pragma warning disable 1591

namespace ETOOption
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;


    /// <summary>
    /// Summary description for IVSeqDlg.
    /// </summary>
    public class IVSeqDlg : System.Windows.Forms.Form
    {
        #region Attributes
        /// <summary>
        /// Gate for every handler that writes into measure. It is true from construction until the
        /// Shown event, so selections made while the controls are filled and bound are not written
        /// back.
        /// </summary>
        public bool stopUpdates;

        /// <summary>
        /// True when we don't want the dialog to close.
        /// </summary>
        public bool closingCanceled;

        private System.Windows.Forms.PictureBox pictureBox4;
        private System.Windows.Forms.PictureBox pictureBox3;
        private System.Windows.Forms.PictureBox pictureBox2;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.RadioButton rbInvertedTriangle;
        private System.Windows.Forms.RadioButton rbInvertedCarrot;
        private System.Windows.Forms.RadioButton rbCarrot;
        private System.Windows.Forms.RadioButton rbTriangle;
        private System.Windows.Forms.CheckBox cbDriveFeedback;
        /// <summary>
        /// Stays null unless BindMeasure receives an IVParams. The handlers and Update methods
        /// dereference it without checking.
        /// </summary>
        private IVParams measure;
        private System.Windows.Forms.Label lblGain;
        /// <summary>
        /// Permitted frequencies, appended in the same order as the text items in cbFreq, so index
        /// i of either refers to the same frequency.
        /// </summary>
        private System.Collections.Generic.List<float> freqlist;
        /// <summary>
        /// Holds the map file path and data mask between the data logging dialog and AcceptCommand.
        /// </summary>
        protected QmapDlg qdlg;
        private System.Windows.Forms.GroupBox gbUnnamed;
        private System.Windows.Forms.Label ampLabel;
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
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button helpButton;
        private System.Windows.Forms.Button cancleButton;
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
        private System.ComponentModel.Container components; 
        #endregion

        #region Construction, Initialization & Destruction

        /// <summary>
        /// The initialized flag disposes the half-built form if any step below throws, before the
        /// exception leaves the constructor.
        /// </summary>
        public IVSeqDlg()
        {
            bool initialized = false;
            try
            {
                InitializeComponent();
                freqlist = new System.Collections.Generic.List<float> { };
                stopUpdates = true;
                closingCanceled = false;
                qdlg = new QmapDlg();
                // A starting path only: BindMeasure replaces it with the path stored in measure.
                qdlg.MapFilePath = ACTApplication.Instance().DefaultMapfilePath;
                initialized = true;
            }
            finally
            {
                if (!initialized)
                {
                    base.Dispose(true);
                }
            }
        }

        /// <summary>
        /// Connects dialogs with controls and parameter members.
        /// </summary>
        /// <param name="rMeasure"></param>
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        public  bool BindMeasure(CommandParamsBase rMeasure) 
        {
            bool rVal = false;
            
            // A parameter object of any other type leaves measure null, and the method then
            // returns false without binding anything.
            measure = rMeasure as IVParams;
            // Runs before the null check, because it reads only the hardware's permitted
            // frequencies and the channel radio button, not measure.
            GetFreqRange();
            if (measure != null)
            {
                rVal = true;
                // Bind the controls in this dialog box
                rbSample2Select.DataBindings.Add("Checked", measure, "ChannelSelect", false, DataSourceUpdateMode.OnPropertyChanged);

                // rbSample1Select starts checked from the designer, so setting it again raises no
                // event. Checking rbSample2Select raises its handler, which runs BindChannel(1).
                if (measure.ChannelSelect == 0)
                {
                    rbSample1Select.Checked = true;
                }
                else
                {
                    rbSample2Select.Checked = true;
                }
                qdlg.MapFilePath = measure.MapFile;
                qdlg.DataMask = measure.DataMask;
                // Bind all IV parameters to the dialog box
                if (measure.get_WireSetup(measure.ChannelSelect) == 0)
                {
                    // 4-wire
                    gainBox.Items.Clear();
                    // Eleven 4-wire ranges. UpdateGain maps indexes 0 to 4 to preamp config 1, and
                    // indexes 5 to 10 to preamp config 3.
                    gainBox.Items.AddRange(new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4 mV", "1.3 mV", "440 uV", "130 uV", "44 uV" });
                    gainBox.Text = "4 V"; ;
                    ampLabel.Text = "mA";
                }
                else
                {
                    // 2-wire
                    gainBox.Items.Clear();
                    // Six 2-wire ranges, all written by UpdateGain with preamp config 2.
                    gainBox.Items.AddRange(new object[] { "400 nA", "130 nA", "40 nA", "13 nA", "4 nA", "1.3 nA" });
                    gainBox.Text = "400 nA";
                    ampLabel.Text = "V"; ;
                }
                // For channel 0 no radio handler ran above, so this call is what attaches the
                // bindings. For channel 1 a second call just replaces them, because BindChannel
                // clears each control's bindings first.
                BindChannel(measure.ChannelSelect);
            }
            return rVal;
        }

        /// <summary>
        /// We bind channel system parameters to the dialog so that as the user selects
        /// a different radio button, appropriate changes are displayed in the dialog.
        /// </summary>
        /// <param name="ch"></param>
        public void BindChannel(int ch)
        {
            if (measure != null)
            {
                // Writes the channel into measure first, so later handlers that use ChannelSelect,
                // such as SetWaveform and WiringChanged, act on this channel.
                measure.ChannelSelect = ch;
                // A control may hold only one binding per property, so the previous channel's
                // bindings are removed before the new channel's are added.
                tbSweepCount.DataBindings.Clear();
                tbACPeak.DataBindings.Clear();
                cbAutoRange.DataBindings.Clear();
                cbWiring.DataBindings.Clear();
                cbDriveFeedback.DataBindings.Clear();
                // Showing the channel's stored wiring rebuilds the gain list but writes nothing
                // (see WiringChanged), so its gain and drive feedback are read back below.
                bool stopped = stopUpdates;
                // A channel other than 0 or 1 leaves these five controls unbound, but gain,
                // waveform and frequency are still read for it below.
                if (ch == 0)
                {
                    tbSweepCount.DataBindings.Add("Text", measure, "SweepCount1", false, DataSourceUpdateMode.OnValidation);
                    tbACPeak.DataBindings.Add("Text", measure, "Amplitude1", false, DataSourceUpdateMode.OnValidation);
                    cbAutoRange.DataBindings.Add("Checked", measure, "AutoRange1", false, DataSourceUpdateMode.OnPropertyChanged);
                    stopUpdates = true;
                    cbWiring.DataBindings.Add("SelectedIndex", measure, "WireSetup1", false, DataSourceUpdateMode.OnPropertyChanged);
                    // Restoring the saved value instead of writing false keeps updates off when
                    // this runs before the dialog is shown.
                    stopUpdates = stopped;
                    cbDriveFeedback.DataBindings.Add("Checked", this.measure, "DisableDriveFeedbackCh1", false, DataSourceUpdateMode.OnPropertyChanged);
                }
                else if (ch == 1)
                {
                    tbSweepCount.DataBindings.Add("Text", measure, "SweepCount2", false, DataSourceUpdateMode.OnValidation);
                    tbACPeak.DataBindings.Add("Text", measure, "Amplitude2", false, DataSourceUpdateMode.OnValidation);
                    cbAutoRange.DataBindings.Add("Checked", measure, "AutoRange2", false, DataSourceUpdateMode.OnPropertyChanged);
                    stopUpdates = true;
                    cbWiring.DataBindings.Add("SelectedIndex", measure, "WireSetup2", false, DataSourceUpdateMode.OnPropertyChanged);
                    stopUpdates = stopped;
                    cbDriveFeedback.DataBindings.Add("Checked", this.measure, "DisableDriveFeedbackCh2", false, DataSourceUpdateMode.OnPropertyChanged);
                }
                // Inverts UpdateGain. For example, preamp config 3 with PGA gain 1 and module gain
                // 0 gives 5 + 2 + 0 = 7, which is the range UpdateGain splits into those values.
                // Config 1 or 2 adds nothing to the index.
                int base2 = measure.get_PreampConfig(ch) >= 3 ? 5 : 0;
                int index = measure.get_ModuleGain(ch) + measure.get_PGAGain(ch) * 2 + base2;
                gainBox.SelectedIndex = index;
                // The computed index must fall inside the current list, at most 10 for the 4-wire
                // list and 5 for the 2-wire list. Setting SelectedIndex raises
                // gainBox_SelectedIndexChanged, which writes the same values back once updates are
                // enabled.
                gainBox.Text = gainBox.Items[index].ToString();
                // Checking a radio button raises its handler, which calls SetWaveform with the
                // same value only when stopUpdates is false. An unknown waveform leaves all four
                // buttons as they were.
                switch (measure.get_Waveform(ch))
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
                    default:
                        break;
                }
                // Cuts the frequency to one decimal and formats it with two, for example 13.37
                // becomes 13.3 and then "13.30".
                string freq = String.Format("{0:F}",Math.Truncate(measure.get_Frequency(ch) * 10.0) / 10.0);
                if (cbFreq.Items.Count != 0)
                {
                    int last = checked(cbFreq.Items.Count - 1);
                    int i = 0;
                    while (true)
                    {
                        if (i > last)
                        {
                            break;
                        }
                        double frequency = freqlist[i];
                        // Takes the first list entry within 1E-05 of the channel frequency. The
                        // tolerance absorbs the difference between the stored float and the double
                        // returned for the channel. With no match, the selection stays unchanged.
                        if (Math.Abs(frequency - measure.get_Frequency(ch)) < 1E-05)
                        {
                            cbFreq.SelectedIndex = i;
                            break;
                        }
                        checked { i++; }
                    }
                }
                cbFreq.Text = freq;
            }
        }
        #endregion

        #region Generic Code

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only an explicit dispose releases the designer container, and the base form is
            // disposed in either case, even if releasing throws.
            if (disposing)
            {
                try
                {
                    ReleaseComponents();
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

        private void ReleaseComponents()
        {
            System.ComponentModel.Container container = components;
            if (container != null)
            {
                container.Dispose();
            }
        }
        #endregion

        #region Operations

        protected void AcceptCommand()
        {
            // Other settings reach measure as they are edited, through bindings and handlers. This
            // step adds only the data logging choices held in qdlg.
            measure.MapFile = qdlg.MapFilePath;
            measure.DataMask = qdlg.DataMask;
        }

        /// <param name="path"></param>
        /// <param name="mask"></param>
        protected void SetMeasureMapfilePath(string path, int mask) 
        {
        }

        /// <summary>
        /// Callback to modify system sweep frequency for any excited system.
        /// </summary>
        protected void UpdateFrequency() 
        {
            checked
            {
                // Reads the channel from the radio button, not from ChannelSelect. The value
                // written is the list entry behind the selected combo item, not its truncated
                // text.
                if (rbSample1Select.Checked)
                {
                    measure.set_Frequency(0, (freqlist[cbFreq.SelectedIndex]));
                }
                else
                {
                    measure.set_Frequency(1, (freqlist[cbFreq.SelectedIndex]));
                }
            }
        }

        /// <param name="ch"></param>
        protected void UpdateGain(int ch) 
        {
            checked
            {
                int wiring = cbWiring.SelectedIndex;
                int gain = gainBox.SelectedIndex;
                // The label text comes from the gain box index before it is split, so it is set
                // for both wirings and for both 4-wire halves alike.
                lblGain.Text = measure.RangeToGainStr(gain);
                if (wiring == 0)
                {
                    // 4-wire
                    if (gain >= 0 && gain <= 4)
                    {
                        // 4-wire ranges 0 to 4 split into PGA gain (index / 2) and module gain
                        // (index % 2). For example, 3 gives PGA gain 1 and module gain 1.
                        measure.set_PreampConfig(ch, 1);
                        measure.set_PGAGain(ch, (gain / 2));
                        measure.set_ModuleGain(ch, (gain % 2));
                    }
                    else
                    {
                        // Ranges 5 to 10 are shifted down by five before the same split. For
                        // example, 10 becomes 5, giving PGA gain 2 and module gain 1.
                        measure.set_PreampConfig(ch, 3);
                        gain -= 5;
                        measure.set_PGAGain(ch, (gain / 2));
                        measure.set_ModuleGain(ch, (gain % 2));
                    }
                }
                else
                {
                    // 2-wire
                    measure.set_PreampConfig(ch, 2);
                    // 2-wire indexes 0 to 5 split without a shift. For example, 5 gives PGA gain 2
                    // and module gain 1.
                    measure.set_PGAGain(ch, (gain / 2));
                    measure.set_ModuleGain(ch, (gain % 2));
                }
            }
        }

        /// <summary>
        /// Get the permitted IV frequencies of the selected channel from the system
        /// and fill the frequency list with them.
        /// </summary>
        protected void GetFreqRange() 
        {
            // The channel comes from the radio button, which at BindMeasure time still shows the
            // designer default or an earlier selection.
            int ch = rbSample2Select.Checked ? 1 : 0;
            checked
            {
                cbFreq.Items.Clear();
                // Tracks the longest item text so the drop-down can be widened to fit it.
                int stringLength = 0;
                if (ACTApplication.Instance().ACTHW.get_PermittedIVFrequencies(ch).Length > 0)
                {
                    int last = ACTApplication.Instance().ACTHW.get_PermittedIVFrequencies(ch).Length - 1;
                    int i = 0;
                    while (true)
                    {
                        if (i > last)
                        {
                            break;
                        }
                        float freq = ACTApplication.Instance().ACTHW.get_PermittedIVFrequencies(ch)[i];
                        freqlist.Add(freq);
                        // Items show the frequency cut to one decimal, for example 13.37 becomes
                        // "13.3" and 10.0 becomes "10", while freqlist keeps the full value.
                        string frstr = Convert.ToString((float)(Math.Truncate(freq * 10.0) / 10.0));
                        if (frstr.Length > stringLength)
                        {
                            stringLength = frstr.Length;
                        }
                        cbFreq.Items.Add(frstr);
                        i++;
                    }
                }
                // The box starts on the first permitted frequency until BindChannel selects the
                // channel's own one.
                float defFreq = ACTApplication.Instance().ACTHW.get_PermittedIVFrequencies(ch)[0];
                cbFreq.Text = Convert.ToString((float)(Math.Truncate(defFreq * 10.0) / 10.0));
                // Allows about 10 pixels per character plus 4, but never less than the box's own
                // width. For example, a longest text of 6 characters gives 64 pixels against a
                // width of 48, so 64 is used.
                cbFreq.DropDownWidth = System.Math.Max(stringLength * 10 + 4, cbFreq.Size.Width);
            }
        }

        /// <param name="wf"></param>
        protected void SetWaveform(int wf)
        {
            // Written to the channel held in ChannelSelect, which BindChannel sets whenever a
            // sample radio button is chosen.
            measure.set_Waveform(measure.ChannelSelect, wf);
        }
        #endregion

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(IVSeqDlg));
            gbUnnamed = new System.Windows.Forms.GroupBox();
            cbDriveFeedback = new System.Windows.Forms.CheckBox();
            label2 = new System.Windows.Forms.Label();
            ampLabel = new System.Windows.Forms.Label();
            tbACPeak = new System.Windows.Forms.TextBox();
            cbFreq = new System.Windows.Forms.ComboBox();
            label1 = new System.Windows.Forms.Label();
            _ACPeakLabel = new System.Windows.Forms.Label();
            gbEnable = new System.Windows.Forms.GroupBox();
            lblGain = new System.Windows.Forms.Label();
            label5 = new System.Windows.Forms.Label();
            cbAutoRange = new System.Windows.Forms.CheckBox();
            label4 = new System.Windows.Forms.Label();
            cbWiring = new System.Windows.Forms.ComboBox();
            moduleGainLabel = new System.Windows.Forms.Label();
            gainBox = new System.Windows.Forms.ComboBox();
            pgaGainLabel = new System.Windows.Forms.Label();
            gainLabel = new System.Windows.Forms.Label();
            panel1 = new System.Windows.Forms.Panel();
            dataLoggingButton = new System.Windows.Forms.Button();
            groupBox3 = new System.Windows.Forms.GroupBox();
            rbSample2Select = new System.Windows.Forms.RadioButton();
            rbSample1Select = new System.Windows.Forms.RadioButton();
            groupBox1 = new System.Windows.Forms.GroupBox();
            pictureBox4 = new System.Windows.Forms.PictureBox();
            pictureBox3 = new System.Windows.Forms.PictureBox();
            pictureBox2 = new System.Windows.Forms.PictureBox();
            pictureBox1 = new System.Windows.Forms.PictureBox();
            rbInvertedTriangle = new System.Windows.Forms.RadioButton();
            rbInvertedCarrot = new System.Windows.Forms.RadioButton();
            rbCarrot = new System.Windows.Forms.RadioButton();
            rbTriangle = new System.Windows.Forms.RadioButton();
            label17 = new System.Windows.Forms.Label();
            tbSweepCount = new System.Windows.Forms.TextBox();
            helpButton = new System.Windows.Forms.Button();
            cancleButton = new System.Windows.Forms.Button();
            okButton = new System.Windows.Forms.Button();
            gbUnnamed.SuspendLayout();
            gbEnable.SuspendLayout();
            panel1.SuspendLayout();
            groupBox3.SuspendLayout();
            groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(pictureBox4)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(pictureBox3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(pictureBox2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(pictureBox1)).BeginInit();
            SuspendLayout();
            // 
            // gbUnnamed
            // 
            gbUnnamed.Controls.Add(cbDriveFeedback);
            gbUnnamed.Controls.Add(label2);
            gbUnnamed.Controls.Add(ampLabel);
            gbUnnamed.Controls.Add(tbACPeak);
            gbUnnamed.Controls.Add(cbFreq);
            gbUnnamed.Controls.Add(label1);
            gbUnnamed.Controls.Add(_ACPeakLabel);
            gbUnnamed.Location = new System.Drawing.Point(3, 49);
            gbUnnamed.Name = "gbUnnamed";
            gbUnnamed.Size = new System.Drawing.Size(189, 98);
            gbUnnamed.TabIndex = 53;
            gbUnnamed.TabStop = false;
            gbUnnamed.Text = "Excitation";
            // 
            // cbDriveFeedback
            // 
            cbDriveFeedback.AutoSize = true;
            cbDriveFeedback.Location = new System.Drawing.Point(19, 74);
            cbDriveFeedback.Name = "cbDriveFeedback";
            cbDriveFeedback.Size = new System.Drawing.Size(140, 17);
            cbDriveFeedback.TabIndex = 38;
            cbDriveFeedback.Text = "Disable Drive Feedback";
            cbDriveFeedback.UseVisualStyleBackColor = true;
            // 
            // label2
            // 
            label2.AutoSize = true;
            label2.Location = new System.Drawing.Point(144, 24);
            label2.Name = "label2";
            label2.Size = new System.Drawing.Size(20, 13);
            label2.TabIndex = 37;
            label2.Text = "Hz";
            // 
            // ampLabel
            // 
            ampLabel.AutoSize = true;
            ampLabel.Location = new System.Drawing.Point(142, 51);
            ampLabel.Name = "ampLabel";
            ampLabel.Size = new System.Drawing.Size(22, 13);
            ampLabel.TabIndex = 34;
            ampLabel.Text = "mA";
            // 
            // tbACPeak
            // 
            tbACPeak.Location = new System.Drawing.Point(88, 48);
            tbACPeak.Name = "tbACPeak";
            tbACPeak.Size = new System.Drawing.Size(48, 20);
            tbACPeak.TabIndex = 27;
            tbACPeak.Text = "100";
            tbACPeak.Validating += new System.ComponentModel.CancelEventHandler(tbACPeak_Validating);
            // 
            // cbFreq
            // 
            cbFreq.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            cbFreq.FormattingEnabled = true;
            cbFreq.Items.AddRange(new object[] { "10", "20", "30", "40", "50" });
            cbFreq.Location = new System.Drawing.Point(88, 21);
            cbFreq.Margin = new System.Windows.Forms.Padding(3, 1, 3, 1);
            cbFreq.Name = "cbFreq";
            cbFreq.Size = new System.Drawing.Size(48, 21);
            cbFreq.TabIndex = 10;
            cbFreq.SelectedIndexChanged += new System.EventHandler(cbFreq_SelectedIndexChanged);
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            label1.Location = new System.Drawing.Point(16, 24);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(67, 13);
            label1.TabIndex = 1;
            label1.Text = "Sweep Freq.";
            // 
            // _ACPeakLabel
            // 
            _ACPeakLabel.AutoSize = true;
            _ACPeakLabel.Location = new System.Drawing.Point(23, 51);
            _ACPeakLabel.Name = "_ACPeakLabel";
            _ACPeakLabel.Size = new System.Drawing.Size(51, 13);
            _ACPeakLabel.TabIndex = 4;
            _ACPeakLabel.Text = "Max DC Offset";
            // 
            // gbEnable
            // 
            gbEnable.Controls.Add(lblGain);
            gbEnable.Controls.Add(label5);
            gbEnable.Controls.Add(cbAutoRange);
            gbEnable.Controls.Add(label4);
            gbEnable.Controls.Add(cbWiring);
            gbEnable.Controls.Add(moduleGainLabel);
            gbEnable.Controls.Add(gainBox);
            gbEnable.Controls.Add(pgaGainLabel);
            gbEnable.Controls.Add(gainLabel);
            gbEnable.Location = new System.Drawing.Point(3, 153);
            gbEnable.Name = "gbEnable";
            gbEnable.Size = new System.Drawing.Size(385, 50);
            gbEnable.TabIndex = 52;
            gbEnable.TabStop = false;
            gbEnable.Text = "Preamp";
            // 
            // lblGain
            // 
            lblGain.AutoSize = true;
            lblGain.Location = new System.Drawing.Point(118, 23);
            lblGain.Name = "lblGain";
            lblGain.Size = new System.Drawing.Size(18, 13);
            lblGain.TabIndex = 43;
            lblGain.Text = "x1";
            // 
            // label5
            // 
            label5.AutoSize = true;
            label5.Location = new System.Drawing.Point(156, 32);
            label5.Name = "label5";
            label5.Size = new System.Drawing.Size(40, 13);
            label5.TabIndex = 42;
            label5.Text = " Wiring";
            label5.Click += new System.EventHandler(label5_Click);
            // 
            // cbAutoRange
            // 
            cbAutoRange.AutoSize = true;
            cbAutoRange.Location = new System.Drawing.Point(287, 22);
            cbAutoRange.Name = "cbAutoRange";
            cbAutoRange.Size = new System.Drawing.Size(75, 17);
            cbAutoRange.TabIndex = 9;
            cbAutoRange.Text = "Autorange";
            cbAutoRange.UseVisualStyleBackColor = true;
            cbAutoRange.Visible = false;
            cbAutoRange.CheckedChanged += new System.EventHandler(cbAutoRange_CheckedChanged);
            // 
            // label4
            // 
            label4.AutoSize = true;
            label4.Location = new System.Drawing.Point(158, 18);
            label4.Name = "label4";
            label4.Size = new System.Drawing.Size(42, 13);
            label4.TabIndex = 41;
            label4.Text = "Sample";
            label4.Click += new System.EventHandler(label4_Click);
            // 
            // cbWiring
            // 
            cbWiring.AccessibleRole = System.Windows.Forms.AccessibleRole.None;
            cbWiring.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            cbWiring.FormattingEnabled = true;
            cbWiring.Items.AddRange(new object[] { "4-wire", "2-wire" });
            cbWiring.Location = new System.Drawing.Point(206, 20);
            cbWiring.Name = "cbWiring";
            cbWiring.Size = new System.Drawing.Size(63, 21);
            cbWiring.TabIndex = 40;
            cbWiring.SelectedIndexChanged += new System.EventHandler(cb1Wiring_SelectedIndexChanged);
            // 
            // moduleGainLabel
            // 
            moduleGainLabel.AutoSize = true;
            moduleGainLabel.Location = new System.Drawing.Point(142, 57);
            moduleGainLabel.Name = "moduleGainLabel";
            moduleGainLabel.Size = new System.Drawing.Size(0, 13);
            moduleGainLabel.TabIndex = 17;
            // 
            // gainBox
            // 
            gainBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            gainBox.FormattingEnabled = true;
            gainBox.Items.AddRange(new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4 mV", "1.3 mV", "440 uV", "130 uV", "44 uV" });
            gainBox.Location = new System.Drawing.Point(53, 20);
            gainBox.Name = "gainBox";
            gainBox.Size = new System.Drawing.Size(63, 21);
            gainBox.TabIndex = 15;
            gainBox.SelectedIndexChanged += new System.EventHandler(gainBox_SelectedIndexChanged);
            // 
            // pgaGainLabel
            // 
            pgaGainLabel.AutoSize = true;
            pgaGainLabel.Location = new System.Drawing.Point(142, 32);
            pgaGainLabel.Name = "pgaGainLabel";
            pgaGainLabel.Size = new System.Drawing.Size(0, 13);
            pgaGainLabel.TabIndex = 16;
            // 
            // gainLabel
            // 
            gainLabel.AutoSize = true;
            gainLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            gainLabel.Location = new System.Drawing.Point(14, 23);
            gainLabel.Name = "gainLabel";
            gainLabel.Size = new System.Drawing.Size(29, 13);
            gainLabel.TabIndex = 19;
            gainLabel.Text = "Gain";
            // 
            // panel1
            // 
            panel1.BackColor = System.Drawing.SystemColors.Control;
            panel1.Controls.Add(dataLoggingButton);
            panel1.Controls.Add(groupBox3);
            panel1.Controls.Add(groupBox1);
            panel1.Controls.Add(helpButton);
            panel1.Controls.Add(cancleButton);
            panel1.Controls.Add(okButton);
            panel1.Controls.Add(gbEnable);
            panel1.Controls.Add(gbUnnamed);
            panel1.Location = new System.Drawing.Point(0, 0);
            panel1.Name = "panel1";
            panel1.Size = new System.Drawing.Size(394, 240);
            panel1.TabIndex = 1;
            // 
            // dataLoggingButton
            // 
            dataLoggingButton.Location = new System.Drawing.Point(6, 210);
            dataLoggingButton.Name = "dataLoggingButton";
            dataLoggingButton.Size = new System.Drawing.Size(81, 23);
            dataLoggingButton.TabIndex = 62;
            dataLoggingButton.Text = "Data Logging";
            dataLoggingButton.UseVisualStyleBackColor = true;
            dataLoggingButton.Click += new System.EventHandler(dataLoggingButton_Click);
            // 
            // groupBox3
            // 
            groupBox3.Controls.Add(rbSample2Select);
            groupBox3.Controls.Add(rbSample1Select);
            groupBox3.Location = new System.Drawing.Point(3, 3);
            groupBox3.Name = "groupBox3";
            groupBox3.Size = new System.Drawing.Size(189, 40);
            groupBox3.TabIndex = 61;
            groupBox3.TabStop = false;
            groupBox3.Text = "Select";
            // 
            // rbSample2Select
            // 
            rbSample2Select.AutoSize = true;
            rbSample2Select.Location = new System.Drawing.Point(102, 17);
            rbSample2Select.Name = "rbSample2Select";
            rbSample2Select.Size = new System.Drawing.Size(69, 17);
            rbSample2Select.TabIndex = 1;
            rbSample2Select.Text = "Sample 2";
            rbSample2Select.UseVisualStyleBackColor = true;
            rbSample2Select.CheckedChanged += new System.EventHandler(rbSample2Select_CheckedChanged);
            // 
            // rbSample1Select
            // 
            rbSample1Select.AutoSize = true;
            rbSample1Select.Checked = true;
            rbSample1Select.Location = new System.Drawing.Point(22, 17);
            rbSample1Select.Name = "rbSample1Select";
            rbSample1Select.Size = new System.Drawing.Size(69, 17);
            rbSample1Select.TabIndex = 0;
            rbSample1Select.TabStop = true;
            rbSample1Select.Text = "Sample 1";
            rbSample1Select.UseVisualStyleBackColor = true;
            rbSample1Select.CheckedChanged += new System.EventHandler(rbSample1Select_CheckedChanged);
            // 
            // groupBox1
            // 
            groupBox1.Controls.Add(pictureBox4);
            groupBox1.Controls.Add(pictureBox3);
            groupBox1.Controls.Add(pictureBox2);
            groupBox1.Controls.Add(pictureBox1);
            groupBox1.Controls.Add(rbInvertedTriangle);
            groupBox1.Controls.Add(rbInvertedCarrot);
            groupBox1.Controls.Add(rbCarrot);
            groupBox1.Controls.Add(rbTriangle);
            groupBox1.Controls.Add(label17);
            groupBox1.Controls.Add(tbSweepCount);
            groupBox1.Location = new System.Drawing.Point(199, 3);
            groupBox1.Name = "groupBox1";
            groupBox1.Size = new System.Drawing.Size(189, 144);
            groupBox1.TabIndex = 60;
            groupBox1.TabStop = false;
            groupBox1.Text = "Waveform Select";
            // 
            // pictureBox4
            // 
            pictureBox4.BackgroundImage = (System.Drawing.Image)resources.GetObject("pictureBox4.BackgroundImage");
            pictureBox4.InitialImage = (System.Drawing.Image)resources.GetObject("pictureBox4.InitialImage");
            pictureBox4.Location = new System.Drawing.Point(124, 80);
            pictureBox4.Name = "pictureBox4";
            pictureBox4.Size = new System.Drawing.Size(22, 12);
            pictureBox4.TabIndex = 40;
            pictureBox4.TabStop = false;
            // 
            // pictureBox3
            // 
            pictureBox3.BackgroundImage = (System.Drawing.Image)resources.GetObject("pictureBox3.BackgroundImage");
            pictureBox3.InitialImage = (System.Drawing.Image)resources.GetObject("pictureBox3.InitialImage");
            pictureBox3.Location = new System.Drawing.Point(41, 80);
            pictureBox3.Name = "pictureBox3";
            pictureBox3.Size = new System.Drawing.Size(23, 12);
            pictureBox3.TabIndex = 39;
            pictureBox3.TabStop = false;
            // 
            // pictureBox2
            // 
            pictureBox2.BackgroundImage = (System.Drawing.Image)resources.GetObject("pictureBox2.BackgroundImage");
            pictureBox2.ErrorImage = (System.Drawing.Image)resources.GetObject("pictureBox2.ErrorImage");
            pictureBox2.InitialImage = (System.Drawing.Image)resources.GetObject("pictureBox2.InitialImage");
            pictureBox2.Location = new System.Drawing.Point(124, 35);
            pictureBox2.Name = "pictureBox2";
            pictureBox2.Size = new System.Drawing.Size(42, 23);
            pictureBox2.TabIndex = 38;
            pictureBox2.TabStop = false;
            // 
            // pictureBox1
            // 
            pictureBox1.BackgroundImage = (System.Drawing.Image)resources.GetObject("pictureBox1.BackgroundImage");
            pictureBox1.InitialImage = (System.Drawing.Image)resources.GetObject("pictureBox1.InitialImage");
            pictureBox1.Location = new System.Drawing.Point(41, 35);
            pictureBox1.Name = "pictureBox1";
            pictureBox1.Size = new System.Drawing.Size(43, 23);
            pictureBox1.TabIndex = 37;
            pictureBox1.TabStop = false;
            // 
            // rbInvertedTriangle
            // 
            rbInvertedTriangle.AutoSize = true;
            rbInvertedTriangle.Location = new System.Drawing.Point(104, 41);
            rbInvertedTriangle.Name = "rbInvertedTriangle";
            rbInvertedTriangle.Size = new System.Drawing.Size(14, 13);
            rbInvertedTriangle.TabIndex = 36;
            rbInvertedTriangle.TabStop = true;
            rbInvertedTriangle.UseVisualStyleBackColor = true;
            rbInvertedTriangle.CheckedChanged += new System.EventHandler(rbInvertedTriangle_CheckedChanged);
            // 
            // rbInvertedCarrot
            // 
            rbInvertedCarrot.AutoSize = true;
            rbInvertedCarrot.Location = new System.Drawing.Point(104, 80);
            rbInvertedCarrot.Name = "rbInvertedCarrot";
            rbInvertedCarrot.Size = new System.Drawing.Size(14, 13);
            rbInvertedCarrot.TabIndex = 35;
            rbInvertedCarrot.TabStop = true;
            rbInvertedCarrot.UseVisualStyleBackColor = true;
            rbInvertedCarrot.CheckedChanged += new System.EventHandler(rbInvertedCarrot_CheckedChanged);
            // 
            // rbCarrot
            // 
            rbCarrot.AutoSize = true;
            rbCarrot.Location = new System.Drawing.Point(23, 80);
            rbCarrot.Name = "rbCarrot";
            rbCarrot.Size = new System.Drawing.Size(14, 13);
            rbCarrot.TabIndex = 34;
            rbCarrot.TabStop = true;
            rbCarrot.UseVisualStyleBackColor = true;
            rbCarrot.CheckedChanged += new System.EventHandler(rbCarrot_CheckedChanged);
            // 
            // rbTriangle
            // 
            rbTriangle.AutoSize = true;
            rbTriangle.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            rbTriangle.Location = new System.Drawing.Point(23, 41);
            rbTriangle.Name = "rbTriangle";
            rbTriangle.Size = new System.Drawing.Size(14, 13);
            rbTriangle.TabIndex = 33;
            rbTriangle.TabStop = true;
            rbTriangle.UseVisualStyleBackColor = true;
            rbTriangle.CheckedChanged += new System.EventHandler(rbTriangle_CheckedChanged);
            // 
            // label17
            // 
            label17.AutoSize = true;
            label17.Location = new System.Drawing.Point(8, 117);
            label17.Name = "label17";
            label17.Size = new System.Drawing.Size(112, 13);
            label17.TabIndex = 21;
            label17.Text = "IV Sweeps to average";
            // 
            // tbSweepCount
            // 
            tbSweepCount.Location = new System.Drawing.Point(123, 114);
            tbSweepCount.Name = "tbSweepCount";
            tbSweepCount.Size = new System.Drawing.Size(39, 20);
            tbSweepCount.TabIndex = 24;
            tbSweepCount.Text = "1";
            tbSweepCount.Validating += new System.ComponentModel.CancelEventHandler(tbSweepCount_Validating);
            // 
            // helpButton
            // 
            helpButton.Location = new System.Drawing.Point(346, 210);
            helpButton.Name = "helpButton";
            helpButton.Size = new System.Drawing.Size(42, 23);
            helpButton.TabIndex = 59;
            helpButton.Text = "Help";
            helpButton.UseVisualStyleBackColor = true;
            helpButton.Click += new System.EventHandler(helpButton_Click);
            // 
            // cancleButton
            // 
            cancleButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            cancleButton.Location = new System.Drawing.Point(266, 210);
            cancleButton.Name = "cancleButton";
            cancleButton.Size = new System.Drawing.Size(51, 23);
            cancleButton.TabIndex = 58;
            cancleButton.Text = "Cancel";
            cancleButton.UseVisualStyleBackColor = true;
            cancleButton.Click += new System.EventHandler(closeButton_Click);
            // 
            // okButton
            // 
            okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            okButton.Location = new System.Drawing.Point(218, 210);
            okButton.Name = "okButton";
            okButton.Size = new System.Drawing.Size(42, 23);
            okButton.TabIndex = 57;
            okButton.Text = "Ok";
            okButton.UseVisualStyleBackColor = true;
            okButton.Click += new System.EventHandler(saveButton_Click);
            // 
            // IVSeqDlg
            // 
            AcceptButton = okButton;
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            CancelButton = cancleButton;
            ClientSize = new System.Drawing.Size(393, 235);
            Controls.Add(panel1);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            Name = "IVSeqDlg";
            Text = "IV Sequence";
            TopMost = true;
            FormClosing += new System.Windows.Forms.FormClosingEventHandler(IVSeqDlg_FormClosing);
            Shown += new System.EventHandler(IVSeqDlg_Shown);
            gbUnnamed.ResumeLayout(false);
            gbUnnamed.PerformLayout();
            gbEnable.ResumeLayout(false);
            gbEnable.PerformLayout();
            panel1.ResumeLayout(false);
            groupBox3.ResumeLayout(false);
            groupBox3.PerformLayout();
            groupBox1.ResumeLayout(false);
            groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(pictureBox4)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(pictureBox3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(pictureBox2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(pictureBox1)).EndInit();
            ShowInTaskbar = false;
            MinimizeBox = false;
            MaximizeBox = false;
            ResumeLayout(false);

        }

        private void saveButton_Click(object sender, EventArgs e)
        {
            // The OK button's DialogResult closes the dialog after this handler returns.
            AcceptCommand();

        }
        private void closeButton_Click(object sender, EventArgs e)
        {
        }

        private void helpButton_Click(object sender, EventArgs e)
        {
            // Opens the option manual's help file under the application base directory at the
            // keyword index entry "ETO IV".
            Help.ShowHelp(this, ETOOptionInterface.baseDirectory + "\\MultiVu\\qm10 Electrical Transport Option Manual.chm",
                          HelpNavigator.KeywordIndex, "ETO IV");
        }

        private void dataLoggingButton_Click(object sender, System.EventArgs e)
        {
            // Choices made in the data logging dialog stay in qdlg and reach measure only through
            // AcceptCommand when OK is pressed.
            if (qdlg.ShowDialog() == DialogResult.OK)
            {
                SetMeasureMapfilePath(qdlg.MapFilePath, qdlg.DataMask);
            }
        }

        /// <summary>
        /// Handle a change in the wiring selection.
        /// </summary>
        private void cb1Wiring_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
            WiringChanged();
        }

        /// <summary>
        /// Handle select of sample/channel 1.
        /// </summary>
        private void rbSample1Select_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            // Both radio buttons raise CheckedChanged when the selection moves. Only the one
            // becoming checked rebinds, so each switch binds once.
            if (rbSample1Select.Checked)
            {
                BindChannel(0);	// channel 1
                // After rebinding, the gain label is refreshed from the new channel's range, and
                // it is hidden when autorange is on.
                lblGain.Text = measure.RangeToGainStr(gainBox.SelectedIndex);
                lblGain.Visible = !cbAutoRange.Checked;
            }
        }

        /// <summary>
        /// Handle select of sample/channel 2.
        /// </summary>
        private void rbSample2Select_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            if (rbSample2Select.Checked)
            {
                BindChannel(1);	// channel 2
                lblGain.Text = measure.RangeToGainStr(gainBox.SelectedIndex);
                lblGain.Visible = !cbAutoRange.Checked;
            }
        }

        /// <summary>
        /// Handle a change in the sweep freqeuncy.
        /// </summary>
        private void cbFreq_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
            // Ignored until the dialog is shown, so selections made by GetFreqRange and
            // BindChannel do not write back.
            if (!this.stopUpdates)
            {
                UpdateFrequency();
            }
        }

        /// <summary>
        /// Change the amplitude gain.
        /// </summary>
        private void gainBox_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
            if (!this.stopUpdates)
            {
                // The target channel comes from the sample radio button, matching the channel
                // BindChannel last bound.
                if (rbSample1Select.Checked)
                {
                    UpdateGain(0);
                }
                else
                {
                    UpdateGain(1);
                }
            }
        }

        // Radio button handlers

        /// <summary>
        /// Handle triangle wave change.
        /// </summary>
        private void rbTriangle_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            // Each waveform handler runs both when its button is checked and when it is unchecked.
            // A write only happens once updates are enabled, and the checked button's call comes
            // last.
            if (!stopUpdates)
            {
                SetWaveform((int)IVWaveform.kTriangle);
            }
        }

        /// <summary>
        /// Handle inv trianle wave change.
        /// </summary>
        private void rbInvertedTriangle_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            if (!stopUpdates)
            {
                SetWaveform((int)IVWaveform.kInvertedTriangle);
            }
        }

        /// <summary>
        /// Handle carrot wave change.
        /// </summary>
        private void rbCarrot_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            if (!stopUpdates)
            {
                SetWaveform((int)IVWaveform.kCarrot);
            }
        }

        /// <summary>
        /// Handle inv carrot wave change.
        /// </summary>
        private void rbInvertedCarrot_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            if (!this.stopUpdates)
            {
                SetWaveform((int)IVWaveform.kInvertedCarrot);
            }
        }
        // end Radio button handlers


        /// <summary>
        /// Make sure the AC peak is valid
        /// </summary>
        private void tbACPeak_Validating(object sender, CancelEventArgs e)
        {
            // When the text fails Validation.IsPositive, the box is reset to the wiring's minimum.
            // e.Cancel is not set, so focus still moves on and the reset text is what the
            // validation-time binding then writes.
            if (!Validation.IsPositive(((TextBox)sender).Text))
            {
                ((TextBox)sender).Text = (cbWiring.SelectedIndex == 0) ? "0.00001" : "0.01";
                MessageBox.Show("AC Peak must be a non-negative value.");
            }
            else if (cbWiring.SelectedIndex == 0)
            {
                //4 wire
                double val = double.Parse(((TextBox)sender).Text);
                // The 4-wire range is 0.00001 to 100, with values outside it clamped to the nearer
                // end. For example, 150 becomes "100" and 0.000005 becomes "0.00001".
                if (val < 0.00001 || val > 100)
                {
                    MessageBox.Show("AC Amplitude must be between 10 nA and 100 mA");
                    if (val < 0.00001)
                    {
                        ((TextBox)sender).Text = "0.00001";
                    }
                    else
                    {
                        ((TextBox)sender).Text = "100";
                    }
                }
            }
            else
            {
                // 2-wire
                Double val = Double.Parse(((TextBox)sender).Text);
                // The 2-wire range is 0.01 to 10, clamped in the same way. For example, 25 becomes
                // "10".
                if (val < 0.01 || val > 10)
                {
                    MessageBox.Show("AC Amplitude must be between 10 mV and 10 V.");
                    if (val < 0.01)
                    {
                        ((TextBox)sender).Text = "0.01";
                    }
                    else
                    {
                        ((TextBox)sender).Text = "10";
                    }
                }
            }
        }

        /// <summary>
        /// Field validation handler
        /// </summary>
        private void tbSweepCount_Validating(System.Object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!Validation.IsGTZInt(((TextBox)sender).Text))
            {
                ((TextBox)sender).Text = "1";
                System.Windows.Forms.MessageBox.Show("Sweep count must be an integer value greater than zero.");
                // Unlike the amplitude check, this cancels validation, so focus stays in the box
                // after it is reset to "1".
                e.Cancel = true;
            }
        }


        /// <summary>
        /// Handle a change in the autorange checkbox.
        /// </summary>
        private void cbAutoRange_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            // Before the dialog is shown, the checkbox's bound value does not change the gain box
            // or label here. The sample handlers set the label's visibility themselves.
            if (!this.stopUpdates)
            {
                gainBox.Enabled = !cbAutoRange.Checked;
                lblGain.Visible = !cbAutoRange.Checked;
            }
        }

        // Events

        /// <summary>
        /// Enable updates once the dialog is shown.
        /// </summary>
        private void IVSeqDlg_Shown(System.Object sender, System.EventArgs e)
        {
            // From here on, control events write into measure.
            this.stopUpdates = false;
        }

        /// <summary>
        /// if closingCanceled == true, cancel close.  Used for invalid data in IVSeqDlg.
        /// </summary>
        private void IVSeqDlg_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Each true value blocks exactly one close attempt, because the flag is reset here. It
            // is a public field, so the code that sets it lives outside this class.
            if (closingCanceled)
            {
                e.Cancel = true;
                closingCanceled = false;
            }
        }


        private void label4_Click(object sender, EventArgs e)
        {

        }

        private void label5_Click(object sender, System.EventArgs e)
        {

        }
        #endregion

        /// <summary>
        /// Runs from the wiring combo's SelectedIndexChanged, both for user changes and when
        /// BindChannel's binding pushes a stored wiring.
        /// </summary>
        private void WiringChanged()
        {
            // The gain list always follows the wiring shown. While stopUpdates is set, for example
            // while bindings push a channel's stored WireSetup, nothing is written to measure.
            if (cbWiring.SelectedIndex == 0)
            {
                // 4-wire
                gainBox.Items.Clear();
                gainBox.Items.AddRange(new object[] { "4 V", "1.3 V", "0.4 V", "130 mV", "40 mV", "13 mV", "4.4 mV", "1.3 mV", "440 uV", "130 uV", "44 uV" });
                gainBox.Text = "4 V";
                // Setting the index raises gainBox_SelectedIndexChanged, so UpdateGain writes
                // range 0 for the new wiring into measure unless stopUpdates is set.
                gainBox.SelectedIndex = 0;
                ampLabel.Text = "mA";
                if (!stopUpdates)
                {
                    // A user switch to 4-wire turns drive feedback back on for the selected
                    // channel and lets the checkbox change it again.
                    measure.set_DisableDriveFeedback(measure.ChannelSelect, false);
                }
                cbDriveFeedback.Enabled = true;
            }
            else
            {
                // 2-wire
                gainBox.Items.Clear();
                gainBox.Items.AddRange(new object[] { "400 nA", "130 nA", "40 nA", "13 nA", "4 nA", "1.3 nA" });
                gainBox.Text = "400 nA";
                gainBox.SelectedIndex = 0;
                // The 2-wire limit is 10 V, so a larger mA value is cut down, in the box and in
                // measure, before the unit label changes to V.
                if (!stopUpdates && Double.Parse(tbACPeak.Text) > 10)
                {
                    tbACPeak.Text = "10";
                    measure.set_Amplitude(measure.ChannelSelect, 10);
                }
                ampLabel.Text = "V";
                if (!stopUpdates)
                {
                    measure.set_DisableDriveFeedback(measure.ChannelSelect, true);
                }
                // In 2-wire mode drive feedback is forced off for the channel above, and the
                // checkbox is locked so it cannot be changed back.
                cbDriveFeedback.Enabled = false;
            }
        }
    }
}
//namespace ETOOption

#pragma warning restore 1591
