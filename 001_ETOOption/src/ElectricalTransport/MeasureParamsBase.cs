/*
 * Holds the measurement settings for two channels, with index 0 for channel 1 and index 1 for
 * channel 2, as an abstract base for concrete measure parameter types. Each setting is reachable
 * through an indexed get_/set_ method pair and through per-channel properties, many of which raise
 * OnPropertyChanged so bound views refresh. Live run state, such as measure number, countdown and
 * status, is read from the inherited command object cast to MeasureBase, and the start guards ask
 * MeasurementHandler.Instance whether a measure or sequence is already running. The copy
 * constructor and op_Assign copy the same set of settings and clear every dirty flag. Channel
 * selection and wire setup are read and written under a lock on the instance.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace ElectricalTransport
{
    /// <summary>
    /// Concrete subclasses supply the run, stop, abort, string and parse members declared abstract
    /// below, and inherit all per-channel storage and binding properties from here.
    /// </summary>
    public abstract class MeasureParamsBase : CommandParamsBase
    {
        #region member declaration
        /// <summary>
        /// Hardware object taken from Globals.app.ACTHW in the default constructor only; the copy
        /// constructor and op_Assign leave it untouched.
        /// </summary>
        protected ACT_HWBase actHW;
        /// <summary>
        /// Every per-channel array here has length 2, so an idx or ch other than 0 or 1 throws
        /// IndexOutOfRangeException in the accessors below.
        /// </summary>
        protected int[] measureCount;
        protected bool[] continuousMeasure;
        protected bool[] excitationOn;
        protected int[] range;
        protected Single[] freq;
        protected Single[] amp;
        protected Single[] dcAmplitude;
        protected Single[] avgTime;
        protected bool[] autoRange;
        protected int[] preampConfig;
        protected int[] pgaGain;
        protected int[] moduleGain;
        protected bool[] disableDriveFeedback;
        /// <summary>
        /// Written through the PresentRangeSetting indexer, which raises notifications; neither the
        /// copy constructor nor op_Assign copies it, so a copied object starts with zeros here.
        /// </summary>
        protected int[] presentRangeSetting;
        /// <summary>
        /// Neither constructor assigns this, so it starts false, and neither the copy constructor
        /// nor op_Assign copies it.
        /// </summary>
        protected bool autoSave;
        protected string mapfilePath;
        /// <summary>
        /// Exposed as DataMask; the default constructor sets it to 0 and both copy paths copy it.
        /// </summary>
        protected int datafileMask;
        /// <summary>
        /// One dirty-flag array per setting, each with two channel entries; both constructors and
        /// op_Assign reset every entry to false.
        /// </summary>
        protected bool[] measureCountDirty;
        protected bool[] continuousMeasureDirty;
        protected bool[] excitationOnDirty;
        protected bool[] rangeDirty;
        protected bool[] freqDirty;
        protected bool[] ampDirty;
        protected bool[] avgTimeDirty;
        protected bool[] autoRangeDirty;
        protected bool[] preampConfigDirty;
        protected bool[] pgaGainDirty;
        protected bool[] moduleGainDirty;
        /// <summary>
        /// One signed byte per channel, read and written under a lock on this instance;
        /// set_WireSetup keeps at most one channel at setup 1.
        /// </summary>
        protected sbyte[] m_wireSetup;
        /// <summary>
        /// Value 0 means channel 1 is selected; Channel1Selected treats any other value as channel
        /// 1 not selected.
        /// </summary>
        protected int m_selectedChannel;
        #endregion

        #region abstract members
        /// <summary>
        /// Re-declaring these inherited members as abstract override forces every concrete subclass
        /// to implement them, even if CommandParamsBase gives them a body.
        /// </summary>
        public abstract override int RunSeqCommand(string @params);
        public abstract override int RunMeasure();
        public abstract override void StopMeasure();
        public abstract override int AbortMeasure(int queryAbort);
        public abstract override string GetFileString();
        public abstract override string GetEditorString();
        public abstract override int ParseCommandString(string cmd);
        #endregion

        #region ctors & dtors

        /// <summary>
        /// copy constructor
        /// </summary>
        public MeasureParamsBase(MeasureParamsBase a)
            : base()
        {
            // Allocates fresh arrays instead of sharing those of a, so later edits to either
            // object do not reach the other; a must be non-null and its arrays must have at least
            // two entries.
            this.measureCount = new int[2];
            this.continuousMeasure = new bool[2];
            this.excitationOn = new bool[2];
            this.range = new int[2];
            this.freq = new float[2];
            this.amp = new float[2];
            this.dcAmplitude = new float[2];
            this.avgTime = new float[2];
            this.autoRange = new bool[2];
            this.preampConfig = new int[2];
            this.pgaGain = new int[2];
            this.moduleGain = new int[2];
            this.disableDriveFeedback = new bool[2];
            this.presentRangeSetting = new int[2];
            this.m_wireSetup = new sbyte[2];

            this.measureCountDirty = new bool[2];
            this.continuousMeasureDirty = new bool[2];
            this.excitationOnDirty = new bool[2];
            this.rangeDirty = new bool[2];
            this.freqDirty = new bool[2];
            this.ampDirty = new bool[2];
            this.avgTimeDirty = new bool[2];
            this.autoRangeDirty = new bool[2];
            this.preampConfigDirty = new bool[2];
            this.pgaGainDirty = new bool[2];
            this.moduleGainDirty = new bool[2];

            // Dirty flags start cleared while the settings are copied channel by channel;
            // presentRangeSetting is allocated but not copied, so it keeps its zero values.
            for (int ch = 0; ch < 2; ch++)
            {
                this.measureCountDirty[ch] = false;
                this.continuousMeasureDirty[ch] = false;
                this.excitationOnDirty[ch] = false;
                this.rangeDirty[ch] = false;
                this.freqDirty[ch] = false;
                this.ampDirty[ch] = false;
                this.avgTimeDirty[ch] = false;
                this.autoRangeDirty[ch] = false;
                this.preampConfigDirty[ch] = false;
                this.pgaGainDirty[ch] = false;
                this.moduleGainDirty[ch] = false;

                this.measureCount[ch] = a.measureCount[ch];
                this.continuousMeasure[ch] = a.continuousMeasure[ch];
                this.excitationOn[ch] = a.excitationOn[ch];
                this.range[ch] = a.range[ch];
                this.freq[ch] = a.freq[ch];
                this.amp[ch] = a.amp[ch];
                this.dcAmplitude[ch] = a.dcAmplitude[ch];
                this.avgTime[ch] = a.avgTime[ch];
                this.autoRange[ch] = a.autoRange[ch];
                this.preampConfig[ch] = a.preampConfig[ch];
                this.pgaGain[ch] = a.pgaGain[ch];
                this.moduleGain[ch] = a.moduleGain[ch];
                this.disableDriveFeedback[ch] = a.disableDriveFeedback[ch];
                this.m_wireSetup[ch] = a.m_wireSetup[ch];
            }

            // Strings are immutable, so sharing the reference with a is enough for the map path.
            this.mapfilePath = a.mapfilePath;
            this.datafileMask = a.datafileMask;
        }

        /// <summary>
        /// default constructor
        /// </summary>
        public MeasureParamsBase()
            : base()
        {
            // Builds a parameter set with built-in defaults, then binds to the application's
            // hardware object.
            this.measureCount = new int[2];
            this.continuousMeasure = new bool[2];
            this.excitationOn = new bool[2];
            this.range = new int[2];
            this.freq = new float[2];
            this.amp = new float[2];
            this.dcAmplitude = new float[2];
            this.avgTime = new float[2];
            this.autoRange = new bool[2];
            this.preampConfig = new int[2];
            this.pgaGain = new int[2];
            this.moduleGain = new int[2];
            this.disableDriveFeedback = new bool[2];
            this.presentRangeSetting = new int[2];
            this.m_wireSetup = new sbyte[2];

            // Per-channel defaults: amplitude 10, averaging time 1, frequency 10, preamp config 1,
            // DC amplitude 0, wire setup 0 and auto range off; range, measure count and gains keep
            // their zero defaults.
            for (int i = 0; i < 2; i++)
            {
                this.amp[i] = 10.0f;
                this.avgTime[i] = 1.0f;
                this.presentRangeSetting[i] = 0;
                this.freq[i] = 10;
                this.preampConfig[i] = 1;
                this.dcAmplitude[i] = 0.0f;
                this.m_wireSetup[i] = 0;
                this.autoRange[i] = false;
            }

            // Relies on ETOOption.ETOOptionInterface.baseDirectory being set before any instance
            // is built; the file name is appended after a backslash.
            this.mapfilePath = ETOOption.ETOOptionInterface.baseDirectory + "\\default_ETO.qmap";
            this.datafileMask = 0;

            this.measureCountDirty = new bool[2];
            this.continuousMeasureDirty = new bool[2];
            this.excitationOnDirty = new bool[2];
            this.rangeDirty = new bool[2];
            this.freqDirty = new bool[2];
            this.ampDirty = new bool[2];
            this.avgTimeDirty = new bool[2];
            this.autoRangeDirty = new bool[2];
            this.preampConfigDirty = new bool[2];
            this.pgaGainDirty = new bool[2];
            this.moduleGainDirty = new bool[2];
            this.disableDriveFeedback = new bool[2];
            for (int ch = 0; ch < 2; ch++)
            {
                this.measureCountDirty[ch] = false;
                this.continuousMeasureDirty[ch] = false;
                this.excitationOnDirty[ch] = false;
                this.rangeDirty[ch] = false;
                this.freqDirty[ch] = false;
                this.ampDirty[ch] = false;
                this.avgTimeDirty[ch] = false;
                this.autoRangeDirty[ch] = false;
                this.preampConfigDirty[ch] = false;
                this.pgaGainDirty[ch] = false;
                this.moduleGainDirty[ch] = false;
            }

            // Globals.app must already exist when this constructor runs, or reading ACTHW throws.
            this.actHW = Globals.app.ACTHW;
        }

        #endregion
        #region member functions

        /// <summary>
        /// Hides the base op_Assign with new, so which version runs depends on the static type of
        /// the reference used. Unlike the copy constructor it writes into the existing arrays, so
        /// any code holding these array references sees the new values. Returns this so calls can
        /// be chained.
        /// </summary>
        public new MeasureParamsBase op_Assign(MeasureParamsBase b)
        {
            // Assigning an object to itself returns at once, which leaves its dirty flags as they
            // were.
            if (b == this)
            {
                return this;
            }

            // Copies the same fields as the copy constructor; actHW, autoSave and
            // presentRangeSetting keep this object's own values.
            for (int ch = 0; ch < 2; ch++)
            {
                this.measureCountDirty[ch] = false;
                this.continuousMeasureDirty[ch] = false;
                this.excitationOnDirty[ch] = false;
                this.rangeDirty[ch] = false;
                this.freqDirty[ch] = false;
                this.ampDirty[ch] = false;
                this.avgTimeDirty[ch] = false;
                this.autoRangeDirty[ch] = false;
                this.preampConfigDirty[ch] = false;
                this.pgaGainDirty[ch] = false;
                this.moduleGainDirty[ch] = false;
                this.measureCount[ch] = b.measureCount[ch];
                this.continuousMeasure[ch] = b.continuousMeasure[ch];
                this.excitationOn[ch] = b.excitationOn[ch];
                this.range[ch] = b.range[ch];
                this.freq[ch] = b.freq[ch];
                this.amp[ch] = b.amp[ch];
                this.dcAmplitude[ch] = b.dcAmplitude[ch];
                this.avgTime[ch] = b.avgTime[ch];
                this.autoRange[ch] = b.autoRange[ch];
                this.preampConfig[ch] = b.preampConfig[ch];
                this.pgaGain[ch] = b.pgaGain[ch];
                this.moduleGain[ch] = b.moduleGain[ch];
                this.disableDriveFeedback[ch] = b.disableDriveFeedback[ch];
                this.m_wireSetup[ch] = b.m_wireSetup[ch];
            }
            this.mapfilePath = b.mapfilePath;
            this.datafileMask = b.datafileMask;

            return this;
        }

        /// <summary>
        /// Returns true and shows a blocking message box only when a plain measure is running;
        /// while a sequence measure runs the condition is false, so that case is left to
        /// CheckSequenceMeasureRunning.
        /// </summary>
        public bool CheckMeasureRunning()
        {
            bool measureRunning = false;
            if (MeasurementHandler.Instance.MeasureRunning && !MeasurementHandler.Instance.SequenceMeasureRunning)
            {
                MessageBox.Show("A sequence may not be started while a measure is running.");
                measureRunning = true;
            }
            return measureRunning;
        }

        /// <summary>
        /// Returns true and shows a blocking message box whenever MeasurementHandler reports a
        /// running sequence measure; otherwise returns false without any UI.
        /// </summary>
        public bool CheckSequenceMeasureRunning()
        {
            bool seqMeasureRunning = false;
            if (MeasurementHandler.Instance.SequenceMeasureRunning)
            {
                MessageBox.Show("A new measure may not be started while a sequence measure is running.");
                seqMeasureRunning = true;
            }
            return seqMeasureRunning;
        }

        /// <summary>
        /// Same test as CheckSequenceMeasureRunning but without a message box, for callers that
        /// only need the state.
        /// </summary>
        public bool IsSeqMeasureRunning()
        {
            return MeasurementHandler.Instance.SequenceMeasureRunning;
        }

        /// <summary>
        /// Indexed accessors take 0 for channel 1 and 1 for channel 2.
        /// </summary>
        public int get_MeasureCount(int idx)
        {
            return (this.measureCount[idx]);
        }

        public void set_MeasureCount(int idx, int count)
        {
            // The value is stored before notification, so an out-of-range idx throws here and
            // raises nothing.
            this.measureCount[idx] = count;

            // Only idx 0 and 1 reach a notification; set_MeasureCount(0, 5) stores 5 and announces
            // MeasureCount1.
            if (idx == 0)
            {
                OnPropertyChanged("MeasureCount1");
            }
            else if (idx == 1)
            {
                OnPropertyChanged("MeasureCount2");
            }
        }

        /// <summary>
        /// This property's setter stores the value without raising OnPropertyChanged, while
        /// set_MeasureCount(0, ...) does raise it.
        /// </summary>
        public int MeasureCount1
        {
            set
            {
                this.measureCount[0] = value;
            }
            get
            {
                return (this.measureCount[0]);
            }
        }

        public int MeasureCount2
        {
            set
            {
                this.measureCount[1] = value;
            }
            get
            {
                return (this.measureCount[1]);
            }
        }

        /// <summary>
        /// The indexed setter is a plain store with no notification; the ContinuousMeasure1 and
        /// ContinuousMeasure2 properties raise one. The same split holds for excitation, range,
        /// frequency, amplitude, averaging time, auto range and preamp config below.
        /// </summary>
        public bool get_ContinuousMeasure(int idx)
        {
            return (this.continuousMeasure[idx]);
        }

        public void set_ContinuousMeasure(int idx, bool val)
        {
            this.continuousMeasure[idx] = val;
        }

        public bool ContinuousMeasure1
        {
            // MarshalAs U1 makes the bool cross an interop boundary as a single byte.
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.continuousMeasure[0]);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.continuousMeasure[0] = value;
                OnPropertyChanged("ContinuousMeasure1");
            }
        }

        public bool ContinuousMeasure2
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.continuousMeasure[1]);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.continuousMeasure[1] = value;
                OnPropertyChanged("ContinuousMeasure2");
            }
        }

        public bool get_ExcitationOn(int idx)
        {
            return (this.excitationOn[idx]);
        }

        public void set_ExcitationOn(int idx, bool val)
        {
            this.excitationOn[idx] = val;
        }

        public bool ExcitationOn1
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.excitationOn[0]);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.excitationOn[0] = value;
                OnPropertyChanged("ExcitationOn1");
            }
        }

        public bool ExcitationOn2
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.excitationOn[1]);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.excitationOn[1] = value;
                OnPropertyChanged("ExcitationOn2");
            }
        }

        /// <summary>
        /// Range index per channel; RangeToGainStr turns values 0 to 10 into a gain label.
        /// </summary>
        public int get_Range(int idx)
        {
            return (this.range[idx]);
        }

        public void set_Range(int idx, int val)
        {
            this.range[idx] = val;
        }

        public int Range1
        {
            set
            {
                this.range[0] = value;
                OnPropertyChanged("Range1");
            }
            get
            {
                return (this.range[0]);
            }
        }

        public int Range2
        {
            set
            {
                this.range[1] = value;
                OnPropertyChanged("Range2");
            }
            get
            {
                return (this.range[1]);
            }
        }

        /// <summary>
        /// Frequency is stored as a Single per channel; the default constructor sets 10 on both.
        /// </summary>
        public Single get_Frequency(int idx)
        {
            return (this.freq[idx]);
        }

        public void set_Frequency(int idx, Single val)
        {
            this.freq[idx] = val;
        }

        public Single Frequency1
        {
            set
            {
                this.freq[0] = value;
                OnPropertyChanged("Frequency1");
            }
            get
            {
                Single val = this.freq[0];
                return val;
            }
        }

        public Single Frequency2
        {
            set
            {
                this.freq[1] = value;
                OnPropertyChanged("Frequency2");
            }
            get
            {
                Single val = this.freq[1];
                return val;
            }
        }

        /// <summary>
        /// Amplitude per channel, defaulting to 10 in the default constructor.
        /// </summary>
        public Single get_Amplitude(int idx)
        {
            return (this.amp[idx]);
        }

        public void set_Amplitude(int idx, Single val)
        {
            this.amp[idx] = val;
        }

        public Single Amplitude1
        {
            set
            {
                this.amp[0] = value;
                OnPropertyChanged("Amplitude1");
            }
            get
            {
                Single val = this.amp[0];
                return val;
            }
        }

        public Single Amplitude2
        {
            set
            {
                this.amp[1] = value;
                OnPropertyChanged("Amplitude2");
            }
            get
            {
                Single val = this.amp[1];
                return val;
            }
        }

        /// <summary>
        /// Averaging time per channel, defaulting to 1 in the default constructor.
        /// </summary>
        public Single get_AveragingTime(int idx)
        {
            return (this.avgTime[idx]);
        }

        public void set_AveragingTime(int idx, Single val)
        {
            this.avgTime[idx] = val;
        }

        public Single AveragingTime1
        {
            set
            {
                this.avgTime[0] = value;
                OnPropertyChanged("AveragingTime1");
            }
            get
            {
                Single val = this.avgTime[0];
                return val;
            }
        }

        public Single AveragingTime2
        {
            set
            {
                this.avgTime[1] = value;
                OnPropertyChanged("AveragingTime2");
            }
            get
            {
                Single val = this.avgTime[1];
                return val;
            }
        }

        /// <summary>
        /// Auto-range flag per channel, off by default.
        /// </summary>
        public bool get_AutoRange(int idx)
        {
            return (this.autoRange[idx]);
        }

        public void set_AutoRange(int idx, bool val)
        {
            this.autoRange[idx] = val;
        }

        public bool AutoRange1
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.autoRange[0] = value;
                OnPropertyChanged("AutoRange1");
            }
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.autoRange[0]);
            }
        }

        public bool AutoRange2
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.autoRange[1] = value;
                OnPropertyChanged("AutoRange2");
            }
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.autoRange[1]);
            }
        }

        /// <summary>
        /// Preamp configuration per channel, defaulting to 1 in the default constructor.
        /// </summary>
        public int get_PreampConfig(int idx)
        {
            return (this.preampConfig[idx]);
        }

        public void set_PreampConfig(int idx, int val)
        {
            this.preampConfig[idx] = val;
        }

        public int PreampConfig1
        {
            set
            {
                this.preampConfig[0] = value;
                OnPropertyChanged("PreampConfig1");
            }
            get
            {
                return (this.preampConfig[0]);
            }
        }

        public int PreampConfig2
        {
            set
            {
                this.preampConfig[1] = value;
                OnPropertyChanged("PreampConfig2");
            }
            get
            {
                return (this.preampConfig[1]);
            }
        }

        /// <summary>
        /// DC amplitude has no notification on any path: neither the indexed setter nor the
        /// DCAmplitudeCh1 and DCAmplitudeCh2 setters raise OnPropertyChanged.
        /// </summary>
        public Single get_DCAmplitude(int ch)
        {
            return this.dcAmplitude[ch];
        }

        public void set_DCAmplitude(int ch, Single amp)
        {
            this.dcAmplitude[ch] = amp;
        }

        public Single DCAmplitudeCh1
        {
            get
            {
                Single val = this.dcAmplitude[0];
                return val;
            }
            set
            {
                this.dcAmplitude[0] = value;
            }
        }

        public Single DCAmplitudeCh2
        {
            get
            {
                Single val = this.dcAmplitude[1];
                return val;
            }
            set
            {
                this.dcAmplitude[1] = value;
            }
        }

        /// <summary>
        /// Drive-feedback flags follow the DC amplitude pattern: indexed and per-channel setters
        /// both store without notification.
        /// </summary>
        public bool get_DisableDriveFeedback(int idx)
        {
            return (this.disableDriveFeedback[idx]);
        }

        public void set_DisableDriveFeedback(int idx, bool bVal)
        {
            this.disableDriveFeedback[idx] = bVal;
        }

        public bool DisableDriveFeedbackCh1
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.disableDriveFeedback[0]);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.disableDriveFeedback[0] = value;
            }
        }

        public bool DisableDriveFeedbackCh2
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.disableDriveFeedback[1]);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.disableDriveFeedback[1] = value;
            }
        }

        /// <summary>
        /// PGA and module gains have only indexed accessors, with no per-channel properties and no
        /// notification.
        /// </summary>
        public int get_PGAGain(int idx)
        {
            return (this.pgaGain[idx]);
        }

        public void set_PGAGain(int idx, int val)
        {
            this.pgaGain[idx] = val;
        }

        public int get_ModuleGain(int idx)
        {
            return (this.moduleGain[idx]);
        }

        public void set_ModuleGain(int idx, int val)
        {
            this.moduleGain[idx] = val;
        }

        /// <summary>
        /// Single flag for both channels, announced as AutoSave on every set.
        /// </summary>
        public bool AutoSave
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (this.autoSave);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.autoSave = value;
                OnPropertyChanged("AutoSave");
            }
        }

        /// <summary>
        /// GUI Mapping file full path
        /// </summary>
        public string MapFile
        {
            get
            {
                return (this.mapfilePath);
            }

            set
            {
                this.mapfilePath = value;
                OnPropertyChanged("MapFile");
            }
        }

        /// <summary>
        /// Result data saving options
        /// </summary>
        public int DataMask
        {
            get
            {
                return (this.datafileMask);
            }

            set
            {
                this.datafileMask = value;
                OnPropertyChanged("DataMask");
            }
        }

        /// <summary>
        /// Reads and writes take Monitor on this instance, the same lock used by Channel1Selected
        /// and the wire-setup accessors, so these cannot interleave with each other.
        /// </summary>
        public int ChannelSelect
        {
            get
            {
                int val;

                Monitor.Enter(this);
                val = m_selectedChannel;
                Monitor.Exit(this);

                return val;
            }
            set
            {
                Monitor.Enter(this);
                m_selectedChannel = value;
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Getter is true only when the selected channel is 0; a ChannelSelect value of 2 reads as
        /// false here.
        /// </summary>
        public bool Channel1Selected
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool val;

                Monitor.Enter(this);
                val = (m_selectedChannel == 0);
                Monitor.Exit(this);
                return val;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                int val;

                Monitor.Enter(this);
                // Setting true selects channel index 0 and setting false selects 1, so there is no
                // way to pick any other index through this property.
                val = (value == true) ? 0 : 1;
                m_selectedChannel = val;
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// IndexerName changes the indexer's metadata name from Item to PresentRangeSetting, so
        /// tools that see properties by name see PresentRangeSetting.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("PresentRangeSetting")]
        public int this[int idx]
        {
            get
            {
                int val = presentRangeSetting[idx];
                return val;
            }
            set
            {
                // The array write happens first, so an idx outside 0..1 throws before any
                // notification.
                this.presentRangeSetting[idx] = value;

                // Index 0 raises PresentRangeSettingCh1 and any other valid index, that is 1,
                // raises PresentRangeSettingCh2.
                if (idx == 0)
                {
                    OnPropertyChanged("PresentRangeSettingCh1");
                }
                else
                {
                    OnPropertyChanged("PresentRangeSettingCh2");
                }
            }
        }

        /// <summary>
        /// The setter goes through the indexer so the change notification fires; the getter reads
        /// the array directly.
        /// </summary>
        public int PresentRangeSettingCh1
        {
            set
            {
                this[0] = value;
            }
            get
            {
                return (this.presentRangeSetting[0]);
            }
        }

        public int PresentRangeSettingCh2
        {
            set
            {
                this[1] = value;
            }
            get
            {
                return (this.presentRangeSetting[1]);
            }
        }

        /// <summary>
        /// Reads the running state from the MeasureBase indexer of command; if command is not a
        /// MeasureBase, the as cast yields null and the access throws NullReferenceException.
        /// </summary>
        public bool get_Measuring(int ch)
        {
            return (command as MeasureBase)[ch];
        }

        /// <summary>
        /// Reads a static flag on MeasureBase, so its value does not depend on this instance or its
        /// command.
        /// </summary>
        public bool MeasureRequestPending
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return MeasureBase.measureRequestPending;
            }
        }

        public bool MeasureStopped
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                // Requires command to be a MeasureBase, like every member below that reads
                // command.
                return (command as MeasureBase).measureStopped;
            }
        }

        /// <summary>
        /// Returns the stored measure number for the channel; set_MeasureNumber writes through the
        /// countdown properties.
        /// </summary>
        public int get_MeasureNumber(int ch)
        {
            return ((command as MeasureBase).measureNumber[ch]);
        }

        public void set_MeasureNumber(int ch, int count)
        {
            // ch 0 goes to channel 1 and every other value goes to channel 2, so
            // set_MeasureNumber(5, n) writes channel 2.
            if (ch == 0)
            {
                CountdownCh1 = count;
            }
            else
            {
                CountdownCh2 = count;
            }
        }

        /// <summary>
        /// count down number of the number of measures
        /// </summary>
        public int get_Countdown(int ch)
        {
            // Remaining measures are the configured count minus the measure number: with
            // measureCount 10 and measureNumber 3 this returns 7.
            return (measureCount[ch] - (command as MeasureBase).measureNumber[ch]);
        }

        /// <summary>
        /// Routes the same way as set_MeasureNumber; count is stored as the measure number, not as
        /// the remaining count.
        /// </summary>
        public void set_Countdown(int ch, int count)
        {
            if (ch == 0)
            {
                CountdownCh1 = count;
            }
            else
            {
                CountdownCh2 = count;
            }
        }

        /// <summary>
        /// The setter stores value into measureNumber[0] while the getter returns measureCount[0]
        /// minus that number: with measureCount 10, setting 4 then reads back 6.
        /// </summary>
        public int CountdownCh1
        {
            set
            {
                (command as MeasureBase).measureNumber[0] = value;
                OnPropertyChanged("CountdownCh1");
            }
            get
            {
                return (measureCount[0] - (command as MeasureBase).measureNumber[0]);
            }
        }

        /// <summary>
        /// Channel 2 version of CountdownCh1, storing into measureNumber[1] and subtracting it from
        /// measureCount[1].
        /// </summary>
        public int CountdownCh2
        {
            set
            {
                (command as MeasureBase).measureNumber[1] = value;
                OnPropertyChanged("CountdownCh2");
            }
            get
            {
                return (measureCount[1] - (command as MeasureBase).measureNumber[1]);
            }
        }

        /// <summary>
        /// Reads under the instance lock so a concurrent set_WireSetup on the other channel is
        /// never seen half done.
        /// </summary>
        public int get_WireSetup(int idx)
        {
            int val;

            Monitor.Enter(this);
            val = this.m_wireSetup[idx];
            Monitor.Exit(this);
            return val;
        }

        /// <summary>
        /// Stores the setup for idx and, when it is 1, clears the other channel's 1 in the same
        /// locked section so both channels never hold setup 1 together.
        /// </summary>
        public void set_WireSetup(int idx, int setup)
        {
            Monitor.Enter(this);

            this.m_wireSetup[idx] = (sbyte)(setup);
            // With setups [1, 0], set_WireSetup(1, 1) first gives [1, 1] and then resets index 0,
            // ending at [0, 1]; any value other than 1 leaves the other channel unchanged.
            if (setup == 1)
            {
                // 1 - idx maps 0 to 1 and 1 to 0.
                int other_idx = 1 - idx;
                if (this.m_wireSetup[other_idx] == 1)
                {
                    this.m_wireSetup[other_idx] = 0;
                }
            }

            Monitor.Exit(this);
        }

        /// <summary>
        /// Raises WireSetup1 only, even when the call also resets channel 2 from 1 to 0.
        /// </summary>
        public int WireSetup1
        {
            set
            {
                set_WireSetup(0, value);
                OnPropertyChanged("WireSetup1");
            }
            get
            {
                return (get_WireSetup(0));
            }
        }

        /// <summary>
        /// Raises WireSetup2 only, even when the call also resets channel 1 from 1 to 0.
        /// </summary>
        public int WireSetup2
        {
            set
            {
                set_WireSetup(1, value);
                OnPropertyChanged("WireSetup2");
            }
            get
            {
                return (get_WireSetup(1));
            }
        }

        /// <summary>
        /// Status comes from the MeasureBase command each time it is read; nothing is cached here.
        /// </summary>
        public int MeasureStatus
        {
            get
            {
                MeasureBase mc = command as MeasureBase;
                return mc.MeasureStatus;
            }
        }

        /// <summary>
        /// Maps range indices 0 to 10 to gain labels; for example, 4 returns "x100" and 10 returns
        /// "x90000". Any other index, including negative ones, leaves gainStr null, so callers get
        /// null back.
        /// </summary>
        public string RangeToGainStr(int rangeIndex)
        {
            string gainStr = null;
            switch (rangeIndex)
            {
                case 0:
                    gainStr = "x1";
                    break;
                case 1:
                    gainStr = "x3";
                    break;
                case 2:
                    gainStr = "x10";
                    break;
                case 3:
                    gainStr = "x30";
                    break;
                case 4:
                    gainStr = "x100";
                    break;
                case 5:
                    gainStr = "x300";
                    break;
                case 6:
                    gainStr = "x900";
                    break;
                case 7:
                    gainStr = "x3000";
                    break;
                case 8:
                    gainStr = "x9000";
                    break;
                case 9:
                    gainStr = "x30000";
                    break;
                case 10:
                    gainStr = "x90000";
                    break;
            }

            return gainStr;
        }
        #endregion //member functions
    }
}
