/*
 * Hosts the option's application-wide state as a lazily created singleton that holds the hardware
 * object, the command repository, the loggers, the data grabber and every dialog. Startup must run
 * first: it stores the host window handle that StartForm parents each dialog to, creates the
 * console, logging, hardware, grabber and repository in that order, and only then are the lazy
 * dialog properties and GrabberCallback usable. Each dialog shown through StartForm is queued with
 * its NativeWindow wrapper so DeactivateApp can release and close them all. Dispose(true) runs
 * DeactivateApp, which tears everything down and clears the singleton so the next Instance() call
 * builds a fresh object.
 */
#region using

using System;
using System.Threading;
using System.Windows.Forms;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

#endregion

namespace ETOOption
{
   
    public partial class ACTApplication : IDisposable
    {

        /// <summary>
        /// Owns the sequence commands; EditSeqCommand looks commands up here and DeactivateApp
        /// disposes it.
        /// </summary>
        public CommandRepository measManager;
        /// <summary>
        /// The command being edited, handed to the console through EditSeqCommand;
        /// thePrototypeIndex is its prototype's index in measManager.
        /// </summary>
        public CommandParamsBase theMeasure;
        public int thePrototypeIndex = 0;
        /// <summary>
        /// measureEdited and measureCompleted are reset by EditSeqCommand and set by other code;
        /// EditSeqCommand blocks until measureCompleted is true, then reports success only if
        /// measureEdited is true.
        /// </summary>
        public Boolean measureEdited;
        public Boolean measureCompleted;
        /// <summary>
        /// While true, GrabberCallback leaves queued data with the grabber instead of passing it to
        /// logger.
        /// </summary>
        public Boolean autoRanging;
        public DataGrabber grabber = null;
        public ACTLogFile logger = null;

        //Options DLL connection
        public QdMultiVu pMultiVu = null;

        public ACTLog eventLogger = null;
        public ACTMainForm actConsoleDlg = null;
        public AboutDialog aboutDlg = null;
        public StatusCalculator statCalcDlg = null;
        public ACTMainForm actMain;

        private ETOOptionInterface _interface;
        private Boolean startupComplete;
        
        // private instances
        private SampleConfigurationDlg sampleDlg = null;
        private SampleInstallationWizard installDlg = null;
        private ETOBaseForm resistDlg = null;
        private SimpleResistanceDialog simpleResDlg = null;
        private DVDIDialog dvdiDlg = null;
        private IVDialog ivDlg = null;
        private ACT_HWBase actHW = null;
        private String defaultMapfilePath;
        private int lastFixedLoggerIndex;
        private bool actActivated = false;

        private static ACTApplication _instance = null;

        /// <summary>
        /// Host main window handle from Startup; StartForm wraps it as the owner of every dialog,
        /// so it must be set before any dialog is created.
        /// </summary>
        private int gHW;
        private int hOption;
        /// <summary>
        /// windows and forms are filled in step by StartForm and emptied together by KillForms.
        /// </summary>
        private readonly Queue<NativeWindow> windows;
        private readonly Queue<ETOBaseForm> forms;

        #region Startup methods

        /// <summary>
        /// Returns the shared instance, building it on first use; after DeactivateApp clears
        /// _instance the next call builds a new one.
        /// </summary>
        public static ACTApplication Instance()
        {
            if (_instance == null)
            {
                _instance = new ACTApplication();
            }
            return _instance;
        }

        /// <summary>
        /// Teardown order matters: the grabber is stopped first so it stops delivering data, each
        /// existing dialog is marked closable before KillForms closes it, and business objects are
        /// disposed only after the forms are gone.
        /// </summary>
        private void DeactivateApp()
        {
            // stop the grabber thread
            if (null != grabber) grabber.KillGrabbing();

            // put message in the log
            if (null != eventLogger) eventLogger.ShutdownLogging();

            // so that forms can be destroyed
            MakeFormsClosable();

            if (logger is IDisposable) ((IDisposable)logger).Dispose();

            // release memory for child forms
            this.eventLogger = null;
            // Releases the host-window wrappers before closing the forms so the host window handle
            // is not tied to the closed forms.
            KillForms();
            this.aboutDlg = null;
            this.statCalcDlg = null;
            this.actConsoleDlg = null;

            // release memory for business objects
            if (null != actHW) actHW.Dispose();
            if (null != pMultiVu) pMultiVu.Dispose();
            if (null != measManager) measManager.Dispose();
            if (null != theMeasure) theMeasure.Dispose();

            // clean up handle to grabber thread
            if (null != grabber) grabber.Dispose();

            // clean up ETO extension
            if (null != _interface) this._interface = null;

            // so that no one else can make use of this
            _instance = null;
        }

        /// <summary>
        /// Sets up the whole option under a lock on this instance; iface.hOption and mainhWnd are
        /// stored before anything else because the QdMultiVu connection and StartForm depend on
        /// them.
        /// </summary>
        public void Startup(ETOOptionInterface iface, int mainhWnd)
        {
            this.hOption = iface.hOption;
            pMultiVu = new QdMultiVu(this.hOption);
            startupComplete = false;
            actActivated = false;

            System.Threading.Monitor.Enter(this);
            if (!startupComplete)
            {
                // save the handle to QMAccessControl
                _interface = iface;
                gHW = mainhWnd;

                // veryify the existence of the file structure
                VerifyFileStructure();

                // Create child dialogs
                this.actConsoleDlg = new ACTMainForm();
                this.StartForm(actConsoleDlg);

                if (ETOOptionInterface.IsMpms3)
                {
                    // On MPMS3 systems the console is created and registered but kept hidden.
                    actConsoleDlg.Visible = false;
                }

                // create an object to handle event logging
                eventLogger = new ACTLog();
                IniFile initFile = new IniFile(ETOOptionInterface.baseDirectory + "\\Electrical Transport\\System\\" + "ETO.ini");
                // DebugMessagesOn comes from the Config section of ETO.ini and defaults to false
                // when the key is absent.
                eventLogger.DebugMessagesOn = initFile.GetValue("Config", "DebugMessagesOn", false);

                eventLogger.LogEvent((uint)LoggingSeverity.Status, "----------------------------------------");
                eventLogger.LogEvent((uint)LoggingSeverity.Status, "Electrical Transport Option Startup");

                Version versionInfo = Assembly.GetExecutingAssembly().GetName().Version;
                object[] args = new object[] { versionInfo.Major, versionInfo.Minor, versionInfo.Build, versionInfo.Revision };
                eventLogger.LogEvent((uint)LoggingSeverity.Status, String.Format("Release {0:D}.{1:D}.{2:D} Build {3:D}", args));

                actHW = Module1.CreateACT_HW();
                actHW.StartSystemOperation();

                // The console connects to its data source only after actHW has started system
                // operation.
                this.actConsoleDlg.ConnectToDataSource();

                // start the grabber object
                InitGrabber();

                measManager = new CommandRepository();

                startupComplete = true;

                eventLogger.LogEvent(0u, "Startup complete");
            }
            System.Threading.Monitor.Exit(this);
            // Keeps this instance reachable until the end of Startup, past the Monitor.Exit call.
            GC.KeepAlive(this);
        }

        public void RequestDialog(int dialogID)
        {
            this.actConsoleDlg.ShowChild(dialogID);
        }

        /// <summary>
        /// Loads a command for editing and blocks the caller until other code sets
        /// measureCompleted. A hSeqCmd of 0 means the command comes from the prototype for
        /// hMeasure; otherwise the existing sequence command is fetched. Returns 0 when
        /// measureEdited ends true, 1 otherwise.
        /// </summary>
        public int EditSeqCommand(int hMeasure, int hSeqCmd)
        {
            int editMeasureStatus = 1;

            CommandParamsBase theMeasure;
            if (hSeqCmd == 0)
            {
                theMeasure = measManager.GetPrototypeFromHandle(hMeasure);
            }
            else
            {
                theMeasure = measManager.GetSeqMeasureFromHandle(hSeqCmd);
            }
            int prototypeIndex = measManager.GetPrototypeIndexFromHandle(hMeasure);

            measureEdited = false;
            measureCompleted = false;
            this.theMeasure = theMeasure;
            thePrototypeIndex = prototypeIndex;

            actConsoleDlg.EditSequenceItem();

            if (!measureCompleted)
            {
                while (!measureCompleted) Thread.Sleep(500);
            }

            if (measureEdited)
            {
                editMeasureStatus = 0;
            }

            return editMeasureStatus;
        }

        public void LogMessage(uint severity, String message)
        {
            this.eventLogger.LogEvent(severity, message);
        }

        /// <summary>
        /// Shows the form owned by the host window through a NativeWindow wrapper around gHW, and
        /// queues both so KillForms can undo them.
        /// </summary>
        public void StartForm(ETOBaseForm form)
        {
            NativeWindow newWindow = new System.Windows.Forms.NativeWindow();
            newWindow.AssignHandle((IntPtr)gHW);
            form.Show(newWindow);
            windows.Enqueue(newWindow);
            forms.Enqueue(form);
        }

        #endregion

        #region Methods for Datagrabber

        /// <summary>
        /// Runs only when the grabber signals new data. Unless autoRanging is set, it drains the
        /// grabber's string lists into logger in arrival order and then calls raise_transHandler;
        /// while autoRanging, nothing is read or raised.
        /// </summary>
        public void GrabberCallback()
        {
            eventLogger.LogEvent((uint)LoggingSeverity.Debug, "Grabber Callback request");

            if (!autoRanging)
            {
                Queue<List<String>> newList = new Queue<List<String>>();
                grabber.GetDataStringLists(newList);

                if (newList.Count > 0)
                {
                    do
                    {
                        logger.AddDataList(newList.Dequeue());
                    } while (newList.Count > 0);
                }
                grabber.raise_transHandler();
            }
        }

        #endregion

        #region Properties end getters

        public ETOOptionInterface ACTInterface
        {
            get
            {
                return _interface;
            }
        }

        public SampleConfigurationDlg SampleConfigDlg
        {
            get
            {
                if (sampleDlg == null)
                {
                    sampleDlg = new SampleConfigurationDlg();
                    StartForm(sampleDlg);
                }
                return sampleDlg;
            }
        }

        public SampleInstallationWizard InstallationWizDlg
        {
            get
            {
                if (installDlg == null)
                {
                    installDlg = new SampleInstallationWizard();
                    StartForm(installDlg);
                }
                return installDlg;
            }
        }

        /// <summary>
        /// Creates or swaps the resistance dialog to match AdvancedUser: advanced users get
        /// ResistanceMeasurementDlg, others SimpleResistanceDialog. When the mode changes after
        /// creation, a new dialog of the other type is built and shown through StartForm, and it
        /// replaces the stored one.
        /// </summary>
        public ETOBaseForm ResistDlg
        {
            get
            {
                if (resistDlg == null)
                {
                    

                    if (_interface.AdvancedUser)
                    {
                        resistDlg = new ResistanceMeasurementDlg();
                    }
                    else
                    {
                        resistDlg = new SimpleResistanceDialog();
                    }

                    resistDlg.Visible = false;
                    StartForm(resistDlg);
                }
                else
                {
                    if (_interface.AdvancedUser)
                    {
                        if (resistDlg is SimpleResistanceDialog)
                        {
                            resistDlg = new ResistanceMeasurementDlg();
                            StartForm(resistDlg);
                        }
                    }
                    else
                    {
                        if (resistDlg is ResistanceMeasurementDlg)
                        {
                            resistDlg = new SimpleResistanceDialog();  
                            StartForm(resistDlg);
                        }
                    }
                }
                return resistDlg;
            }
        }

        public SimpleResistanceDialog SimpleResistance
        {
            get
            {
                if (simpleResDlg == null)
                {
                    simpleResDlg = new SimpleResistanceDialog();
                    simpleResDlg.Visible = false;
                    StartForm(simpleResDlg);
                }
                return simpleResDlg;
            }
        }

        public DVDIDialog DVDIDlg
        {
            get
            {
                if (dvdiDlg == null)
                {
                    dvdiDlg = new DVDIDialog();
                    dvdiDlg.Visible = false;
                    StartForm(dvdiDlg);
                }
                return dvdiDlg;
            }
        }

        public IVDialog IVDlg
        {
            get
            {
                if (ivDlg == null)
                {
                    ivDlg = new IVDialog();
                    ivDlg.Visible = false;
                    StartForm(ivDlg);
                }
                return ivDlg;
            }
        }

        public AboutDialog AboutDlg
        {
            get
            {
                if (aboutDlg == null)
                {
                    aboutDlg = new AboutDialog();
                    // Reads actHW.serialNo, so the first access must come after Startup has
                    // created actHW.
                    aboutDlg.SetACTSerial(actHW.serialNo);
                    aboutDlg.Visible = false;
                    StartForm(aboutDlg);
                }
                return aboutDlg;
            }
        }

        public StatusCalculator StatCalcDlg
        {
            get
            {
                if (statCalcDlg == null)
                {
                    statCalcDlg = new StatusCalculator();
                    statCalcDlg.Visible = false;
                    StartForm(statCalcDlg);
                }
                return statCalcDlg;
            }
        }

        public ACTLog EventLogger
        {
            get
            {
                // Returns a new ACTLog if none exists, so callers get a logger before Startup or
                // after DeactivateApp has cleared it.
                if (eventLogger == null)
                {
                    eventLogger = new ACTLog();
                }
                return eventLogger;
            }
        }

        public ACT_HWBase ACTHW
        {
            get
            {
                return actHW;
            }
        }

        public CommandRepository MeasureManager
        {
            get
            {
                return measManager;
            }
        }


        /// <summary>
        /// Reads and writes simCode on the stored interface, so it requires Startup to have stored
        /// one.
        /// </summary>
        public int Simulating
        {
            get
            {
                return _interface.simCode;
            }
            set
            {
                _interface.simCode = value;
            }
        }

        public String DefaultMapfilePath
        {
            get
            {
                return defaultMapfilePath;
            }
        }

        public int LastLoggerIndex
        {
            get
            {
                return lastFixedLoggerIndex;
            }
        }

        public int OptionHandle
        {
            get
            {
                return this.hOption;
            }
        }

        /// <summary>
        /// U1 marshalling makes this bool a single byte for COM callers.
        /// </summary>
        public Boolean ACTActivated
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return actActivated;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                actActivated = value;
            }
        }

        #endregion

        #region Constructors and Initializers

        /// <summary>
        /// Protected so instances come from Instance(). Reads DefaultQMAP from ETO.ini with a
        /// default path under baseDirectory, so ETOOptionInterface.baseDirectory must already be
        /// set.
        /// </summary>
        protected ACTApplication()
        {
            windows = new Queue<NativeWindow>();
            forms = new Queue<ETOBaseForm>();
            startupComplete = false;

            actConsoleDlg = null;
            sampleDlg = null;
            installDlg = null;
            resistDlg = null;
            dvdiDlg = null;
            ivDlg = null;
            aboutDlg = null;
            actActivated = false;
            
            IniFile initFile = new IniFile(ETOOptionInterface.baseDirectory + "\\Electrical Transport\\System\\" + "ETO.ini");
            defaultMapfilePath = initFile.GetValue("Config", "DefaultQMAP", ETOOptionInterface.baseDirectory + "\\Electrical Transport\\ETOQmapDefault.qmap");
        }

        /// <summary>
        /// Sets Closable on each dialog created so far, including the console; DeactivateApp calls
        /// it before KillForms closes the forms.
        /// </summary>
        protected void MakeFormsClosable()
        {
            if (this.actConsoleDlg != null)
            {
                this.actConsoleDlg.Closable = true;
            }
            if (this.sampleDlg != null)
            {
                this.sampleDlg.Closable = true;
            }
            if (this.resistDlg != null)
            {
                this.resistDlg.Closable = true;
            }
            if (this.simpleResDlg != null)
            {
                this.simpleResDlg.Closable = true;
            }
            if (this.installDlg != null)
            {
                this.installDlg.Closable = true;
            }
            if (this.ivDlg != null)
            {
                this.ivDlg.Closable = true;
            }
            if (this.dvdiDlg != null)
            {
                this.dvdiDlg.Closable = true;
            }
            if (this.aboutDlg != null)
            {
                this.aboutDlg.Closable = true;
            }
            if (this.statCalcDlg != null)
            {
                this.statCalcDlg.Closable = true;
            }
        }

        private void SetDlgsTopmost([MarshalAs(UnmanagedType.U1)] Boolean setting)
        {
        }

        #endregion

        #region Private methods and members

        private void KillForms()
        {
            foreach (NativeWindow window in windows)
            {
                window.ReleaseHandle();
            }
            windows.Clear();

            foreach (ETOBaseForm form in forms)
            {
                form.Close();
            }
            forms.Clear();
            windows.Clear();
        }

        private void VerifyFileStructure()
        {
            string optionFolder = ETOOptionInterface.baseDirectory + "\\Electrical Transport";
            if (!Directory.Exists(optionFolder)) 
                Directory.CreateDirectory(optionFolder);

            string systemFolder = optionFolder + "\\" + "System";
            if (!Directory.Exists(systemFolder)) 
                Directory.CreateDirectory(systemFolder);

            string logFolder = optionFolder + "\\" + "Log Files";
            if (!Directory.Exists(logFolder)) 
                Directory.CreateDirectory(logFolder);


            string dataFolder = ETOOptionInterface.baseDirectory + "\\Data";
            if (!Directory.Exists(dataFolder))
                Directory.CreateDirectory(dataFolder);

            string etoDataFolder = dataFolder + "\\" + "ETO";
            if (!Directory.Exists(etoDataFolder))
                Directory.CreateDirectory(etoDataFolder);
            

        }

        public String GetAppVersion()
        {
            Version versionInfo = Assembly.GetExecutingAssembly().GetName().Version;
            object[] args = new object[] { versionInfo.Major, versionInfo.Minor, versionInfo.Build, versionInfo.Revision };
            return String.Format("Release {0:D}.{1:D}.{2:D} Build {3:D}", args);
        }


        #endregion

        #region IDisposable Members

        /// <summary>
        /// Only the disposing path does work; with false nothing is torn down.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] Boolean i_disposing)
        {
            if (i_disposing)
            {
                DeactivateApp();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }

}
