using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ElectricalTransport;

namespace ETOOption
{
    /// <summary>
    /// The option's console: shows which module the option talks to, opens the measurement
    /// dialogs and the option's other windows, and follows the running measurement.
    /// </summary>
    public class ACTMainForm : ETOBaseForm
    {
        private Label moduleLabel;
        private GroupBox measureGroup;
        private RadioButton[] measureSelect;
        private ListBox dataList;
        private ProgressBar measureProgress;
        private Timer progressTimer;
        private System.Threading.Timer seqCheckTimer;
        private ResistanceParams seqCheckParams;
        private ACT_HWBase actHW;
        private int currentMeasurementType = -1;
        private MeasureParamsBase currentMeasureParams;

        public ACTMainForm()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            string[] names = { "Resistance", "dV/dI", "I-V" };
            moduleLabel = new Label();
            measureGroup = new GroupBox();
            measureSelect = new RadioButton[names.Length];
            dataList = new ListBox();
            measureProgress = new ProgressBar();
            progressTimer = new Timer();
            SuspendLayout();
            moduleLabel.Location = new Point(12, 9);
            moduleLabel.Size = new Size(260, 20);
            measureGroup.Location = new Point(12, 34);
            measureGroup.Size = new Size(260, 100);
            measureGroup.Text = "Measurement";
            for (int i = 0; i < names.Length; i++)
            {
                measureSelect[i] = new RadioButton();
                measureSelect[i].Location = new Point(12, 20 + 24 * i);
                measureSelect[i].Size = new Size(200, 22);
                measureSelect[i].Text = names[i];
                measureSelect[i].Click += measureSelect_Click;
                measureGroup.Controls.Add(measureSelect[i]);
            }
            measureProgress.Location = new Point(12, 142);
            measureProgress.Size = new Size(260, 16);
            progressTimer.Interval = 100;
            progressTimer.Tick += progressTimer_Tick;
            dataList.Location = new Point(12, 166);
            dataList.Size = new Size(260, 108);
            ClientSize = new Size(284, 282);
            Controls.Add(dataList);
            Controls.Add(measureProgress);
            Controls.Add(moduleLabel);
            Controls.Add(measureGroup);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            Name = "ACTMainForm";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            Location = new Point(560, 100);
            Text = "ETO Console";
            ResumeLayout(false);
        }

        /// <summary>
        /// Connects the console to the module that Startup created.
        /// </summary>
        public void ConnectToDataSource()
        {
            actHW = ACTApplication.Instance().ACTHW;
            moduleLabel.Text = actHW.Simulating() ? "Module: simulated" : "Module: serial number " + actHW.serialNo;
        }

        /// <summary>
        /// Shows window dialogID of the option's menu: 0 sample configuration, 1 resistance,
        /// 2 dV/dI, 3 I-V, 4 sample installation wizard, 5 status calculator, 6 event log.
        /// </summary>
        public void ShowChild(int dialogID)
        {
            ACTApplication app = ACTApplication.Instance();
            Form child;
            switch (dialogID)
            {
                case 0:
                    child = app.SampleConfigDlg;
                    break;
                case 1:
                    child = app.ResistDlg;
                    break;
                case 2:
                    child = app.DVDIDlg;
                    break;
                case 3:
                    child = app.IVDlg;
                    break;
                case 4:
                    child = app.InstallationWizDlg;
                    break;
                case 5:
                    child = app.StatCalcDlg;
                    break;
                default:
                    app.EventLogger.ShowLog();
                    return;
            }
            child.Visible = true;
            child.BringToFront();
        }

        /// <summary>
        /// Clears the measurement choice once its dialog has been closed.
        /// </summary>
        public void RestoreMeasurementSelect()
        {
            foreach (RadioButton select in measureSelect)
            {
                select.Checked = false;
            }
        }

        private void measureSelect_Click(object sender, EventArgs e)
        {
            ShowChild(1 + Array.IndexOf(measureSelect, sender));
        }

        /// <summary>
        /// The kind of measurement running (MeasurementType).
        /// </summary>
        public int CurrentMeasurementType
        {
            set
            {
                currentMeasurementType = value;
            }
        }

        public MeasureParamsBase CurrentMeasureParams
        {
            set
            {
                currentMeasureParams = value;
            }
        }

        /// <summary>
        /// Opens the sequence editor of ACTApplication.thePrototypeIndex for theMeasure: OK marks
        /// the command edited, Cancel puts its settings back. Runs on the console's thread; a host
        /// calling from another thread waits in EditSeqCommand until measureCompleted is set.
        /// </summary>
        public void EditSequenceItem()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(EditSequenceItem));
                return;
            }
            ACTApplication app = ACTApplication.Instance();
            Form editor = null;
            try
            {
                switch (app.thePrototypeIndex)
                {
                    case 0:
                        NewDatafileDlg datafileDlg = new NewDatafileDlg();
                        datafileDlg.BindMeasure(app.theMeasure);
                        editor = datafileDlg;
                        break;
                    case 1:
                        ResistanceSeqMeasurementDlg resistanceDlg = new ResistanceSeqMeasurementDlg();
                        resistanceDlg.BindMeasure(app.theMeasure);
                        editor = resistanceDlg;
                        break;
                    case 2:
                        DVDISeqDlg dvdiDlg = new DVDISeqDlg();
                        dvdiDlg.BindMeasure(app.theMeasure);
                        editor = dvdiDlg;
                        break;
                    case 3:
                        IVSeqDlg ivDlg = new IVSeqDlg();
                        ivDlg.BindMeasure(app.theMeasure);
                        editor = ivDlg;
                        break;
                    case 4:
                        LogCommentDlg commentDlg = new LogCommentDlg();
                        commentDlg.BindMeasure(app.theMeasure);
                        editor = commentDlg;
                        break;
                    default:
                        return;
                }
                // The editors write into theMeasure as the user types; its file string restores it.
                string before = app.theMeasure.GetFileString();
                if (editor.ShowDialog() == DialogResult.OK)
                {
                    app.measureEdited = true;
                }
                else
                {
                    app.theMeasure.ParseCommandString(before.Substring(before.IndexOf(' ') + 1));
                }
            }
            finally
            {
                if (editor != null)
                {
                    editor.Dispose();
                }
                app.measureCompleted = true;
            }
        }

        /// <summary>
        /// Feeds the module's data-ready events to the data grabber, which grabs a row for each
        /// channel it is retrieving. Calling it again keeps a single subscription.
        /// </summary>
        public void AddGrabberCallback()
        {
            DataGrabber grabber = ACTApplication.Instance().grabber;
            actHW.OnTypedReady -= grabber.TypedDataWaitingCallback;
            actHW.OnTypedReady += grabber.TypedDataWaitingCallback;
        }

        public void RemoveGrabberCallback()
        {
            actHW.OnTypedReady -= ACTApplication.Instance().grabber.TypedDataWaitingCallback;
        }

        /// <summary>
        /// The grabber has new data of channel fragmentNo: the console lists the latest value of
        /// each logged item. Runs on the grabber's thread, so the list is filled on the console's.
        /// </summary>
        public void DataCallback(uint fragmentNo)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new TypedDataRetrievedHandler(DataCallback), fragmentNo);
                return;
            }
            DataGrabber grabber = ACTApplication.Instance().grabber;
            List<string> values = new List<string>();
            grabber.GetDataStringList(values);
            dataList.BeginUpdate();
            dataList.Items.Clear();
            dataList.Items.Add(string.Format("Ch. {0:D} data", fragmentNo + 1));
            string name = null;
            for (int i = 0; i < values.Count; i++)
            {
                if (values[i] != "" && grabber.GetItemName(i, ref name))
                {
                    dataList.Items.Add(name + ": " + values[i]);
                }
            }
            dataList.EndUpdate();
        }

        /// <summary>
        /// Fills the progress bar over the estimated measure time in seconds.
        /// </summary>
        public void StartProgressBar(float estimate)
        {
            BeginInvoke((MethodInvoker)delegate
            {
                measureProgress.Maximum = Math.Max(1, (int)(estimate * 10));
                measureProgress.Value = 0;
                progressTimer.Start();
            });
        }

        public void StopProgressBar()
        {
            BeginInvoke((MethodInvoker)delegate
            {
                progressTimer.Stop();
                measureProgress.Value = 0;
            });
        }

        private void progressTimer_Tick(object sender, EventArgs e)
        {
            if (measureProgress.Value < measureProgress.Maximum)
            {
                measureProgress.Value++;
            }
        }

        /// <summary>
        /// While a sequence holds the resistance excitation on, checks every second that the
        /// sequence still runs; once it has ended, the excitation is turned off.
        /// </summary>
        public void StartSeqCheck()
        {
            StopSeqCheck();
            seqCheckParams = currentMeasureParams as ResistanceParams;
            seqCheckTimer = new System.Threading.Timer(SeqCheck, null, 1000, 1000);
        }

        public void StopSeqCheck()
        {
            System.Threading.Timer timer = seqCheckTimer;
            seqCheckTimer = null;
            if (timer != null)
            {
                timer.Dispose();
            }
        }

        private void SeqCheck(object state)
        {
            ACTApplication app = ACTApplication.Instance();
            ResistanceParams resParams = seqCheckParams;
            if (seqCheckTimer == null || resParams == null || app.pMultiVu.GetMacroState() != 0)
            {
                return;
            }
            StopSeqCheck();
            app.LogMessage(0, "Sequence ended, turning the resistance excitation off.");
            MeasurementHandler.Instance.EnqueueMeasureRequest(delegate
            {
                resParams.excitationPersistant[0] = false;
                resParams.excitationPersistant[1] = false;
                (resParams.command as MeasureBase).ResetMeasureParameters();
            });
        }
    }
}
