/*
 * Runs an IV measurement on one of two hardware channels through MeasurementHandler's request
 * queue. RunMeasure or RunSeqCommand enqueues RunMeasureRequest, which waits out any running
 * measurement, programs the channel in setup mode and starts either a fixed measurement or an
 * autorange. Each start arms a one-shot thread-pool wait on signalTimeoutThreadEvent: setting the
 * event cancels it quietly, while expiry aborts through CheckTimeout or, on non-PDO hardware,
 * polls for data first. A data-ready event ends a fixed run through MeasureReadyCallback and
 * MeasureCleanup, and StopMeasure enqueues StopMeasureRequest to return the hardware and the
 * shared flags to idle.
 */
using System;
using System.Threading;
using ElectricalTransport;
using ETOOption;
using System.Runtime.InteropServices;

internal partial class IVMeasure : MeasureBase
{
    public bool startStop;
    /// <summary>
    /// Raised by AbortMeasure and cleared when a sequence measurement starts.
    /// </summary>
    private bool abortIVMeasure;
    private bool[] autorangeComplete;
    private bool hasRangedUp;
    private bool hasRangedDown;
    private AutoResetEvent signalThreadEvent;
    /// <summary>
    /// Recreated on each start. Setting it makes the pending one-shot wait run its callback with
    /// timedOut false, which only unregisters, so a finished or stopped run is not aborted later.
    /// </summary>
    private AutoResetEvent signalTimeoutThreadEvent;
    /// <summary>
    /// Assigned by LoadParams through an as-cast, so it is null unless an IVParams was loaded;
    /// every measuring path dereferences it.
    /// </summary>
    private IVParams ivParams;

    public IVMeasure()
    {
        bool constructed = false;
        try
        {
            this.autorangeComplete = new bool[2];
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
    /// Programs channel ch in this order: channel select, sweep count, waveform, base parameters,
    /// drive feedback and low-Z correction, then the AC current setpoint. Each step runs only if
    /// every earlier step succeeded, so the result is false from the first failure on.
    /// </summary>
    public override bool SetMeasureParameters(int ch)
    {
        bool ok = this.actHW.SelectIVChannel(ch);
        if (ok)
        {
            ok = this.actHW.SelectIVSweepCount(this.ivParams[ch]);
            if (ok)
            {
                Thread.Sleep(200);
                ok = this.actHW.SelectIVWaveform(this.ivParams.get_Waveform(ch));
                Thread.Sleep(200);
            }
        }
        float value = this.ivParams.get_Amplitude(ch);


        int rangeBackup = 0;
        // With wire setup 1, the stored range is swapped for 6 while the base parameters are sent,
        // and the amplitude is later multiplied by 10: an amplitude of 2.5 becomes a setpoint of
        // 25.
        if (this.ivParams.get_WireSetup(ch) == 1)
        {
            rangeBackup = this.ivParams.get_Range(ch);
            value = this.ivParams.get_Amplitude(ch);
            this.ivParams.set_Range(ch, 6);
        }
        if (ok)
        {
            ok = base.SetMeasureParameters(ch);
            if (ok)
            {
                ok = this.actHW.SetCurrentDriveHiZEnabled(ch, !this.ivParams.get_DisableDriveFeedback(ch));
                if (ok)
                {
                    // Low-Z correction is switched on only when drive feedback is disabled and
                    // wire setup is 0; every other combination turns it off.
                    if (this.ivParams.get_DisableDriveFeedback(ch) && this.ivParams.get_WireSetup(ch) == 0)
                    {
                        ok = this.actHW.SetLowZCorrectionEnabled(ch, true);
                    }
                    else
                    {
                        ok = this.actHW.SetLowZCorrectionEnabled(ch, false);
                    }
                }
            }
        }
        if (this.ivParams.get_WireSetup(ch) == 1)
        {
            value *= 10.0f;
        }
        if (ok)
        {
            ok = this.actHW.SetACCurrentSetpoint(ch, value);
        }
        // The saved range is restored even when a step failed, so ivParams never keeps the
        // temporary range 6.
        if (this.ivParams.get_WireSetup(ch) == 1)
        {
            this.ivParams.set_Range(ch, rangeBackup);
        }
        return ok;
    }

    /// <summary>
    /// Runs as the delegate that RunMeasure enqueues. It first blocks until any running measurement
    /// clears MeasureRunning, then puts both channels in mode 0 and programs the ChannelSelect
    /// channel inside setup mode, which it always leaves before starting.
    /// </summary>
    public void RunMeasureRequest()
    {
        MeasurementHandler.Instance.RequestStopMeasure();
        bool continueFlag;
        int channel = this.ivParams.ChannelSelect;
        this.actHW.SetMeasureMode(0, 0);
        this.actHW.SetMeasureMode(1, 0);
        Thread.Sleep(1000);
        this.raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Starting IV Measure--");
        this.actHW.SetCallbackMode(0);
        continueFlag = this.actHW.EnterSetupMode(1);
        if (continueFlag)
        {
            continueFlag = this.ResetMeasureParameters();
            if (continueFlag)
            {
                this.raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Setting IV Measure Parameters--");
                continueFlag = this.SetMeasureParameters(channel);
                if (continueFlag)
                {
                    continueFlag = this.actHW.SetACTMeasurementMode(2);
                }
            }
        }
        Thread.Sleep(3000);
        // Drive is enabled only when every setup step succeeded. Callback mode 2 is chosen only
        // once drive is on; otherwise the mode stays at 0.
        if (continueFlag)
        {
            continueFlag = this.actHW.SetCurrentDriveEnabled(channel, true);
            if (continueFlag)
            {
                this.actHW.SetCallbackMode(2);
            }
            else
            {
                this.actHW.SetCallbackMode(0);
            }
        }
        else
        {
            this.actHW.SetCallbackMode(0);
        }
        this.actHW.EnterSetupMode(0);
        if (continueFlag)
        {
            this.raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--IV Setup Complete Starting Measure--");
            if (ivParams.get_AutoRange(channel))
            {
                this.StartAutorange(channel);
            }
            else
            {
                this.StartMeasure(channel);
            }
        }
        else
        {
            // On any setup failure the run is marked aborted and the handler flags are cleared so
            // another request can start. A sequence command also releases the MultiVu holdoff.
            this.raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.ERROR_MED, "Not all parameter successfully, aborting IV measurement.");
            this.measureStopped = true;
            MeasurementHandler.Instance.ResetMeasureRequest();
            this.MeasureStatus = MeasureBase.MeasurementStatus.MS_Aborted;
            if (this.isSequenceCommand)
            {
                this.isSequenceCommand = false;
                this.app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
            }
        }
    }

    /// <summary>
    /// Marks the run as active and locks log file name changes. The measurement is armed only when
    /// neither channel is already measuring; a second call during a run only sets measuring[ch].
    /// </summary>
    public void StartMeasure(int ch)
    {
        MeasurementHandler.Instance.MeasureRunning = true;
        if (this.isSequenceCommand)
        {
            MeasurementHandler.Instance.SequenceMeasureRunning = true;
        }
        this.app.logger.LockFilenameChange = true; 
        int selected = this.ivParams.ChannelSelect;
        if ((!this.measuring[0]) && (!this.measuring[1]))
        {

            ETOOption.ACTApplication actApp = ACTApplication.Instance();

            actApp.actConsoleDlg.CurrentMeasureParams = this.ivParams;

            ETOOption.ACTMainForm actMainForm = actApp.actConsoleDlg;
            actMainForm.CurrentMeasurementType = MeasurementType.IV;

            // The progress length is sweeps × 0.1 + 50 + 2 × sweeps / frequency: 100 sweeps at
            // frequency 50 give 10 + 50 + 4 = 64.
            double twiceSweepTime = (double)(this.ivParams[selected] << 1) / (double)this.ivParams.get_Frequency(selected);
            actMainForm.StartProgressBar((float)(this.ivParams[selected] * 0.1 + 50.0 + twiceSweepTime));
            actMainForm.AddGrabberCallback();

            // The wait timeout in ms is (sweeps + 1500) × 60 plus the sweep time, so 100 sweeps at
            // frequency 50 give 96000 + 2000 = 98000. Non-PDO hardware uses the sweep time plus
            // 500, here 2500, and polls for data instead of aborting.
            double sweepTimeMs = (double)(this.ivParams[selected] * 1000) / (double)this.ivParams.get_Frequency(selected);
            int timeout = (int)((this.ivParams[selected] + 1500) * 60 + sweepTimeMs);
            if (this.actHW.IsNonPDO())
            {
                timeout = (int)((double)this.ivParams[selected] / (double)this.ivParams.get_Frequency(selected) * 1000.0 + 500.0);
            }
            this.signalTimeoutThreadEvent = new AutoResetEvent(false);
            IVTimeoutTaskInfo state = new IVTimeoutTaskInfo();
            state.parent = this;
            state.otherInfo = "ETO IVTimeout task";
            // Timing comes from the ChannelSelect channel, while the callback state and the arrays
            // use ch. RunMeasureRequest passes ChannelSelect, so the two agree on that path.
            state.channel = ch;
            if (this.actHW.IsNonPDO())
            {
                state.handle = ThreadPool.RegisterWaitForSingleObject(this.signalTimeoutThreadEvent, new WaitOrTimerCallback(IVMeasure.PollingProcNonPDO), state, timeout, true);
            }
            else
            {
                state.handle = ThreadPool.RegisterWaitForSingleObject(this.signalTimeoutThreadEvent, new WaitOrTimerCallback(IVMeasure.TimeoutProc), state, timeout, true);
            }
            this.autorangeComplete[ch] = false;
            this.actHW.OnTypedReady += new TypedDataReadyDelegate(MeasureReadyCallback);

            // Data is stored only when AutoSave is on or the run is a sequence command. Only then
            // is the application's grabber callback attached and the channel enabled on the
            // grabber.
            if (!this.ivParams.AutoSave && !this.isSequenceCommand)
            {
                if (!this.ivParams.AutoSave)
                {
                    this.grabber.StoreData = false;
                }
            }
            else
            {
                if (this.isSequenceCommand)
                {
                    this.abortIVMeasure = false;
                }
                this.raise_LogMessageItem((uint)LoggingSeverity.Debug, "Adding IV retrieved handler.");
                this.grabber.StoreData = true;
                this.grabber.retrievedHandler += new DataRetrievedHandler(actApp.GrabberCallback);
                this.grabber[ch] = true;
            }
        }
        this.measuring[ch] = true;
    }

    /// <summary>
    /// Arms an autorange instead of a fixed measurement. Its timeout is ten times the measure
    /// timeout, 980000 ms for 100 sweeps at frequency 50, and it is always handled by TimeoutProc.
    /// The state carries no channel, and TimeoutProc does not read one.
    /// </summary>
    public void StartAutorange(int ch)
    {
        MeasurementHandler.Instance.MeasureRunning = true;
        if (this.isSequenceCommand)
        {
            MeasurementHandler.Instance.SequenceMeasureRunning = true;
        }
        this.app.logger.LockFilenameChange = true; 
        int selected = this.ivParams.ChannelSelect;
        if ((!this.measuring[0]) && (!this.measuring[1]))
        {
            double sweepTimeMs = (double)(this.ivParams[selected] * 1000) / (double)this.ivParams.get_Frequency(selected);
            int measureTimeout = (int)((this.ivParams[selected] + 1500) * 60 + sweepTimeMs);
            int maxValue = measureTimeout * 10;
            this.signalTimeoutThreadEvent = new AutoResetEvent(false);
            IVTimeoutTaskInfo state = new IVTimeoutTaskInfo();
            state.parent = this;
            state.otherInfo = "ETO IV Autorange Timeout task";
            state.handle = ThreadPool.RegisterWaitForSingleObject(this.signalTimeoutThreadEvent, new WaitOrTimerCallback(IVMeasure.TimeoutProc), state, maxValue, true);

            this.autorangeComplete[ch] = false;
            this.hasRangedUp = false;
            this.hasRangedDown = false;
            this.actHW.OnTypedReady += new TypedDataReadyDelegate(this.AutorangeReadyCallback);
        }
        this.measuring[ch] = true;
    }

    /// <summary>
    /// Returns both channels and the hardware to idle. It sets the timeout event so the pending
    /// wait unregisters without aborting, detaches every handler this class adds, sets sweep count
    /// 1 and measurement mode 0, waits 2 s, puts both channels in mode 4, then clears the shared
    /// flags, the console's params, its grabber callback and the progress bar.
    /// </summary>
    public void StopMeasureRequest()
    {
        int ch = 0;
        do
        {
            this.measuring[ch] = false;
            this.grabber[ch] = false;
            ch++;
        }
        while (ch < 2);
        AutoResetEvent signalTimeoutThreadEvent = this.signalTimeoutThreadEvent;
        if (signalTimeoutThreadEvent != null)
        {
            signalTimeoutThreadEvent.Set();
        }
        this.ResetMeasureParameters();
        this.grabber.retrievedHandler -= new DataRetrievedHandler(this.app.GrabberCallback);
        this.actHW.OnTypedReady -= new TypedDataReadyDelegate(this.MeasureReadyCallback);
        this.actHW.OnTypedReady -= new TypedDataReadyDelegate(this.AutorangeReadyCallback);
        this.actHW.SetCallbackMode(0);
        this.actHW.SelectIVSweepCount(1);
        this.actHW.SetACTMeasurementMode(0);
        Thread.Sleep(2000);
        this.measureStopped = true;
        this.actHW.SetMeasureMode(0, 4);
        this.actHW.SetMeasureMode(1, 4);
        MeasurementHandler.Instance.ResetMeasureRequest();
        this.isSequenceCommand = false;
        this.MeasureStatus = MeasureBase.MeasurementStatus.MS_Ready;

        ETOOption.ACTApplication actApp = ACTApplication.Instance();
        actApp.actConsoleDlg.CurrentMeasureParams = null;
        ETOOption.ACTMainForm actMainForm = actApp.actConsoleDlg;
        actMainForm.RemoveGrabberCallback();
        actMainForm.StopProgressBar();
        actApp.logger.LockFilenameChange = false;
        MeasurementHandler.Instance.MeasureRunning = false;
        actApp.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
    }

    public override int RunSeqCommand()
    {
        this.isSequenceCommand = true;
        return this.RunMeasure();
    }

    /// <summary>
    /// Only marks the run as running, installs ReadACTItems as the handler's range-read delegate
    /// and enqueues RunMeasureRequest. It returns 0 without waiting for the hardware.
    /// </summary>
    public override int RunMeasure()
    {
        this.MeasureStatus = MeasureBase.MeasurementStatus.MS_Running;
        this.measureStopped = false;
        MeasurementHandler.Instance.RangeReadDelegate = new MeasurementRequestDelegate(this.ReadACTItems);
        MeasurementHandler.Instance.EnqueueMeasureRequest(new MeasurementRequestDelegate(this.RunMeasureRequest));
        return 0;
    }

    public override void StopMeasure()
    {
        MeasurementHandler.Instance.EnqueueMeasureRequest(new MeasurementRequestDelegate(this.StopMeasureRequest));
    }

    /// <summary>
    /// Only raises abortIVMeasure and returns 1; no hardware or queue action happens here.
    /// </summary>
    public override int AbortMeasure(int queryAbort)
    {
        this.raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Requesting IV Measure Abort--");
        abortIVMeasure = true;
        return 1;
    }

    /// <summary>
    /// In both branches it unregisters the wait. The null check covers a callback that runs before
    /// the returned handle has been stored in the state. On expiry it also logs and aborts through
    /// CheckTimeout.
    /// </summary>
    private static void TimeoutProc(object state, bool timedOut)
    {
        if (timedOut)
        {
            System.Threading.RegisteredWaitHandle registeredWaitHandle;
            registeredWaitHandle = ((IVTimeoutTaskInfo)state).handle;
            if (registeredWaitHandle != null)
            {
                registeredWaitHandle.Unregister(null);
            }
            ETOOption.ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, "PDO Measure timeout, aborting measurement.");
            ((IVTimeoutTaskInfo)state).parent.CheckTimeout();
        }
        else
        {
            System.Threading.RegisteredWaitHandle registeredWaitHandle;
            registeredWaitHandle = ((IVTimeoutTaskInfo)state).handle;
            if (registeredWaitHandle != null)
            {
                registeredWaitHandle.Unregister(null);
            }
        }
    }

    /// <summary>
    /// After unregistering, it waits for the channel's data for max(sweeps / frequency, 10), with
    /// the quotient truncated to int, so 100 sweeps at frequency 50 give 2, raised to 10. Ready
    /// data is fetched with GetCh1Data for channel 0 and GetCh2Data for channel 1; otherwise it
    /// aborts only while a channel is still measuring.
    /// </summary>
    private static void PollingProcNonPDO(object state, bool timedOut)
    {
        if (timedOut)
        {
            System.Threading.RegisteredWaitHandle registeredWaitHandle;
            ETOOption.ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, "IVMeasure::PollingProcNonPDO() checking data...");

            registeredWaitHandle = ((IVTimeoutTaskInfo)state).handle;
            if (registeredWaitHandle != null)
            {
                registeredWaitHandle.Unregister(null);
            }

            double sweeps = (int)((IVTimeoutTaskInfo)state).parent.ivParams[((IVTimeoutTaskInfo)state).channel];
            int waitTime = (int)(sweeps / ((IVTimeoutTaskInfo)state).parent.ivParams.get_Frequency(((IVTimeoutTaskInfo)state).channel));
            waitTime = Math.Max(waitTime, 10 );
            if (((IVTimeoutTaskInfo)state).parent.actHW.WaitDataReady((uint)((IVTimeoutTaskInfo)state).channel, waitTime))
            {
                if (((IVTimeoutTaskInfo)state).channel == 0)
                {
                    ((IVTimeoutTaskInfo)state).parent.actHW.GetCh1Data();
                }
                if (((IVTimeoutTaskInfo)state).channel == 1)
                {
                    ((IVTimeoutTaskInfo)state).parent.actHW.GetCh2Data();
                }
            }
            else
            {
                if (((IVTimeoutTaskInfo)state).parent.measuring[0] || ((IVTimeoutTaskInfo)state).parent.measuring[1])
                {
                    ETOOption.ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, "IV Measure timeout, aborting measurement.");
                    ((IVTimeoutTaskInfo)state).parent.CheckTimeout();
                }
            }
        }
        else
        {
            System.Threading.RegisteredWaitHandle registeredWaitHandle;
            registeredWaitHandle = ((IVTimeoutTaskInfo)state).handle;
            if (registeredWaitHandle != null)
            {
                registeredWaitHandle.Unregister(null);
            }
        }
    }

    [return:MarshalAs(UnmanagedType.U1)]
    private bool CheckForMeasureCompletion()
    {
        bool complete = this.actHW.DataReadBypassed == false && this.app.logger.LogItemsRemaining == false;
        if (complete)
        {
            isSequenceCommand = false;
            MeasureStatus = MeasureBase.MeasurementStatus.MS_Ready;
            MeasurementHandler.Instance.MeasureRunning = false;
        }
        return complete;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    private bool CheckForWaveformDataLoaded()
    {
        return this.actHW.WaveformDataReceived;
    }

    /// <summary>
    /// Ends a fixed measurement from its data-ready callback. Unlike StopMeasureRequest, it leaves
    /// the sweep count, measurement mode, progress bar and the console's grabber callback
    /// untouched, and it also turns off cached reads.
    /// </summary>
    private void MeasureCleanup()
    {
        int ch = 0;
        do
        {
            this.measuring[ch] = false;
            this.grabber[ch] = false;
            ch++;
        }
        while (ch < 2);
        this.raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--IV Measure Disabling Output--");
        this.actHW.SetMeasureMode(0, 4);
        this.actHW.SetMeasureMode(1, 4);
        this.grabber.retrievedHandler -= new DataRetrievedHandler(this.app.GrabberCallback);
        this.measureStopped = true;
        MeasurementHandler.Instance.ResetMeasureRequest();
        this.MeasureStatus = MeasureBase.MeasurementStatus.MS_Ready;
        this.app.logger.LockFilenameChange = false;
        ACTApplication.Instance().pMultiVu.readCachedValues = false;
        MeasurementHandler.Instance.MeasureRunning = false;
        this.app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    private bool CheckTimeout()
    {
        this.MeasureStatus = MeasureBase.MeasurementStatus.MS_Aborted;
        this.actHW.DataReadBypassed = false;
        this.StopMeasure();
        return true;
    }

    /// <summary>
    /// Setting the event first makes the pending timeout callback unregister instead of aborting.
    /// Only the first reading of the measuring channel ends the run; the other channel's readings
    /// and readings that come while an earlier one is still handled are left alone.
    /// </summary>
    private void MeasureReadyCallback(uint channel)
    {
        lock (this.measuring)
        {
            // channel & 1 folds the reported channel onto the two-entry array, so 2 maps to 0 and
            // 3 maps to 1. The check and the clear happen under one lock.
            if (!this.measuring[channel & 1])
            {
                return;
            }
            this.measuring[channel & 1] = false;
        }
        this.signalTimeoutThreadEvent.Set();
        this.grabber.Datacount = 1;
        this.actHW.OnTypedReady -= new TypedDataReadyDelegate(this.MeasureReadyCallback);
        this.isSequenceCommand = false;
        this.MeasureStatus = MeasureBase.MeasurementStatus.MS_Ready;
        MeasurementHandler.Instance.MeasureRunning = false;
        this.MeasureCleanup();
    }


    /// <summary>
    /// Any params type other than IVParams leaves ivParams null, while the base still receives the
    /// object.
    /// </summary>
    public override void LoadParams(CommandParamsBase commandParams)
    {
        this.ivParams = commandParams as IVParams;
        base.LoadParams(commandParams);
    }
}
