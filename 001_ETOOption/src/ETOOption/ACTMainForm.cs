using System;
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
            ClientSize = new Size(284, 146);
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

        public void AddGrabberCallback()
        {
            throw new NotImplementedException();
        }

        public void RemoveGrabberCallback()
        {
            throw new NotImplementedException();
        }

        public void DataCallback(uint fragmentNo)
        {
            throw new NotImplementedException();
        }

        public void StartProgressBar(float estimate)
        {
            throw new NotImplementedException();
        }

        public void StopProgressBar()
        {
            throw new NotImplementedException();
        }

        public void StartSeqCheck()
        {
            throw new NotImplementedException();
        }

        public void StopSeqCheck()
        {
            throw new NotImplementedException();
        }
    }
}
