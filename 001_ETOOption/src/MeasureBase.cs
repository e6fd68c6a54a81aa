/*
 * Base for measure commands that drive two hardware channels, indexed 0 and 1, through the
 * hardware object and data grabber it takes from the app when it is built. LoadParams must run
 * first, because SetMeasureParameters and SetupQmapLogging read the stored measure parameters.
 * SetMeasureParameters pushes one channel's settings to the hardware as a chain that stops at the
 * first failed call, and when the chain succeeds it rebuilds the logged item list and labels from
 * the map file. ResetMeasureParameters puts channels back to default drive settings, and Dispose
 * splits cleanup between explicit disposal and finalization.
 */
using ElectricalTransport;
using System;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.ExceptionServices;

// An abstract base class for concrete measure command classes
internal abstract partial class MeasureBase : CommandBase
{
    #region Var declarations
    /// <summary>
    /// Set to true by the constructor before any measurement runs.
    /// </summary>
    public bool measureStopped;
    /// <summary>
    /// Holds one count per channel, index 0 or 1, matching the range that IndexOk accepts.
    /// </summary>
    public int[] measureNumber;
    /// <summary>
    /// Assigned only in LoadParams and stays null until then; methods that read it throw if
    /// LoadParams has not run.
    /// </summary>
    private MeasureParamsBase mParams;
    /// <summary>
    /// False unless set elsewhere; CheckCancelSequenceCommand uses it to tell sequence commands
    /// apart from ordinary ones.
    /// </summary>
    public bool isSequenceCommand;
    /// <summary>
    /// Static pass-through to the MeasurementHandler singleton, so every instance reports the same
    /// value.
    /// </summary>
    public static bool measureRequestPending { get { return MeasurementHandler.Instance.MeasureRequestPending; } }
    protected bool[] measuring;
    protected int waitCheckCount;
    protected int waitCheckTimeout;
    /// <summary>
    /// Written under a lock in the MeasureStatus setter; the getter reads it without the lock.
    /// </summary>
    protected int m_measureStatus; // MeasureStatus property local value
    protected ACT_HWBase actHW;
    protected DataGrabber grabber;

    // Event infrastructure
    public event LoggerMessageDelegate LogMessageItem;
    #endregion

    #region Construction and destructions
    public MeasureBase()
    {
        // If any step throws, ok stays false and the finally block disposes the partly built
        // object before the exception leaves the constructor.
        bool ok = false;
        try
        {
            measureStopped = true;
            measureNumber = new int[2] { 0, 0 };
            measuring = new bool[2] { false, false };
            isSequenceCommand = false;
            actHW = app.ACTHW;
            grabber = app.grabber;
            // Routes every LogMessageItem invocation in this class to the app's LogMessage
            // handler.
            LogMessageItem += new LoggerMessageDelegate(app.LogMessage);
            ok = true;
        }
        finally
        {
            if (!ok)
            {
                Dispose(true);
            }
        }
    }
    #endregion

    #region Destroyers
    /// <summary>
    /// Clears references on explicit disposal; unlike CoreFinalize, it leaves the measuring array
    /// in place.
    /// </summary>
    private void CoreDispose()
    {
        measureNumber = null;
        actHW = null;
        grabber = null;
        mParams = null;
    }
    private void CoreFinalize()
    {
        measureNumber = null;
        measuring = null;
        actHW = null;
        grabber = null;
        mParams = null;
    }
    #endregion

    #region Properties and indexers
    /// <summary>
    /// idx must be 0 or 1, or the array access throws IndexOutOfRangeException.
    /// </summary>
    public int get_MeasureNumber(int idx)
    {
        return measureNumber[idx];
    }
    public void set_MeasureNumber(int idx, int count)
    {
        measureNumber[idx] = count;
    }
    /// <summary>
    /// Gives the read-only channel indexer the name Measuring for other .NET languages.
    /// </summary>
    [System.Runtime.CompilerServices.IndexerName("Measuring")]
    public bool this[int ch]
    {
        get { return measuring[ch]; }
    }
    public bool MeasureRequestPending
    {
        get { return MeasureBase.measureRequestPending; }
    }
    public int MeasureStatus
    {
        get { return m_measureStatus; }
        set 
        { 
            // Locks on the instance itself, so any other code that locks this object is serialised
            // with the setter.
            Monitor.Enter(this);
            m_measureStatus = value;
            Monitor.Exit(this);
        }
    }
    #endregion

    #region Public methods
    // Update the measurement system hardware with the hardware parameters stored in the passed measure parameters structure.
    // The drive frequency, the amplitude range, the DSP averaging time, the autoranging mode, the preamp configuration,
    // the PGA and module gains and the wiring are all set
    // Return true for no error
    public virtual bool SetMeasureParameters(int ch)
    {
        // Stays 6 on the 2-wire path, because a range is only worked out for 4-wire setups.
        int rangeSetting = 6;
        float chA;
        bool ok;
        // If this call fails, ok stays false and the wiring message is still logged, but every
        // later hardware call is skipped.
        ok = actHW.SetDriveFrequency(ch, mParams.get_Frequency(ch));
        if (mParams.get_WireSetup(ch) == 0)
        {
            string s;
            double amplitude;

            s = string.Format("Ch. {0:D} wiring = 4-wire.", ch + 1);
            LogMessageItem?.Invoke((uint)ETOErrorLogger.LoggingLevels.NORMAL, s);

            // Determine the appropriate current measurement range
            amplitude = mParams.get_Amplitude(ch);
            // Needed current is DC plus AC amplitude, for example 0.5e-3 + 0.4e-3 = 0.9e-3, which
            // fails the 100e-6 test and passes the 1e-3 test, giving range 1.
            chA = (float)(mParams.get_DCAmplitude(ch) + amplitude);
            // Now, choose the HAL measurement range that can accommodate these requirements
            if (chA <= 100e-6f)
            {
                rangeSetting = 0;
            }
            else if (chA <= 1e-3f)
            {
                rangeSetting = 1;
            }
            else if (chA <= 10e-3f)
            {
                rangeSetting = 2;
            }
            else if (chA <= 100e-3f)
            {
                rangeSetting = 3;
            }
            else if (chA <= 1)
            {
                rangeSetting = 4;
            }
            else if (chA <= 10)
            {
                rangeSetting = 5;
            }
            else
            {
                rangeSetting = 6;
            }
        }
        else
        {
            string s = string.Format("Ch. {0:D} wiring = 2-wire.", ch + 1);
            LogMessageItem?.Invoke((uint)ETOErrorLogger.LoggingLevels.NORMAL, s);
        }
        if (ok)
        {
                    // Each call runs only when the one before it returned true, so the first
                    // failure returns false and leaves the later settings unchanged.
                    ok = actHW.SelectRange(ch, rangeSetting);
                    if (ok)
                    {
                        ok = actHW.SetDSPAveragingTime(ch, mParams.get_AveragingTime(ch));
                        if (ok)
                        {
                                ok = actHW.SetAutorangeEnable(ch, mParams.get_AutoRange(ch));
                                // The autoranging message depends only on the parameter, not on
                                // whether SetAutorangeEnable succeeded.
                                if (mParams.get_AutoRange(ch))
                                {
                                    string s = string.Format("Channel {0:D} autoranging enabled", ch + 1);
                                    LogMessageItem?.Invoke((uint)ETOErrorLogger.LoggingLevels.NORMAL, s);
                                }
                                if (ok)
                                {
                                    ok = actHW.SelectPreamp(ch, mParams.get_PreampConfig(ch));
                                    if (ok)
                                    {
                                        ok = actHW.SetPGAGain(ch, mParams.get_PGAGain(ch));
                                        if (ok)
                                        {
                                            ok = actHW.SetModuleGain(ch, mParams.get_ModuleGain(ch));
                                            if (ok)
                                            {
                                                // Logging is rebuilt only after all gain settings
                                                // succeed; the SetWireMode result does not change
                                                // ok, and that call gets no channel argument.
                                                SetupQmapLogging();
                                                actHW.SetWireMode(mParams.get_WireSetup(ch));
                                            }
                                        }
                                    }
                                }
                        }
                    }
        }
        return ok;
    }

    // Restore measure parameters in the measurement system that may have changed during the measurement to
    //  the default parameters
    public virtual bool ResetMeasureParameters(int ch)
    {
        // Disables the drive, zeroes the AC and DC setpoints, selects preamp 0, then sets measure
        // mode 4, stopping at the first call that fails.
        bool ok;
        ok = actHW.SetCurrentDriveEnabled(ch, false);
        if (ok)
        {
            ok = actHW.SetACCurrentSetpoint(ch, 0.0f);
            if (ok)
            {
                ok = actHW.SetDCCurrentSetpoint(ch, 0.0f);
                if (ok)
                {
                    ok = actHW.SelectPreamp(ch, 0);
                    if (ok)
                    {
                        ok = actHW.SetMeasureMode(ch, 4);
                    }
                }
            }
        }
        return ok;
    }
    public virtual bool ResetMeasureParameters()
    {
        bool ok = false;
        // Channel 1 is reset only if channel 0 reset succeeded, so a failure on channel 0 returns
        // false with channel 1 untouched.
        ok = ResetMeasureParameters(0);
        if (ok)
        {
            ok = ResetMeasureParameters(1);
        }
        return ok;
    }
    #endregion

    #region Logging setup
    // Set up the logged data items and labels for the quantities being measured
    protected unsafe void SetupQmapLogging()
    {
        int nItems;
        string unitString = null;
        string dataItemName = null;
        string itemname;
        DataRetriever retriever = null;
        MapItemReader qmapReader = null;
        MapItemReader.MapItem item = null;
        int typeNumber;
        bool inverted;

        // Item definitions come from the map file named in the loaded parameters.
        qmapReader = new MapItemReader(mParams.MapFile);
        item = new MapItemReader.MapItem();
        nItems = 0;

        // Clear the labels list
        app.logger.ClearLabelListItems();

        // Create a null-returning retriever delegate for the local items below
        DelegateGetUnindexedDouble dummy = new DelegateGetUnindexedDouble((new NullToDoubleAdaptor()).op_FunctionCall);

        // Set up the local ETO items
        for (int ch = 1; ch < (1 + 16); ch++)
        {
            itemname = string.Format("ETO Channel {0:D}", ch);
            // Adds 16 placeholder items named ETO Channel 1 to 16 at logger indices
            // LastLoggerIndex+1 to +16, each read through the null-returning delegate.
            app.grabber.AddIndexedItem(itemname, new UnindexedDoubleRetriever(true, dummy), app.LastLoggerIndex + ch);
        }

        // Set up data items that are being measured
        for (int jItem = 1; jItem < (1 + 16); jItem++)
        {
            // All come from the grabber, with names obtained from the qmap reader
            if (qmapReader.GetItemParams((uint)jItem, ref item))
            {
                // Check the item number
                if ((item.itemNo >= 1) && (item.itemNo <= 16))
                {
                    retriever = null;
                    // Bit itemNo-1 of DataMask marks the item as inverted, for example itemNo 3
                    // tests bit 2 (mask 4).
                    inverted = (mParams.DataMask & (1L << (item.itemNo - 1))) != 0;

                    typeNumber = item.type;
                    // Types 0 to 5 get a long retriever that is also passed the type number, type
                    // 6 gets a float retriever, and any other type adds no item.
                    switch (typeNumber)
                    {
                        case 0:
                        case 1:
                        case 2:
                        case 3:
                        case 4:
                        case 5:
                            // Long integer value
                            retriever = new QDCanLongValRetriever(item.node, item.index, item.subindex, typeNumber, inverted);
                            break;

                        case 6:
                            // Float value
                            retriever = new QDCanFloatValRetriever(item.node, item.index, item.subindex, inverted);
                            break;

                        default:
                            // Not an implemented data type
                            break;
                    }
                    if (retriever != null)
                    {
                        // Add the item
                        app.grabber.AddIndexedItem(item.name, retriever, app.LastLoggerIndex + item.itemNo);
                    }
                }
            }
        }

        // Build the labels list
        nItems = 0;
        dataItemName = null;
        unitString = null;
        // Walks grabber items from index 0 and adds one label per item while both a name and units
        // are available, for example name Voltage with units V gives "Voltage (V)", and empty
        // units give the bare name.
        if (app.grabber.GetItemName(0, ref dataItemName))
        {
            // Units come from the grabber field, which the constructor copied from app.grabber,
            // while names are read from app.grabber directly.
            while (grabber.GetItemUnits(nItems, ref unitString))
            {
                string displayString;

                if (unitString == "")
                {
                    displayString = dataItemName;
                }
                else
                {
                    displayString = dataItemName + " (" + unitString + ")";
                }
                app.logger.AddLabelListItem(displayString);
                nItems++;
                if (!app.grabber.GetItemName(nItems, ref dataItemName)) break;
            }
        }
    }
    #endregion
    #region Predicates (methods that return a Boolean)
    /// <summary>
    /// Returns true, after telling the user, when a non-sequence command is started while a
    /// sequence measure runs; callers treat true as cancel.
    /// </summary>
    protected bool CheckCancelSequenceCommand()
    {
        bool result = false;
        if (!isSequenceCommand && MeasurementHandler.Instance.SequenceMeasureRunning)
        {
            MessageBox.Show("A new measure may not be started while a sequence measure is running.");
            result = true;
        }
        return result;
    }
    protected bool IndexOk(int index)
    {
        // Only channel indices 0 and 1 are valid, matching the two-element per-channel arrays.
        return (index >= 0 && index <= 1);
    }
    #endregion

    #region Virtual methods

    // Load MeasureParameters
    public override void LoadParams(CommandParamsBase commandParams)
    {
        // The as-cast leaves mParams null if the parameters are not a MeasureParamsBase, while the
        // base class still receives the original object.
        mParams = commandParams as MeasureParamsBase;
        base.LoadParams(commandParams);
    }

    // Dispose
    [HandleProcessCorruptedStateExceptions]
    protected override void Dispose(Boolean disposing)
    {
        // true selects CoreDispose and false selects CoreFinalize; the finally blocks make sure
        // base cleanup runs even if the core step throws.
        if (disposing == true)
        {
            try
            {
                CoreDispose();
            }
            finally
            {
                base.Dispose(true);
            }
            return;
        }
        try
        {
            CoreFinalize();
        }
        finally
        {
            base.Dispose(false);
        }
        return;
    }

    // Run a sequence command
    public abstract override int RunSeqCommand();

    // Run the measurement, possibly asynchronously, using RunSetCommand to carry out the process
    public abstract override int RunMeasure();

    // Ask an ongoing measurement to stop.
    public abstract override void StopMeasure();
    #endregion
}
/// <summary>
/// Plain holder that ties a registered wait handle to its parent measure; otherInfo starts as
/// "default" and the other fields start null.
/// </summary>
internal class MainMeasureTaskInfo
{
    public RegisteredWaitHandle handle;
    public MeasureBase parent;
    public String otherInfo;

    public MainMeasureTaskInfo()
    {
        this.handle = null;
        this.otherInfo = "default";
        this.parent = null;
    }
}
/// <summary>
/// Has the same shape and defaults as MainMeasureTaskInfo, kept as a separate type for
/// measure-request waits.
/// </summary>
internal class MainMeasureRequestTaskInfo
{
    public RegisteredWaitHandle handle;
    public MeasureBase parent;
    public String otherInfo;

    public MainMeasureRequestTaskInfo()
    {
        this.handle = null;
        this.otherInfo = "default";
        this.parent = null;
    }
}
