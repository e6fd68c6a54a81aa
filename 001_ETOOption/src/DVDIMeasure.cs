/*
 * Drives a dV/dI measurement on one channel through a chain of thread-pool waits. A run is queued
 * by RunMeasure or RunSeqCommand, and RunMeasureRequest writes the hardware setup before starting
 * either an autorange pass or the measurement itself. The measurement waits a settle delay
 * (SignalWait, then WaitProc), may ramp the DC offset step by step up to the start quadrant, and
 * then asks the hardware for data under a watchdog: TimeoutProc, or PollingProcNonPDO on non-PDO
 * hardware. Each stage replaces signalWaitEndEvent or signalTimeoutThreadEvent, and StopMeasure
 * sets both so any pending callback fires as signalled and only unregisters. The fields waitMode,
 * currentQuadrant, rampIncrement and timedOutOnce carry the sweep's progress between callbacks,
 * and EndMeasure undoes the subscriptions and flags set at start.
 */
using ElectricalTransport;
using System;
using System.Threading;

partial class DVDIMeasure : MeasureBase
{
    #region Data

    public bool startStop;

    /// <summary>
    /// Picks what WaitProc does when the settle delay elapses: BeforeTakeData issues a data
    /// request, and any other mode ends the measurement. SignalWait also uses it to choose the
    /// delay length.
    /// </summary>
    private WaitMode waitMode;
    /// <summary>
    /// Counts the DC-offset ramp steps taken within the current quadrant. It returns to 0 when the
    /// ramp moves to the next quadrant, and StartMeasure clears it when it subscribes the callback.
    /// </summary>
    private int rampIncrement;
    /// <summary>
    /// Quadrant the DC offset currently sits in. It is 0 when ramping to start, and otherwise it is
    /// the configured start quadrant.
    /// </summary>
    private int currentQuadrant;
    private float DCOffset;
    private bool retrieveSet;
    /// <summary>
    /// Cleared by StartMeasure for sequence runs that store data.
    /// </summary>
    private bool abortDVDIMeasure = false;

    /// <summary>
    /// Settle-delay event, recreated by every SignalWait call. Setting it cancels the pending
    /// WaitProc action, because a signalled callback only unregisters.
    /// </summary>
    private AutoResetEvent signalWaitEndEvent;
    /// <summary>
    /// Watchdog event, recreated by every RequestMeasure or RequestAutorange call. Setting it
    /// cancels the pending TimeoutProc or PollingProcNonPDO action.
    /// </summary>
    private AutoResetEvent signalTimeoutThreadEvent;

    /// <summary>
    /// Sized for two entries.
    /// </summary>
    private bool[] autorangeComplete;
    /// <summary>
    /// Cleared together with hasRangedUp at the start of each autorange pass.
    /// </summary>
    private bool hasRangedDown = false;
    private bool hasRangedUp = false;

    /// <summary>
    /// Set by LoadParams, and null if the loaded parameters are not DVDIParams. Every method that
    /// reads channel settings goes through it.
    /// </summary>
    DVDIParams dvdiParams;

    /// <summary>
    /// Set by the first watchdog timeout and cleared by the second one, which ends the measurement.
    /// One missed response is therefore retried and two are fatal.
    /// </summary>
    bool timedOutOnce = false;

    #endregion

    public DVDIMeasure()
        : base()
    {
        // One entry per channel, indexed like measuring[0] and measuring[1].
        autorangeComplete = new bool[2];
        timedOutOnce = false;
    }

    /// <summary>
    /// Writes the full dV/dI setup for channel ch and reports whether all checked writes succeeded.
    /// In wire setup 1 the amplitude is multiplied by 10 (0.5 becomes 5) and the range is forced to
    /// 6 only for the base write, then restored. The DC offset follows the quadrant: 1 gives
    /// +DCAmplitude, 3 gives -DCAmplitude, and 0, 2, 4 or any other value gives 0. The drive is
    /// switched on last.
    /// </summary>
    public override bool SetMeasureParameters(int ch)
    {

        bool success = ResetMeasureParameters();

        if (success == true)
        {
            raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Setting dV/dI Measure Parameters--");
            Thread.Sleep(200);
            success = base.actHW.SelectIVWaveform((int)OutputWaveform.DVDI);
            Thread.Sleep(200);
            if (success == true)
            {
                success = base.actHW.SetACTMeasurementMode((int)ACTMode.CurrentInstrumentAversion);
            }
        }

        Thread.Sleep(500);
        // These two mode writes run whether or not the earlier steps succeeded, and they set both
        // channels, not only ch.
        base.actHW.SetMeasureMode(0, (int)ACTMeasureMode.DVDI);
        base.actHW.SetMeasureMode(1, (int)ACTMeasureMode.DVDI);


        bool rtn;

        float amplitude = dvdiParams.get_Amplitude(ch), offset;

        int usedRange = 0;

        // The saved range is put back by the matching check after the base write, so the stored
        // parameters end unchanged.
        if (dvdiParams.get_WireSetup(ch) == 1)
        {
            usedRange = dvdiParams.get_Range(ch);
            amplitude = dvdiParams.get_Amplitude(ch) * 10;
            dvdiParams.set_Range(ch, 6);
        }

        if (success == true)
        {
            success = base.SetMeasureParameters(ch);
            if (success == true)                          
            {
                success = base.actHW.SetACCurrentSetpoint(ch, amplitude);                                      
            }
        }

        if (dvdiParams.get_WireSetup(ch) == 1)
        {
            dvdiParams.set_Range(ch, usedRange);                        
        }

        // Setting of DC offset
        if (dvdiParams.get_RampToStart(ch))
        {
            currentQuadrant = 0;
        }
        else
        {
            currentQuadrant = dvdiParams.get_QuadrantStart(ch);
        }

        switch (currentQuadrant)
        {
            case 0:
            case 2:
            case 4:
                offset = 0.0f;
                break;
            case 1:
                offset = dvdiParams.get_DCAmplitude(ch);
                break;
            case 3:
                offset = -1 * dvdiParams.get_DCAmplitude(ch);
                break;
            default:
                offset = 0.0f;
                break;
        }        

        if (success == true)
        {
            success = base.actHW.SetDCCurrentSetpoint(ch, offset);

            if (success == true)
            {
                // High-impedance drive is on for every wire setup except 1, the setup that also
                // scales the amplitude.
                base.actHW.SetCurrentDriveHiZEnabled(ch, dvdiParams.get_WireSetup(ch) != 1);
            }
        }

        // The drive is enabled only once every earlier write has succeeded.
        rtn = success && base.actHW.SetLowZCorrectionEnabled(ch, false);
        if (rtn == true)
        {
            rtn = base.actHW.SetCurrentDriveEnabled(ch, true);
        }

        return rtn;        

    }

    /// <summary>
    /// Starts an autorange pass on ch. It applies DCAmplitude as the DC setpoint, marks the channel
    /// measuring and issues a data request at once, with no settle delay.
    /// </summary>
    public void StartAutorange(int ch)
    {
        hasRangedUp = false;
        hasRangedDown = false;
        base.measureNumber[ch] = 0;
        base.measureStopped = false;

        app.logger.LockFilenameChange = true;

        MeasurementHandler.Instance.MeasureRunning = true;
        if (base.isSequenceCommand)
        {
            MeasurementHandler.Instance.SequenceMeasureRunning = true;
        }

        base.actHW.SetDCCurrentSetpoint(ch, dvdiParams.get_DCAmplitude(ch));

        // The ready callback is attached only when neither channel is already measuring, so a
        // second channel does not subscribe it twice.
        if ((base.measuring[0] == false && base.measuring[1] == false))
        {
            base.actHW.OnTypedReady += new TypedDataReadyDelegate(AutorangeReadyCallback);
        }

        base.measuring[ch] = true;

        this.waitMode = ElectricalTransport.WaitMode.BeforeTakeData;

        RequestAutorange();
    }

    /// <summary>
    /// Starts the measurement on ch. It prepares data storage, marks the channel measuring and arms
    /// the first settle delay in BeforeTakeData mode, so the first data request comes from WaitProc
    /// once that delay elapses.
    /// </summary>
    public void StartMeasure(int ch)
    {

        base.MeasureStatus = ((int)ETOStatusLevel.Running);

        // reset measure tracking;           
        base.measureNumber[ch] = 0;

        base.measureStopped = false;
        app.logger.LockFilenameChange = true;

        MeasurementHandler.Instance.MeasureRunning = true;
        if (base.isSequenceCommand)
        {
            MeasurementHandler.Instance.SequenceMeasureRunning = true;
        }

        // Only the first channel to start subscribes the callback, resets the ramp and configures
        // the grabber. EndMeasure clears both measuring flags, so the next run subscribes again.
        if ((base.measuring[0] == false && base.measuring[1] == false))
        {            
            base.actHW.OnTypedReady += new TypedDataReadyDelegate(MeasureReadyCallback);            
            this.rampIncrement = 0;

            // Data is stored when AutoSave is set or when running as a sequence command. Sequence
            // runs therefore store data even without AutoSave.
            if (!dvdiParams.AutoSave && !base.isSequenceCommand)
            {
                if (!dvdiParams.AutoSave)
                {
                    base.grabber.StoreData = false;
                }
            }
            else
            {
                if (base.isSequenceCommand)
                {
                    this.abortDVDIMeasure = false;
                }
                this.retrieveSet = false;

                base.grabber.StoreData = true;                
                base.grabber.retrievedHandler += new DataRetrievedHandler(app.GrabberCallback);
                base.grabber[ch] = true;

            }

        }

        base.measuring[ch] = true;
        this.waitMode = ElectricalTransport.WaitMode.BeforeTakeData;
        SignalWait();
    }


    /// <summary>
    /// Runs on the measurement handler's queue. It writes the setup inside setup mode 1, retries
    /// the write once if it fails, and always leaves setup mode before deciding. On failure it
    /// unwinds the callback mode, the request state and any sequence holdoff.
    /// </summary>
    public void RunMeasureRequest()
    {
        MeasurementHandler.Instance.RequestStopMeasure();

        bool rtn;
        int channel = dvdiParams.ChannelSelect;

        raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Starting dV/dI Measure--");

        rtn = base.actHW.EnterSetupMode(1);
        if (rtn == true)
        {
            rtn = this.SetMeasureParameters(channel);

            if (rtn == false)
            {
                rtn = this.SetMeasureParameters(channel);
            }
        }
        // Leaving setup mode happens on success and on failure alike.
        base.actHW.EnterSetupMode(0);


        if (rtn == true)
        {
            raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--dV/dI Setup Complete Starting Measure--");
            if (dvdiParams.get_AutoRange(channel))
            {
                StartAutorange(channel);
            }
            else
            {
                StartMeasure(channel);
            }
        }
        else
        {
            base.actHW.SetCallbackMode(0);
            raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.ERROR_MED, "Not all parameters successfully written, aborting dV/dI measurement.");
            base.measureStopped = true;
            MeasurementHandler.Instance.ResetMeasureRequest();
            if (base.isSequenceCommand == true)
            {
                isSequenceCommand = false;
                ETOOption.ACTApplication.Instance().pMultiVu.SetHoldoffState((int)ElectricalTransport.ETOHoldoffState.Off);
            }
        }


    }
    /// <summary>
    /// Marks the run as a sequence command before queuing it. On failure or at the end, the
    /// sequence flag is cleared and the holdoff is released.
    /// </summary>
    public override int RunSeqCommand()
    {
        base.isSequenceCommand = true;
        return RunMeasure();
    }

    /// <summary>
    /// Prepares the console and callback mode, then queues RunMeasureRequest and returns 0 at once.
    /// The hardware setup and the measurement happen later on the handler's queue.
    /// </summary>
    public override int RunMeasure()
    {
        ETOOption.ACTApplication app = ETOOption.ACTApplication.Instance();
        app.actConsoleDlg.CurrentMeasurementType = ACTMeasurementType.DVDI;
        app.actConsoleDlg.CurrentMeasureParams = dvdiParams;
        app.actConsoleDlg.AddGrabberCallback();

        base.actHW.SetCallbackMode(1);
        base.measureStopped = false;

        MeasurementHandler.Instance.RangeReadDelegate = ReadACTItems;
        MeasurementHandler.Instance.EnqueueMeasureRequest(RunMeasureRequest);

        return 0;
    }
    /// <summary>
    /// Sets both wait events, so a pending settle-delay or watchdog callback fires with timedOut
    /// false and only unregisters, cancelling its pending action. Each field is read once into ev,
    /// so the null check and Set act on the same event even if it is replaced meanwhile.
    /// </summary>
    public override void StopMeasure()
    {
        raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Requesting IV Measure Stop--");
        base.actHW.SetCallbackMode(0);

        AutoResetEvent ev = signalWaitEndEvent;
        if (ev != null)
        {
            ev.Set();
        }

        ev = signalTimeoutThreadEvent;
        if (ev != null)
        {
            ev.Set();
        }

        MeasurementHandler.Instance.EnqueueMeasureRequest(StopMeasureRequest);
    }


    /// <summary>
    /// Settle-delay callback. A timeout means the delay ran out without StopMeasure signalling, and
    /// the next step then follows waitMode. A signal only unregisters.
    /// </summary>
    static void WaitProc(object state, bool timedOut)
    {
        
        if (timedOut == true)
        {
            // handle can still be null if the delay ran out before RegisterWaitForSingleObject
            // returned and the handle was stored.
            RegisteredWaitHandle handle = ((DVDIMeasureTaskInfo)state).handle;
            if (handle != null)
            {
                handle.Unregister(null);
            }
            DVDIMeasure parentMeasure = ((DVDIMeasureTaskInfo)state).parent;
            if (parentMeasure.waitMode == ElectricalTransport.WaitMode.BeforeTakeData)
            {
                parentMeasure.RequestMeasure();
            }
            else
            {
                parentMeasure.EndMeasure();
            }
        }
        else
        {
            RegisteredWaitHandle handle = ((DVDIMeasureTaskInfo)state).handle;
            if (handle != null)
            {
                handle.Unregister(null);
            }

        }
    }

    /// <summary>
    /// Watchdog callback for data requests. A timeout first cancels any pending settle delay. If
    /// the run is not stopped, the first timeout marks timedOutOnce and re-arms the settle delay,
    /// so a BeforeTakeData run requests again. A second timeout ends the measurement with Timeout
    /// status.
    /// </summary>
    static void TimeoutProc(object state, bool timedOut)
    {        
        if (timedOut == true)
        {
            RegisteredWaitHandle handle = ((DVDIMeasureTaskInfo)state).handle;
            if (handle != null)
            {
                handle.Unregister(null);
            }

            ((DVDIMeasureTaskInfo)state).parent.signalWaitEndEvent?.Set();

            DVDIMeasure parentMeasure = ((DVDIMeasureTaskInfo)state).parent;
            if (parentMeasure.timedOutOnce == true)
            {
                parentMeasure.timedOutOnce = false;
                ((DVDIMeasureTaskInfo)state).parent.EndMeasure();
                ETOOption.ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_WARNING, "Measure PDO timeout, aborting measurement.");
                ((DVDIMeasureTaskInfo)state).parent.MeasureStatus = (int)ETOStatusLevel.Timeout;

                DVDIMeasure p = ((DVDIMeasureTaskInfo)state).parent;
                if(p.isSequenceCommand == true)
                {
                    p.isSequenceCommand = false;

                    // stop flag measure was skipped
                    ((DVDIMeasureTaskInfo)state).parent.measureStopped = true;
                    MeasurementHandler.Instance.ResetMeasureRequest();
                    ((DVDIMeasureTaskInfo)state).parent.measuring[0] = false;
                    ((DVDIMeasureTaskInfo)state).parent.measuring[1] = false;
                    ((DVDIMeasureTaskInfo)state).parent.app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
                }
            }
            else
            {
                if (!parentMeasure.measureStopped)
                {
                    parentMeasure.timedOutOnce = true;
                    ((DVDIMeasureTaskInfo)state).parent.SignalWait();
                }

            }
        }
        else
        {
            RegisteredWaitHandle handle = ((DVDIMeasureTaskInfo)state).handle;
            if (handle != null)
            {
                handle.Unregister(null);
            }
        }
    }

    /// <summary>
    /// Watchdog for non-PDO hardware. Here the timeout is the expected point to poll rather than an
    /// error: after it elapses, the callback waits up to 10 for data and then reads channel 0
    /// through GetCh1Data or channel 1 through GetCh2Data. If no data is ready, it stops with
    /// Timeout status.
    /// </summary>
    static void PollingProcNonPDO(object state, bool timedOut)
    {
        bool success = true;

        if (timedOut == true)
        {
            RegisteredWaitHandle handle = ((DVDIMeasureTaskInfo)state).handle;
            if (handle != null)
            {
                handle.Unregister(null);
            }

            ((DVDIMeasureTaskInfo)state).parent.signalWaitEndEvent?.Set();

            ETOOption.ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO,
                  "DVDIMeasure::PollingProcNonPDO() checking data...");

            success = ((DVDIMeasureTaskInfo)state).parent.actHW.WaitDataReady((uint)((DVDIMeasureTaskInfo)state).channel, 10);
            if (success == true)
            {
                if (((DVDIMeasureTaskInfo)state).channel == 0)
                {
                    ((DVDIMeasureTaskInfo)state).parent.actHW.GetCh1Data();
                }

                if (((DVDIMeasureTaskInfo)state).channel == 1)
                {
                    ((DVDIMeasureTaskInfo)state).parent.actHW.GetCh2Data();
                }
            }
            else
            {
                // No data after the full start-point, averaging and margin window counts as a
                // failed measurement.
                ETOOption.ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_WARNING,
                  "DVDI Measure timeout, aborting...");

                ((DVDIMeasureTaskInfo)state).parent.MeasureStatus = (int)ETOStatusLevel.Timeout;
                ((DVDIMeasureTaskInfo)state).parent.StopMeasure();

                DVDIMeasure p = ((DVDIMeasureTaskInfo)state).parent;
                if (p.isSequenceCommand == true)
                {
                    p.isSequenceCommand = false;

                    // stop flag measure was skipped
                    ((DVDIMeasureTaskInfo)state).parent.measureStopped = true;
                    MeasurementHandler.Instance.ResetMeasureRequest();
                    ((DVDIMeasureTaskInfo)state).parent.measuring[0] = false;
                    ((DVDIMeasureTaskInfo)state).parent.measuring[1] = false;
                    ((DVDIMeasureTaskInfo)state).parent.app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
                }
                ETOOption.ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_WARNING,
                        "DVDI Measure timeout, measurement aborted.");
            }
        }
        else
        {
            RegisteredWaitHandle handle = ((DVDIMeasureTaskInfo)state).handle;
            if (handle != null)
            {
                handle.Unregister(null);
            }
        }
    }

    /// <summary>
    /// Arms the settle delay. BeforeTakeData waits StartPoint(ch), AfterTakeData waits twice the
    /// averaging time (truncated), and any other mode waits 50. The result is raised to at least 50
    /// ms: a StartPoint of 300 gives 300 ms, and an averaging time of 0.02 gives 0, so the wait is
    /// 50 ms.
    /// </summary>
    private void SignalWait()
    {
        DVDIMeasureTaskInfo taskInfo;

        int timeout, timeoutModifier = 50;

        int ch = dvdiParams.ChannelSelect;

        if (this.waitMode == ElectricalTransport.WaitMode.BeforeTakeData)
        {
            timeoutModifier = this.dvdiParams.StartPoint(ch);
        }
        else if (this.waitMode == ElectricalTransport.WaitMode.AfterTakeData)
        {
            timeoutModifier = (int)(this.dvdiParams.get_AveragingTime(ch) * 2);
        }

        if (timeoutModifier >= 50)
        {
            timeout = timeoutModifier;
        }
        else
        {
            timeout = 50;
        }

        this.signalWaitEndEvent = new AutoResetEvent(false);

        taskInfo = new DVDIMeasureTaskInfo();
        taskInfo.parent = this;
        taskInfo.otherInfo = "ETO DVDI Wait Task";
        // executeOnlyOnce makes WaitProc run a single time per call. Each later step needs a fresh
        // SignalWait.
        taskInfo.handle = ThreadPool.RegisterWaitForSingleObject(this.signalWaitEndEvent, new WaitOrTimerCallback(WaitProc), taskInfo, timeout, executeOnlyOnce: true);
                      
    }

    /// <summary>
    /// Either takes one DC-offset ramp step or issues a data request. Ramping happens only when
    /// ramp-to-start is on, the start quadrant is odd and has not been reached. For example, with 3
    /// steps per quadrant and start quadrant 1, three calls set offsets with rampIncrement 1, 2 and
    /// 3, and the fourth advances to quadrant 1 and recurses into the request branch.
    /// </summary>
    private void RequestMeasure()
    {
        int ch = dvdiParams.ChannelSelect;

        if (this.dvdiParams.get_RampToStart(ch) && this.currentQuadrant < this.dvdiParams.get_QuadrantStart(ch) && this.dvdiParams.get_QuadrantStart(ch) % 2 != 0)
        {
            int previousIncrement = this.rampIncrement;
            int stepsPerQuadrant = this.dvdiParams.get_StepsPerQuadrant(ch);
            this.rampIncrement = previousIncrement + 1;
            if (previousIncrement == stepsPerQuadrant)
            {
                this.rampIncrement = 0;
                this.currentQuadrant++;
                this.dvdiParams.CurrentQuadrant = this.currentQuadrant;
                // The recursive call re-checks the condition, so it either ramps through the next
                // quadrant or, once at the start quadrant, requests data.
                this.RequestMeasure();
            }
            else
            {
                this.SetSweepOffset(ch);
                this.waitMode = ElectricalTransport.WaitMode.BeforeTakeData;
                // Each ramp step waits a full settle delay before the next one.
                this.SignalWait();
            }
        }
        else
        {
            DVDIMeasureTaskInfo taskInfo;
            int timeout = 20000;

            // On non-PDO hardware the watchdog doubles as the poll time: StartPoint + averaging
            // time × 1000 + 500. A StartPoint of 100 with averaging 0.5 gives 1100. PDO hardware
            // waits a fixed 20000 ms.
            if(actHW.IsNonPDO() == true)
            {
                double avgTime = this.dvdiParams.get_AveragingTime(ch) * 1000;
                timeout = (int)(((float)this.dvdiParams.StartPoint(ch)) + avgTime + 500);
            }

            // The watchdog event and its callback exist before the hardware request, so a
            // StopMeasure that arrives after the request finds an event to set.
            this.signalTimeoutThreadEvent = new AutoResetEvent(false);

            taskInfo = new DVDIMeasureTaskInfo();
            taskInfo.parent = this;
            taskInfo.otherInfo = "ETO DVDI Timeout task";
            taskInfo.channel = ch;
            if(actHW.IsNonPDO() == true)
            {
                taskInfo.handle = ThreadPool.RegisterWaitForSingleObject(this.signalTimeoutThreadEvent, new WaitOrTimerCallback(PollingProcNonPDO), taskInfo, timeout, true); 
            }
            else
            {
                taskInfo.handle = ThreadPool.RegisterWaitForSingleObject(this.signalTimeoutThreadEvent, new WaitOrTimerCallback(TimeoutProc), taskInfo, timeout, true);
            }

            this.actHW.RequestMeasure(ch);
        }

    }

    /// <summary>
    /// Like the request branch of RequestMeasure, but it always uses the 20000 ms TimeoutProc
    /// watchdog, even on non-PDO hardware.
    /// </summary>
    private void RequestAutorange()
    {
        DVDIMeasureTaskInfo taskInfo;
        int timeout = 20000;

        int ch = dvdiParams.ChannelSelect;

        this.signalTimeoutThreadEvent = new AutoResetEvent(false);

        taskInfo = new DVDIMeasureTaskInfo();
        taskInfo.parent = this;
        taskInfo.otherInfo = "ETO DVDI Timeout task";
        taskInfo.channel = ch;
        taskInfo.handle = ThreadPool.RegisterWaitForSingleObject(this.signalTimeoutThreadEvent, new WaitOrTimerCallback(TimeoutProc), taskInfo, timeout, true);

        this.actHW.RequestMeasure(ch);
    }

    /// <summary>
    /// Tears down a run. It detaches the grabber and ready callbacks, which works because delegate
    /// removal matches target and method. It then disables the grabber channel and callback mode,
    /// resets the hardware parameters, clears both measuring flags and releases the holdoff and
    /// filename lock.
    /// </summary>
    private void EndMeasure()
    {
        int ch = dvdiParams.ChannelSelect;
        base.grabber.retrievedHandler -= new DataRetrievedHandler(app.GrabberCallback);

        base.measureStopped = true;

        base.actHW.OnTypedReady -= new TypedDataReadyDelegate(MeasureReadyCallback);
        base.grabber[ch] = false;

        base.actHW.SetCallbackMode(0);
        ResetMeasureParameters();

        base.measuring[0] = false;
        base.measuring[1] = false;

        if(base.isSequenceCommand == true)
        {
            isSequenceCommand = false;
            ETOOption.ACTApplication.Instance().pMultiVu.SetHoldoffState((int)ElectricalTransport.ETOHoldoffState.Off);
        }

        MeasurementHandler.Instance.ResetMeasureRequest();

        app.logger.LockFilenameChange = false;
        
    }

    public override void LoadParams(CommandParamsBase commandParams)
    {
        this.dvdiParams = commandParams as DVDIParams;


        base.LoadParams(commandParams);
    }

}

/// <summary>
/// State passed to each thread-pool callback. handle is filled in only after registration returns,
/// which is why every callback checks it for null. channel stays 0 unless the registering method
/// sets it.
/// </summary>
class DVDIMeasureTaskInfo
{
    public RegisteredWaitHandle handle;

    public DVDIMeasure parent;

    public string otherInfo;

    public int channel;

    public DVDIMeasureTaskInfo()
    {
        this.handle = null;
        this.parent = null;
        this.otherInfo = "default";
    }
}
