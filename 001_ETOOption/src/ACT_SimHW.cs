/*
 * Stands in for the ACT measurement hardware by keeping two channels of settings and readings in
 * memory, so most channel Set calls store a value and the matching Get call returns it through a
 * pointer. StartSystemOperation registers a thread-pool wait on an AutoResetEvent with a 1000 ms
 * timeout. Each timeout runs WaitProc, which adds one to the numeric channel values through
 * UpdateSimVars and then fires both channel ready callbacks. Signalling the event, which Dispose
 * does through ReleaseSimThread, makes WaitProc unregister the wait and ends the ticks. The
 * waveform point getters run a current/voltage handshake that raises typed-ready events until a
 * countdown reaches its end threshold, and many other overrides only report success.
 */
using System;
#pragma warning disable 1591

/// <summary>
/// Simulated ACT_HWBase; every channel argument indexes a two-element array, so only 0 and 1 are
/// valid and any other value throws IndexOutOfRangeException.
/// </summary>
internal class ACT_SimHW : ACT_HWBase
{
	// Class variable definitions
	public int m_SimPeriod;                                        // milliseconds
	private int m_SimState;

	// variables to check if a write was successful.
	private bool m_bErrorCheckMode;
	private int m_errorCount;
	
    /// <summary>
    /// Per-channel state, element 0 for the first channel and 1 for the second; SetupSimVars
    /// creates every array with length 2 before any override can run.
    /// </summary>
    private float[] simDriveFrequency;
    private float[] simRange;
    private float[] simACCurrent;
    private float[] simDCCurrent;
    private float[] simACVoltage;
    private float[] simDCVoltage;
    private bool[] simCurrentDriveEnabled;
    private bool[] simCurrentDriveHiZEnabled;
    private float[] simLowZCorrectionFactor;
    private bool[] simLowZCorrectionEnabled;
    private int[] simPreampSelected;
    private int[] simPGAGain;
    private int[] simModuleGain;
    private bool[] simAutorangeEnabled;
    private float[] simDSPAveragingTime;
    private float[] simQuadratureVoltage;
    private float[] simADCPeakVoltage;
    private float[] simADCPeakSampleVoltage;
    private float[] simInPhaseVoltage;
    private float[] simADCPeakCurrent;
    private float[] simADCPeakSampleCurrent;
    private float[] simInPhaseCurrent;
    private float[] simQuadratureCurrent;
    private float[] simPhaseAngle;
    private float[] simACResistance;
    private float[] sim2ndHarmonicAmplitude;
    private float[] sim2ndHarmonicPhaseAngle;

    /// <summary>
    /// ivEndQuad sets where the waveform countdown stops: the point getters advance only while
    /// waveformCountdown is above (4 - ivEndQuad) * 256, which is 1024 for 0 and 256 for 3.
    /// </summary>
    private int ivStartQuad;
    private int ivEndQuad;
    /// <summary>
    /// The point index is waveformDatapointCount - waveformCountdown, so each decrement moves the
    /// read one point forward; both start at 0, which reads index 0 and, with ivEndQuad at 0, fails
    /// the countdown test at once.
    /// </summary>
    private int waveformCountdown;
    private int waveformDatapointCount;
    private float[] currentPoints;
    private float[] voltagePoints;
    /// <summary>
    /// Handshake flags: each is set when its getter reads the current index, and both are cleared
    /// together once both halves of the pair have been read, whichever getter runs first.
    /// </summary>
    private bool currentWFPointRetrieved;
    private bool voltageWFPointRetrieved;
    /// <summary>
    /// Filled in SetupSimVars with the same 1024-point, four-quarter layout as the waveform point
    /// buffers.
    /// </summary>
    private float[] triangleWave;

    /// <summary>
    /// Signalled to end the periodic tick; it stays null until StartSimModeThread creates it, and
    /// Dispose uses that null to tell whether there is a tick to stop.
    /// </summary>
    private System.Threading.AutoResetEvent terminateSimThreadEvent;

    public ACT_SimHW()
	{
        // The flag turns true only after every step has run, so the finally block disposes the
        // base if SetupSimVars or anything else before it throws.
        bool constructed = false;
        try
        {

            // m_Running is a base field; it stays false until StartSystemOperation sets it.
            m_Running = false;

            SetupSimVars();
            // default value - virtual device class should query for it
            m_SimPeriod = 1000;		// milliseconds

            m_errorCount = 0;
            m_bErrorCheckMode = false;
            constructed = true;
        }
        finally
        {
            if (constructed == false)
            {
                base.Dispose(true);
            }
        }

    }
    // class destructor
    void ReleaseSimThread()
    {
        // set terminate threads 
        terminateSimThreadEvent.Set();
        // Setting the event makes the registered wait call WaitProc with timedOut false, which
        // unregisters the wait; the one-second sleep gives that pool callback time to run, so
        // Dispose blocks about a second.
        System.Threading.Thread.Sleep(1000);
    }
    // callback function
    public static void WaitProc(Object state, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool timedOut)
    {
        // timedOut is false only when terminateSimThreadEvent was signalled; that path unregisters
        // the wait so no further ticks are queued.
        if (!timedOut)
        {
            // handle is stored in the task info only after RegisterWaitForSingleObject returns, so
            // the null check covers a signal that arrives before that assignment.
            System.Threading.RegisteredWaitHandle rwh = ((ACTSimTaskInfo)state).handle;
            if (rwh != null)
                rwh.Unregister(null);
        }
        else if (System.Threading.Monitor.TryEnter(state))
        {
            // timed out, call simulation task body, then restart timeout
            ((ACTSimTaskInfo)state).parent.UpdateSimVars();
            // Timed out is the normal tick, once per 1000 ms timeout; a tick that comes while the
            // previous one still delivers its readings is skipped. The values advance first and
            // then the ready callbacks of both channels fire with a fresh, zero-initialised
            // packet, so listeners read the already-stepped values.
            TxPDO_Type RxPDO = new TxPDO_Type(0);
            ((ACTSimTaskInfo)state).parent.Ch1ReadyCallback(ref RxPDO);
            ((ACTSimTaskInfo)state).parent.Ch2ReadyCallback(ref RxPDO);
            // Releases the lock TryEnter took on the task info object, which lets the next tick
            // run its body instead of being skipped.
            System.Threading.Monitor.Exit(state);
        }
    }

    // virtual functions overridden here
    //

    // returns TRUE if connection to device is successful, FALSE if not
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool StartSystemOperation()
    {
	    // ReadIniFile comes from the base and runs before m_Running is set and before the tick is
	    // registered.
	    ReadIniFile();
	    m_Running = true;
        // StartSimModeThread always returns true, so this reports success; each call creates a new
        // event and registers another wait.
        return (StartSimModeThread() ? true : false);
    }

    // returns TRUE if disconnect successful, FALSE if error
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool ShutDownSystemOperation([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool recovering)
    {
        // Reports success without stopping anything; the tick is ended by Dispose through
        // ReleaseSimThread, not here.
        return true;
    }

    // returns TRUE if running in simulation environment
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool Simulating()
    {
        return true;
    }

    // functions for querying parameters
    // returns true if recovery is in progress
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool ModuleIsRecovering()
    {
        return false;
    }

    // start recovery
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool ResetSystem()
    {
        return true;
    }

    // get system clock time
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetTimeStamp(double* time)
    {
        *time = 0d;
        // The simulated clock always reads 0.
        return true;
    }

    // ETO specific commands
    // get status code word for ACT module
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetACTStatusCode(int* status, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool forceRead)
    {
        // forceRead has no effect; the call forwards to the one-argument overload.
        return GetACTStatusCode(status);
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetACTStatusCode(int* status)
    {
        // Writes nothing through status, so the caller keeps whatever value it passed in.
        return true;
    }

    // set ACT Measurement Mode
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetACTMeasurementMode(int mode)
    {
        return true;
    }

    // get selected ACT measurement mode
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetACTMeasurementMode(int* mode)
    {
        // Writes nothing through mode, so the caller's value is left as it was.
        return true;
    }

    // set AC drive frequency
    // for setting drive frequency
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetDriveFrequency(int channel, float frequency)
    {
        // Stored with no range check, and the next tick adds 1, so a frequency of 1000 set now
        // reads back as 1001 after one tick.
        simDriveFrequency[channel] = frequency;
        return true;
    }

    // for getting drive frequency
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetDriveFrequency(int channel, float* frequency)
    {
        *frequency = simDriveFrequency[channel];
        return true;
    }

    // set ACT range
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SelectRange(int channel, int range)
    {
        // The int range is stored in a float array, and each tick adds 1 to it like the other
        // numeric settings.
        simRange[channel] = range;
        return true;
    }

    // drive and bias control
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetACCurrentSetpoint(int channel, float setpoint)
    {
        // This array also feeds GetACPeakCurrent, so the simulated peak equals the setpoint plus
        // the ticks since it was set: 2.5 set, then two ticks, reads 4.5 from both getters.
        simACCurrent[channel] = setpoint;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetACCurrentSetpoint(int channel, float* setpoint)
    {
        *setpoint = simACCurrent[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetDCCurrentSetpoint(int channel, float setpoint)
    {
        // Shared with GetDCPeakCurrent in the same way, so the DC peak reading follows this
        // setpoint plus one per tick.
        simDCCurrent[channel] = setpoint;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetDCCurrentSetpoint(int channel, float* setpoint)
    {
        *setpoint = simDCCurrent[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetACVoltageSetpoint(int channel, float setpoint)
    {
        simACVoltage[channel] = setpoint;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetACVoltageSetpoint(int channel, float* setpoint)
    {
        *setpoint = simACVoltage[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetDCVoltageSetpoint(int channel, float setpoint)
    {
        simDCVoltage[channel] = setpoint;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetDCVoltageSetpoint(int channel, float* setpoint)
    {
        *setpoint = simDCVoltage[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetCurrentDriveEnabled(int channel, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool enabled)
    {
        // The bool settings are never touched by UpdateSimVars, so they read back exactly as set.
        simCurrentDriveEnabled[channel] = enabled;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetCurrentDriveEnabled(int channel, bool* enabled)
    {
        *enabled = simCurrentDriveEnabled[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetCurrentDriveHiZEnabled(int channel, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool enabled)
    {
        simCurrentDriveHiZEnabled[channel] = enabled;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetCurrentDriveHiZEnabled(int channel, bool* enabled)
    {
        *enabled = simCurrentDriveHiZEnabled[channel];
        return true;
    }

    // measurement functions
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetACPeakCurrent(int channel, float* current)
    {
        *current = simACCurrent[channel]; ;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetDCPeakCurrent(int channel, float* current)
    {
        *current = simDCCurrent[channel]; ;
        return true;
    }

    /// <summary>
    /// No setter exists for the correction factor; it starts at 0 and rises by 1 each tick, reading
    /// n after n ticks whether or not correction is enabled.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetLowZCorrectionFactor(int channel, float* correction)
    {
        *correction = simLowZCorrectionFactor[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetLowZCorrectionEnabled(int channel, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool enabled)
    {
        // Only the flag is stored; it does not feed into the correction factor reading.
        simLowZCorrectionEnabled[channel] = enabled;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetLowZCorrectionEnabled(int channel, bool* enabled)
    {
        *enabled = simLowZCorrectionEnabled[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SelectPreamp(int channel, int config)
    {
        // The config number also rises by 1 per tick, so config 2 set now reads 3 after one tick.
        simPreampSelected[channel] = config;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetSelectedPreamp(int channel, int* config)
    {
        *config = simPreampSelected[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetPGAGain(int channel, int gainLevel)
    {
        // Writes only the PGA half of the total gain that GetTotalGain rebuilds.
        simPGAGain[channel] = gainLevel;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetPGAGain(int channel, int* gainLevel)
    {
        *gainLevel = simPGAGain[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetModuleGain(int channel, int gainLevel)
    {
        // Writes only the module half of the total gain; the tick adds 1 here too.
        simModuleGain[channel] = gainLevel;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetModuleGain(int channel, int* gainLevel)
    {
        *gainLevel = simModuleGain[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetTotalGain(int channel, int gainLevel)
    {
        // Splits the total into bit 0 for the module gain and the remaining bits for the PGA gain:
        // 5 gives module 1 and PGA 2.
        simModuleGain[channel] = (gainLevel % 2);
        simPGAGain[channel] = (gainLevel >> 1);
        return true;
    }

    /// <summary>
    /// Rebuilds the total as module + (PGA &lt;&lt; 1), undoing SetTotalGain for non-negative
    /// input: module 1 and PGA 2 give 5. Both parts rise by 1 per tick, so one tick later the same
    /// channel reads 2 + (3 &lt;&lt; 1) = 8.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetTotalGain(int channel, int* gainLevel)
    {
        *gainLevel = (simModuleGain[channel] + (simPGAGain[channel] << 1));
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetAutorangeEnable(int channel, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool enable)
    {
        simAutorangeEnabled[channel] = enable;
        // The log shows channels 1-based, so channel 0 is logged as Ch. 1.
        System.String logMessage = System.String.Format("Ch. {0:D} autorange enabled = ", channel + 1);
        if (enable)
            logMessage = logMessage + "true.";
        else
            logMessage = logMessage + "false.";
        raise_LogMessageItem(0, logMessage);
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetAutorangeEnable(int channel, bool* enable)
    {
        *enable = simAutorangeEnabled[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetActualGain(int channel, float* gain)
    {
        // Writes nothing through gain, so the caller's value is left as it was.
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetDSPAveragingTime(int channel, float seconds)
    {
        // Averaging time also rises by 1 per tick, so 0.5 s reads 1.5 s after one tick.
        simDSPAveragingTime[channel] = seconds;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetDSPAveragingTime(int channel, float* seconds)
    {
        *seconds = simDSPAveragingTime[channel];
        return true;
    }

    /// <summary>
    /// The ADC, in-phase, quadrature, phase-angle, AC-resistance and 2nd-harmonic readings have no
    /// setters; each starts at 0 and rises by 1 per tick, so after three ticks all of them read 3
    /// on both channels.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetADCPeakVoltage(int channel, float* voltage)
    {
        *voltage = simADCPeakVoltage[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetADCSamplePeakVoltage(int channel, float* voltage)
    {
        *voltage = simADCPeakSampleVoltage[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetInPhaseVoltage(int channel, float* voltage)
    {
        *voltage = simInPhaseVoltage[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetQuadratureVoltage(int channel, float* voltage)
    {
        *voltage = simQuadratureVoltage[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetADCPeakCurrent(int channel, float* voltage)
    {
        *voltage = simADCPeakCurrent[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetADCSamplePeakCurrent(int channel, float* voltage)
    {
        *voltage = simADCPeakSampleCurrent[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetInPhaseCurrent(int channel, float* voltage)
    {
        *voltage = simInPhaseCurrent[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetQuadratureCurrent(int channel, float* voltage)
    {
        *voltage = simQuadratureCurrent[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetPhaseAngle(int channel, float* angle)
    {
        *angle = simPhaseAngle[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetPhaseDelay(int channel, float* delay)
    {
        *delay = 0.0f;
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetACResistance(int channel, float* resistance)
    {
        *resistance = simACResistance[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool Get2ndHarmonicAmplitude(int channel, float* amplitude)
    {
        *amplitude = sim2ndHarmonicAmplitude[channel];
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool Get2ndHarmonicPhaseAngle(int channel, float* angle)
    {
        *angle = sim2ndHarmonicPhaseAngle[channel];
        return true;
    }

    /// <summary>
    /// This getter and the other harmonic, statistics and compliance-type getters below that have
    /// only a return write nothing through their pointer.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool Get3rdHarmonicAmplitude(int channel, float* amplitude)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool Get3rdHarmonicPhaseAngle(int channel, float* angle)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SetExtraHarmonic(int channel, int harmonic)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetExtraHarmonic(int channel, int* harmonic)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetNthHarmonicAmplitude(int channel, float* amplitude)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetNthHarmonicPhaseAngle(int channel, float* angle)
    {
        return true;
    }

    // statistical results
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetVoltageStdDev(int channel, float* voltage)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetResistanceStdDev(int channel, float* resistance)
    {
        return true;
    }

    // IV curve consistency checking
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SelectIVChannel(int channel)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SelectIVSweepCount(int count)
    {
        return true;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetIVSweepCount(int* count)
    {
        *count = 0;
        return true;
    }

	// the following procedure calls are for collecting the Current and Voltage Vectors
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool SelectIVWaveform(int wf)
    {
        return true;
    }
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool SetDecimationFactor(int dFactor)
	{
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool SelectWaveform(int waveformType)
	{
        return true;
	}

    /// <summary>
    /// Reads the point at waveformDatapointCount - waveformCountdown and marks the current half of
    /// the pair as read; GetVoltageWaveformPoint mirrors this for the voltage half.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetCurrentWaveformPoint(int channel, float* current)
    {
        *current = currentPoints[waveformDatapointCount - waveformCountdown];
        currentWFPointRetrieved = true;
        // Only the second getter of a pair, in either order, clears the flags and moves the
        // countdown, so each index yields one current and one voltage point.
        if (voltageWFPointRetrieved)
        {
            currentWFPointRetrieved = false;
            voltageWFPointRetrieved = false;
            int wfCount = waveformCountdown;
            // With ivEndQuad 0 the threshold is 1024: a countdown of 1025 drops to 1024 and raises
            // another typed-ready, and the next pair sees 1024, which is not above it, so the
            // countdown stays and bypassingDataRead is cleared.
            if (wfCount > (4 - ivEndQuad) * 256)
            {
                //Next data point is available. Trigger typed read
                waveformCountdown = wfCount - 1;
                // The event code is channel plus ACTDataTypes.Circuit, so channel 1 reports
                // Circuit + 1.
                raise_OnTypedReady((uint)channel + (uint)ACTDataTypes.Circuit);
            }
            else
            {
                //Last data point is now available. Allow parent object to perform read.
                bypassingDataRead = false;
            }
        }
        return true;
    }

    /// <summary>
    /// Same pairing rule as GetCurrentWaveformPoint, with the roles of the two flags swapped.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override unsafe bool GetVoltageWaveformPoint(int channel, float* voltage)
    {
        *voltage = voltagePoints[waveformDatapointCount - waveformCountdown];
        voltageWFPointRetrieved = true;
        if (currentWFPointRetrieved)
        {
            currentWFPointRetrieved = false;
            voltageWFPointRetrieved = false;
            int wfCount = waveformCountdown;
            if (wfCount > (4 - ivEndQuad) * 256)
            {
                //Next data point is available. Trigger typed read
                waveformCountdown = wfCount - 1;
                raise_OnTypedReady((uint)channel + (uint)ACTDataTypes.Circuit);
            }
            else
            {
                //Last data point is now available. Allow parent object to perform read.
                bypassingDataRead = false;
            }
        }
        return true;
    }

	// Deprecated for the Simulation class
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool GetPossibleGainSettings(int channel, int[] gains)
	{
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool SetMeasureMode(int channel, int mode)
	{
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override unsafe bool GetMeasureMode(int channel, int* mode)
	{
        *mode = 0;
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool RequestMeasure(int channel)
	{
        return true;
	}

	// Should always be successful on the Simulated Environment
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool EnterSetupMode(byte active)
	{
		return true;
	}

	// sets up what callbacks will be registered; nothing to do in simulation
	public override void SetCallbackMode(int mode)
	{
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override unsafe bool GetVoltageCompliance(int channel, bool* compliance)
	{
        *(sbyte *)compliance = 1;
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override unsafe bool GetHWVoltageCompliance(int channel, bool* compliance)
	{
        *(sbyte *)compliance = 1;
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override unsafe bool GetDriveComplianceActive(int channel, bool* complianceActive)
	{
        *(sbyte *)complianceActive = 0;
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override unsafe bool GetDriveComplianceType(int channel, int* compType)
	{
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override unsafe bool GetDriveCompliance(int channel, bool* compliance)
	{
        *(sbyte *)compliance = 1;
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override unsafe bool GetCurrentDriveCompliance(int channel, bool* compliance)
	{
        *(sbyte *)compliance = 1;
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool GetReadError(ref string readerror)
	{
        // The string is left as passed in.
        return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool RetrieveWaveform(int channel, ref float[,] currentWaveform)
	{
        // The array passed in is left unchanged, and the method still reports success.
        return true;
	}
	
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	public override bool RetrieveVoltageWaveform(int channel, ref float[,] voltageWaveform)
	{
        return true;
	}

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public override bool GetModuleSerial(ref string serial)
    {
        // The fixed serial lets callers tell the simulated module from a real one by this value.
        serial = "sim";
        return true;
    }

    public override void SetWireMode(int mode)
    {
    }

    private void SetupSimVars()
    {
        // Every per-channel array has exactly two elements; the setters and getters index them
        // directly, so they must all exist before any override runs.
        simDriveFrequency = new float[2];
        simRange = new float[2];
        simACCurrent = new float[2];
        simDCCurrent = new float[2];
        simACVoltage = new float[2];
        simDCVoltage = new float[2];
        simCurrentDriveEnabled = new bool[2];
        simCurrentDriveHiZEnabled = new bool[2];
        simLowZCorrectionFactor = new float[2];
        simLowZCorrectionEnabled = new bool[2];
        simPreampSelected = new int[2];
        simPGAGain = new int[2];
        simModuleGain = new int[2];
        simAutorangeEnabled = new bool[2];
        simDSPAveragingTime = new float[2];
        simADCPeakVoltage = new float[2];
        simADCPeakSampleVoltage = new float[2];
        simInPhaseVoltage = new float[2];
        simQuadratureVoltage = new float[2];
        simADCPeakCurrent = new float[2];
        simADCPeakSampleCurrent = new float[2];
        simInPhaseCurrent = new float[2];
        simQuadratureCurrent = new float[2];
        simPhaseAngle = new float[2];
        simACResistance = new float[2];
        sim2ndHarmonicAmplitude = new float[2];
        sim2ndHarmonicPhaseAngle = new float[2];

        // 1024 points, four 256-point quarters, matching the 256 multiplier in the waveform
        // countdown threshold; both buffers are left all zero here.
        currentPoints = new float[1024];
        voltagePoints = new float[1024];


        triangleWave = new float[1024];
        float[] localTW = triangleWave;
        // Fills four 256-point blocks with one constant level each, scaled by 1/255: 0, 254/255
        // (about 0.996), -2/255 (about -0.0078) and -252/255 (about -0.988).
        for (int i = 0; i < 1024; i += 256)
        {
            for (int j = 0; j < 256; j++)
            {
                float loc = 0;
                // i steps by 256, so i / 256 picks the block: 0 for i = 0, 1 for 256, 2 for 512
                // and 3 for 768.
                switch (i / 256)
                {
                    case 0:
                        loc = 0;
                        break;
                    case 1:
                        loc = 254;
                        break;
                    case 2:
                        loc = -2;
                        break;
                    case 3:
                        loc = -252;
                        break;
                }
                // The division is done in double because 255.00 is a double literal, then narrowed
                // back to float.
                localTW[i + j] = (float)(loc / 255.00);
            }
        }

        // Puts each channel into the all-zero, all-false state, so reads before any Set or tick
        // return 0 or false.
        for (int i = 0; i < 2; i++)
        {
            simDriveFrequency[i] = 0;
            simRange[i] = 0;
            simACCurrent[i] = 0;
            simDCCurrent[i] = 0;
            simACVoltage[i] = 0;
            simDCVoltage[i] = 0;
            simCurrentDriveEnabled[i] = false;
            simCurrentDriveHiZEnabled[i] = false;
            simLowZCorrectionFactor[i] = 0;
            simLowZCorrectionEnabled[i] = false;
            simPreampSelected[i] = 0;
            simPGAGain[i] = 0;
            simModuleGain[i] = 0;
            simAutorangeEnabled[i] = false;
            simDSPAveragingTime[i] = 0;
            simADCPeakVoltage[i] = 0;
            simADCPeakSampleVoltage[i] = 0;
            simInPhaseVoltage[i] = 0;
            simQuadratureVoltage[i] = 0;
            simADCPeakCurrent[i] = 0;
            simADCPeakSampleCurrent[i] = 0;
            simInPhaseCurrent[i] = 0;
            simQuadratureCurrent[i] = 0;
            simPhaseAngle[i] = 0;
            simACResistance[i] = 0;
            sim2ndHarmonicAmplitude[i] = 0;
            sim2ndHarmonicPhaseAngle[i] = 0;
        }
    }

    // main body of simulation task
    private void UpdateSimVars()
    {
        // Adds 1 to every numeric per-channel value, settings included, and leaves the four bool
        // arrays alone; it runs on a pool thread while Set and Get take no lock, so a read can
        // land before or after a tick's increment.
        for (int i = 0; i < 2; i++)
        {
            simDriveFrequency[i]++;
            simRange[i]++;
            simACCurrent[i]++;
            simDCCurrent[i]++;
            simACVoltage[i]++;
            simDCVoltage[i]++;
            simLowZCorrectionFactor[i]++;
            simPreampSelected[i]++;
            simPGAGain[i]++;
            simModuleGain[i]++;
            simDSPAveragingTime[i]++;
            simADCPeakSampleVoltage[i]++;
            simInPhaseVoltage[i]++;
            simADCPeakVoltage[i]++;
            simQuadratureVoltage[i]++;
            simADCPeakSampleCurrent[i]++;
            simInPhaseCurrent[i]++;
            simADCPeakCurrent[i]++;
            simQuadratureCurrent[i]++;
            simPhaseAngle[i]++;
            simACResistance[i]++;
            sim2ndHarmonicAmplitude[i]++;
            sim2ndHarmonicPhaseAngle[i]++;
        }
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    private bool StartSimModeThread()
    {
        // start the system simulation threads
        // will simulate a system start from a shutdown state
        // creates a wait handle that repeatedly calls the system simulator body
        terminateSimThreadEvent = new System.Threading.AutoResetEvent(false);
        // The task info is passed as the callback state and, through Monitor.TryEnter in WaitProc,
        // is also the lock that keeps ticks from overlapping.
        ACTSimTaskInfo TaskInfo = new ACTSimTaskInfo();

        TaskInfo.parent = this;
        TaskInfo.otherInfo = "ETO Sim Thread task";
        // Timeout 1000 ms with executeOnlyOnce false: the wait re-arms after each timeout, so
        // WaitProc runs about once a second until the event is signalled.
        TaskInfo.handle = System.Threading.ThreadPool.RegisterWaitForSingleObject(terminateSimThreadEvent, new System.Threading.WaitOrTimerCallback(WaitProc), TaskInfo, 1000, false);
        return true;

    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    private bool StopSimModeThread()
    {
        // stop the system simulation threads

        // set terminate threads 
        terminateSimThreadEvent.Set();
        // Same stop sequence as ReleaseSimThread: signal, then wait a second for WaitProc to
        // unregister.
        System.Threading.Thread.Sleep(1000);

        return true;
    }

    /// <summary>
    /// Forwards to StartSimModeThread, so it also always returns true.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    private bool SetUpSimMode()
    {
        // should be called by the Start procedure
        return (StartSimModeThread() ? true : false);
    }

    void DoACT_Sim(int ACT_Cmd)
    {
    }

    [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
    protected override void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
    {
        // On the disposing path the tick is stopped before the base is disposed; the finally block
        // still disposes the base if stopping throws.
        if (disposing)
        {

            try
            {
                // The tick runs only once StartSystemOperation has started it.
                if (terminateSimThreadEvent != null)
                {
                    // Blocks about one second because ReleaseSimThread sleeps after signalling.
                    ReleaseSimThread();
                }
            }
            finally
            {
                base.Dispose(true);
            }
        }
        else
        {
            // The finalizer path does not touch terminateSimThreadEvent and only disposes the
            // base.
            base.Dispose(false);
        }
    }
}
#pragma warning restore 1591
