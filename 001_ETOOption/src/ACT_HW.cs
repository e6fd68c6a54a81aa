/*
 * Controls a two-channel measurement module on a CAN bus through the QdCan singleton. Most setters
 * write one value to a fixed object index and subindex on node m_NodeID, and most getters either
 * read such a value or copy it from per-channel cache arrays, depending on useCachedData.
 * StartSystemOperation reads the ini file and calls Connect, which starts the bus, reads version
 * strings, sets up two PDOs with Ch1ReadyCallback and Ch2ReadyCallback, and writes channel
 * defaults; ShutDownSystemOperation removes those subscriptions again. Writes make at most two
 * attempts and are spaced and serialised by DelayWrite, which locks on cachedFreq. SetCallbackMode
 * decides whether the ready event loads the data cache (GetData) or a waveform (GetWaveformData),
 * and the waveform getters then hand out one point per current/voltage pair by counting down
 * waveformCountdown.
 */
using System;
using System.Diagnostics;
using System.Runtime.ConstrainedExecution;
using System.Threading;

internal partial class ACT_HW : ACT_HWBase
{
    /// <summary>
    /// Time of the most recent bus write. DelayWrite measures the gap since this moment to space
    /// out consecutive writes.
    /// </summary>
    DateTime lastWriteTime;
    int waveformIterator;

    
    // Class variables
    bool m_bErrorCheckMode;
    /// <summary>
    /// Set to zero in the constructor; not read anywhere in this class.
    /// </summary>
    int m_errorCount;

    /// <summary>
    /// Returned unchanged by GetReadError. The constructor sets it to an empty string.
    /// </summary>
    string m_readError;

    bool m_Compliant; // Compliant with voltage measure required on AUX line
    int wireMode;  // 0 = normal 2-pole, 1 = 3 wire operation.
    // current callback mode
    private int m_currentCallbackMode;

    // Data caching
    bool useCachedData;
    /// <summary>
    /// Starts true in the constructor; not read anywhere in this class.
    /// </summary>
    bool waveformComplete;

    /// <summary>
    /// Returned by GetACTStatusCode when useCachedData is set, instead of a bus read.
    /// </summary>
    int cachedStatusCode;
    /// <summary>
    /// Cached measurement mode, stored as sbyte and widened to int by GetACTMeasurementMode.
    /// </summary>
    sbyte cachedMeasurementMode;
    /// <summary>
    /// Each cached array below holds two elements, indexed by channel 0 or 1, and is read by the
    /// matching getter while useCachedData is true. This array is also the lock object DelayWrite
    /// uses to serialise writes.
    /// </summary>
    float[] cachedFreq;
    float[] cachedAcAmp;
    float[] cachedDcOffset;
    float[] cachedResistance;
    float[] cachedAdcVoltAmp;
    float[] cachedInPhaseVolt;
    float[] cachedQuadVolt;
    float[] cachedPhaseAngle;
    float[] cachedVoltageStdDev;
    float[] cachedResistanceStdDev;
    float[] cachedHarmonic2nd;
    float[] cachedHarmonicPhase2nd;
    float[] cachedHarmonic3rd;
    float[] cachedHarmonicPhase3rd;
    /// <summary>
    /// Harmonic number chosen through SetExtraHarmonic, kept per channel. GetExtraHarmonic widens
    /// it from sbyte to int.
    /// </summary>
    sbyte[] cachedExtraHarmonicNumber;
    float[] cachedHarmonicExtra;
    float[] cachedHarmonicPhaseExtra;
    /// <summary>
    /// Waveform samples indexed as [channel, point], sized 2 × 1024 by the constructor.
    /// RetrieveWaveform copies the whole array out.
    /// </summary>
    float[,] currentWaveform;
    /// <summary>
    /// Voltage counterpart of currentWaveform, with the same [channel, point] layout and the same 2
    /// × 1024 size.
    /// </summary>
    float[,] voltageWaveform;
    /// <summary>
    /// Number of valid points in the loaded waveform. GetWaveformData halves it when ivEndQuad is
    /// 2.
    /// </summary>
    int waveformDatapointCount;
    /// <summary>
    /// Gates both waveform point getters: while false they write nothing and return false.
    /// </summary>
    bool waveformGood;
    /// <summary>
    /// Time of the waveform's last point. GetTimeStamp steps back from it by waveformCountdown ×
    /// waveformTimeDivision while bypassingDataRead is set.
    /// </summary>
    double waveformTimestamp;
    /// <summary>
    /// Seconds between waveform points, set by SetDriveFrequency to one period divided into 1024
    /// points.
    /// </summary>
    double waveformTimeDivision;
    /// <summary>
    /// Points not yet handed out. The next point index is waveformDatapointCount −
    /// waveformCountdown, so this field counts down from the point count to 0.
    /// </summary>
    int waveformCountdown;
    /// <summary>
    /// Pairing flags: the countdown advances only after both the current and the voltage value of
    /// the same point have been read, in either order.
    /// </summary>
    bool currentWFPointRetrieved;
    bool voltageWFPointRetrieved;
    /// <summary>
    /// Starts at 0; not read anywhere in this class.
    /// </summary>
    int ivStartQuad;
    /// <summary>
    /// Set to 4 or 2 by SelectIVWaveform. The value 2 makes GetWaveformData use only the first half
    /// of the loaded points.
    /// </summary>
    int ivEndQuad;


    /// <summary>
    /// Timestamp returned by GetTimeStamp whenever bypassingDataRead is false.
    /// </summary>
    double cachedTime;

    /// <summary>
    /// Bus interface, taken from QdCan.Instance() in the constructor. Cleanup disposes it and sets
    /// it to null, after which any bus call on this object fails.
    /// </summary>
    QdCan pQdCan;
    SromManager pSromMan;
    /// <summary>
    /// Created by StartPollingThread. Signalling it makes WaitProc unregister the pool wait.
    /// </summary>
    AutoResetEvent signalThreadEvent;

    /// <summary>
    /// When true, LogCANMessage re-logs the bus's debug-level and higher messages at Debug
    /// severity. Set only from the ini key Config/DebugOutput.
    /// </summary>
    bool debugOut;

    // Constructor
    public ACT_HW()
    {
        // Routes this object's log events to the application logger from construction, so every
        // later message, including the serial-number read below, is recorded.
        LogMessageItem += ETOOption.ACTApplication.Instance().LogMessage;

        // Error count for reset
        m_errorCount = 0;
        // The node ID is assigned before GetModuleSerial below, because that read addresses the
        // node.
        m_bErrorCheckMode = false;

        // Config module address                 
        m_NodeID = 19;

        // Two cache arrays per measured quantity, one element for each channel.
        waveformComplete = true;

        useCachedData = true;
        cacheDataValid = false;
        m_readError = "";

        // Create stuff for caching
        cachedFreq = new float[2];
        cachedAcAmp = new float[2];
        cachedDcOffset = new float[2];
        cachedResistance = new float[2];
        cachedAdcVoltAmp = new float[2];
        cachedInPhaseVolt = new float[2];
        cachedQuadVolt = new float[2];
        cachedPhaseAngle = new float[2];
        cachedVoltageStdDev = new float[2];
        cachedResistanceStdDev = new float[2];
        cachedHarmonic2nd = new float[2];
        cachedHarmonicPhase2nd = new float[2];
        cachedHarmonic3rd = new float[2];
        cachedHarmonicPhase3rd = new float[2];
        cachedExtraHarmonicNumber = new sbyte[2];
        cachedHarmonicExtra = new float[2];
        cachedHarmonicPhaseExtra = new float[2];
        // Each waveform buffer holds up to 1024 points per channel.
        currentWaveform = new float[2, 1024];
        voltageWaveform = new float[2, 1024];

        lastWriteTime = DateTime.Now;

        ivStartQuad = 0;
        // Defaults match SelectIVWaveform case 0 (full range, ivEndQuad 4).
        ivEndQuad = 4;

        // Held so every method of this object talks to the same bus singleton.
        pQdCan = QdCan.Instance();

        // Debug messaging
        debugOut = false;
        // Only the exact string "1" turns debug output on; any other value, or a missing key
        // (default "0"), leaves it off.
        IniFile pIni = new IniFile(m_IniFileName);
        if (pIni.GetValue("Config", "DebugOutput", "0") == "1")
            debugOut = true;

        // get the module serial number
        if (!GetModuleSerial(ref serialNo)) serialNo = "Unknown";
        // A failed read and an empty result both give "Unknown".
        if (serialNo == "") serialNo = "Unknown";

        // We are in standard 2-pole wiring mode.
        wireMode = 0;
        // The value −1 matches no callback mode, so the first SetCallbackMode call only adds a
        // handler and removes nothing.
        m_currentCallbackMode = -1;
        m_currentMeasurementMode = -1;
        m_nonPDO = false;
        m_lastCh1BlockCount = 0;
        m_lastCh2BlockCount = 0;
    }

    /// <summary>
    /// Standard dispose pattern: the managed bus connection is released only when disposing is
    /// true, and the base class is always disposed.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            // The finally block makes base.Dispose(true) run even if Cleanup throws.
            try
            {
                Cleanup();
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


    // Management
    void Cleanup()
    {
        // Stops operation first if it is still running, so the node is put pre-operational and the
        // PDO events are cleared before the bus object goes away.
        if (m_Running == true)
		    ShutDownSystemOperation(false);

        pQdCan.FinalizeMe();
        if (pQdCan != null)
            pQdCan.Dispose();
        pQdCan = null;
    }

    /// <summary>
    /// Handler for OnInternalTypedReady while callback mode is 1. It passes the event's channel
    /// number, cast to int, to LoadDataCache.
    /// </summary>
    override public void GetData(uint channel)
    {
        LoadDataCache((int) channel);
    }

	/// <summary>
	/// Returns false as soon as bus start-up or either version read fails. After that it returns
	/// true even if PDO setup or one of the default writes fails, because those results are
	/// ignored.
	/// </summary>
	public bool Connect()
	{
		bool successfulConnect = true;
		string pTempStr = "";

		raise_LogMessageItem((uint)LoggingSeverity.Status, "Initializing ETO Hardware layer.");
		// A non-zero return from Initialize is a failure code. It is logged, and the method
		// returns before subscribing to bus log messages.
		int success = pQdCan.Initialize();
		if (success != 0)
		{
			string messageString = string.Format("Error!  Failed to start network communications, err code: {0:D}", success);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, messageString);
            return false;
        }

		// ShutDownSystemOperation removes this subscription, so a restart through Connect does not
		// add it twice.
		pQdCan.LogMessageItem += LogCANMessage;

		// HW version check
		pTempStr = "";
		// CANopen object 0x1009 is the manufacturer hardware version, read as a string from
		// subindex 0.
		success = pQdCan.GetSDO(0x1009, 0, 8, m_NodeID, ref pTempStr);
		if (success != 0)
		{
			raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  Failed to get ETO module device HW version.");
			return false;
		}
		m_strHWversion = pTempStr;

		// SW version check
		pTempStr = "";
		// CANopen object 0x100A is the manufacturer software version.
		success = pQdCan.GetSDO(0x100A, 0, 8, m_NodeID, ref pTempStr);
		if (success != 0)
		{
			raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  Failed to get ETO module device SW version.");
			return false;
		}
		// Trailing NUL characters are trimmed only for the log line; m_strSWversion keeps the
		// string as received.
		char[] trimArray = new char[1] { '\0' };
		raise_LogMessageItem((uint)LoggingSeverity.Info, "FW Version: " + pTempStr.Trim(trimArray));
		m_strSWversion = pTempStr;

		// CheckNonPDO sets m_nonPDO, which chooses between no PDOs at all (bypassPDO) and PDO
		// setup with per-channel callbacks.
		CheckNonPDO();
		if (m_nonPDO)
		{
			bypassPDO = true;
			raise_LogMessageItem((uint)LoggingSeverity.Info, "Software setup for non-PDO operation.");
		}
		else
		{
			raise_LogMessageItem((uint)LoggingSeverity.Debug, "Setting up PDOs");
			SetupPdos();

			/* Register the event handler for the network by assigning a delegates with queues */
			raise_LogMessageItem((uint)LoggingSeverity.Debug, "Registering Pdo1 callback.");

			// The CANopen predefined COB-IDs for the first two transmit PDOs are 0x180 + node and
			// 0x280 + node; with node 19 these are 0x193 (403) and 0x293 (659).
			pQdCan.RegisterEventForPdo(m_NodeID + 0x180, Ch1ReadyCallback);
			raise_LogMessageItem((uint)LoggingSeverity.Debug, "Registering Pdo2 callback.");

			pQdCan.RegisterEventForPdo(m_NodeID + 0x280, Ch2ReadyCallback);
			raise_LogMessageItem((uint)LoggingSeverity.Info, "Software setup for PDO operation.");
		}

		// Default the 3rd harmonic to extra
		raise_LogMessageItem((uint)LoggingSeverity.Debug, "Setting 3rd harmonic as extra for chan 1.");
		// Defaults for both channels: extra harmonic 3, measure mode 4 and current drive off.
		// Results are not checked.
		SetExtraHarmonic(0, 3);

		raise_LogMessageItem((uint)LoggingSeverity.Debug, "Setting 3rd harmonic as extra for chan 2.");
		SetExtraHarmonic(1, 3);

		// Default the measurement mode to two-channel.
		SetMeasureMode(0, 4);
		SetMeasureMode(1, 4);

		// Make sure current drive is off
		SetCurrentDriveEnabled(0, false);
		SetCurrentDriveEnabled(1, false);

		return true;
    }


	/// <summary>
	/// Configures and creates one PDO per channel on COB-IDs 0x180 + node and 0x280 + node, then
	/// moves the node to operational. A failure on channel 1 returns before channel 2 is touched.
	/// </summary>
	public bool SetupPdos()
	{
		string pMessageString;

		// Configure Channel 1 PDOs
		if (!pQdCan.ConfigurePDO(m_NodeID, 1, 255, 0))
		{
			// ConfigurePDO reports success as true, while CreatePDO below reports failure as 0,
			// the opposite of the SDO calls, where 0 means success.
			raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  Failed to configure ETO PDO 1.");
			return false;
		}
		pMessageString = string.Format("Setup PDO1 with COB-ID {0:D}.", m_NodeID + 0x180);
		raise_LogMessageItem((uint)LoggingSeverity.Debug, pMessageString);

		// A CreatePDO result of 0 is treated as failure.
		if (pQdCan.CreatePDO(m_NodeID, 1, 0, 1, 4, 7, m_NodeID + 0x180, 0) == 0)
		{
			raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  Failed to create ETO PDO 1.");
			return false;
		}

		// Configure Channel 2 PDOs
		if (!pQdCan.ConfigurePDO(m_NodeID, 2, 255, 0))
		{
			raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  Failed to configure ETO PDO 2.");
			return false;
		}
		pMessageString = string.Format("Setup PDO2 with COB-ID {0:D}.", m_NodeID + 0x280);
		raise_LogMessageItem((uint)LoggingSeverity.Debug, pMessageString);

		if (pQdCan.CreatePDO(m_NodeID, 2, 0, 1, 4, 7, m_NodeID + 0x280, 0) == 0)
		{
			raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  Failed to create ETO PDO 2.");
			return false;
		}

		// The node is made operational only after both PDOs exist; the result of this call is not
		// checked.
		pQdCan.SetOperational(m_NodeID);

		return true;
	}

     /// <summary>
     /// Ini settings are read before Connect, so any values they set are in place when the bus
     /// starts. m_Running becomes true only after a successful connect.
     /// </summary>
     public override bool StartSystemOperation()
    {
        ReadIniFile();

        if (!Connect())
        {
            raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  ETO module not available.");
            return false;
        }

        m_Running = true;
        return true;
    }

    /// <summary>
    /// Puts the node pre-operational, detaches the bus log handler and drops the PDO event
    /// registrations. It returns true in every case shown; the recovering argument is not used.
    /// </summary>
    public override bool ShutDownSystemOperation(bool recovering)
    {
        // Set module pre-op
        pQdCan.SetPreOperational(m_NodeID);
        // Connect adds these again when the system is started once more.
        pQdCan.LogMessageItem -= LogCANMessage;
        // Clears the PDO callbacks registered by Connect, so a later Connect can register them
        // again.
        pQdCan.ClearPdoEvents();
        m_Running = false;
        return true;
    }

    /// <summary>
    /// Always false.
    /// </summary>
    public override bool ModuleIsRecovering()
    {
        // Not used in ETO module
        return false;
    }

    /// <summary>
    /// Always false: this class drives hardware only.
    /// </summary>
    public override bool Simulating()
    {
        return false;
    }

    /// <summary>
    /// Restarts the bus session by shutting down and then running the full start-up again,
    /// including the ini read and Connect.
    /// </summary>
    public override bool ResetSystem()
    {
        // Reset ACT communications. Useful for drive control and other general failures.
        if (!ShutDownSystemOperation(true)) return false;
        // Any failure inside Connect appears here as a single restart failure.
        if (!StartSystemOperation())
        {
            raise_LogMessageItem((uint)LoggingSeverity.Severe, "Error!  Failed to restart ETO hardware operation.");
            return false;
        }
        return true;
    }

    // Time
    public override unsafe bool GetTimeStamp(double* time)
    {
        // Outside bypass mode the cached time is returned. In bypass mode the time is
        // reconstructed from the waveform: with waveformTimestamp 100.0, waveformCountdown 512 and
        // waveformTimeDivision 1/1024/10 Hz ≈ 9.77e-5 s, the result is 100.0 − 0.05 = 99.95.
        if (!bypassingDataRead)
            *time = cachedTime;
        else
            *time = waveformTimestamp - ((waveformCountdown) * waveformTimeDivision);

        return true;
    }	

    // System Status
    public override unsafe bool GetACTStatusCode(int* status, bool forceRead)
    {
		// Overrides useCachedData for a single call: forceRead true gives a live bus read, false
		// uses the cache. The original flag is restored afterwards.
		bool retVal;
		bool origVal = useCachedData;

		// This changes a field shared with every other getter, so a getter running on another
		// thread during this call sees the temporary setting.
		useCachedData = forceRead ? false : true;
		retVal = GetACTStatusCode(status);
		useCachedData = origVal;

		return retVal;
    }

    /// <summary>
    /// Cached path: copies cachedStatusCode and returns cacheDataValid, so a stale value is still
    /// copied but the call reports false. Live path: reads subindex 1 of the same object that
    /// SetACTMeasurementMode writes at subindex 2.
    /// </summary>
    public override unsafe bool GetACTStatusCode(int* status)
    {
		bool success = true;

		if (useCachedData)
        {
            *status = cachedStatusCode;
            success = false;

            if (cacheDataValid) success = true;
        }
        else
        {             
            // GetSDO returns 0 on success and an error code otherwise; the status value is written
            // straight through the pointer.
            int ret = pQdCan.GetSDO(24656, 1, 2, m_NodeID, status);

			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetACTStatusCode, err code {0:D}", ret);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
			else
			{
				string messageString = string.Format("Retrieving ETO status code: {0:D}.", *status);
				raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
			}
        }

        return success;
    }

    // Measure Mode Control
    public override bool SetACTMeasurementMode(int mode)
    {
        // Mode 2 turns on bypassingDataRead before the write, which changes GetTimeStamp to use
        // waveform timing. It is turned off again if the write fails.
        int retryCount, ret;
        bool success = true;

        if (2 == mode)
        {
            bypassingDataRead = true;
        }
        else bypassingDataRead = false;

        string messageString = string.Format("Setting ETO measure mode to {0:D}.", mode);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        // Computes mode modulo 3 for non-negative values: mode 4 gives 4 − 3 = 1, and mode 2 stays
        // 2. m_currentMeasurementMode keeps the uncooked value.
        int cookedMode = mode - ((mode / 3) * 3);

        // Retry pattern used throughout: at most two sends, 100 ms apart (retryCount 1 → 2 → 3
        // ends the loop), followed by a 60 ms gap before any next write.
        retryCount = 1;
        do
        {
            ret = pQdCan.SendSDO(24656, 2, 0, m_NodeID, cookedMode);
            if (ret == 0) break;
            DelayWrite(100);

            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

		// If all attempts fail, bypass mode is reverted only when it was set by this call (mode
		// 2).
		if (ret != 0)
		{
			if (2 == mode)
			{
				bypassingDataRead = false;
			}

			string errorString = string.Format("Error! ACT_HW::SetACTMeasurementMode, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}
		else
		{
			// Records the requested mode only after a successful write.
			m_currentMeasurementMode = mode;
		}

		return success;
	}

	/// <summary>
	/// The cached path returns true only when cacheDataValid is set. The live path reads subindex
	/// 2, the subindex SetACTMeasurementMode writes.
	/// </summary>
	public override unsafe bool GetACTMeasurementMode(int* mode)
    {
		bool success = true;

		if (useCachedData)
        {
            *mode = cachedMeasurementMode;
            success = false;

            if (cacheDataValid) success = true;
        }
        else
        {
        	int ret = pQdCan.GetSDO(24656, 2, 0, m_NodeID, mode);
        	if (ret != 0)
        	{
        		string errorString = string.Format("Error! ACT_HW::GetACTMeasurementMode, err code {0:D}", ret);
        		raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
        		success = false;
        	}
        }

        return success;
    }

    // Driving
    public override bool SetDriveFrequency(int channel, float frequency)
    {
		// Each channel-1 object index used in this class is its channel-0 index plus 256, e.g.
		// 24848 and 25104, so channel-0 and channel-1 values never share an object.
		int retryCount, ret;
		bool success = true;

		// Invalid channels are logged and rejected before anything is sent.
		if (!IsChannelRangeOk(channel, "ETO_HW::SetDriveFrequency")) return false;

		string messageString = string.Format("Ch. {0:D} drive frequency = {1:G} Hz.", channel + 1, frequency);
        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);

        // The frequency is widened to double for the write.
        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24848, 1, 6, m_NodeID, (double)frequency);
                if (ret == 0) break;
                DelayWrite(100);

                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25104, 1, 6, m_NodeID, (double)frequency);
                if (ret == 0) break;
                DelayWrite(100);

                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetDriveFrequency channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}
		// Sets the time per waveform point from the frequency, whether or not the write succeeded
		// and for either channel, since the field is shared. At 10 Hz this is 1/1024/10 ≈ 97.7 µs.
		// A frequency of 0 gives infinity.
		waveformTimeDivision = (1.0 / 1024.0) / (double)frequency;

		return success;
    }

    /// <summary>
    /// The live read uses subindex 2 of the drive object, not subindex 1, which SetDriveFrequency
    /// writes. The cached path returns true only when cacheDataValid is set.
    /// </summary>
    public override unsafe bool GetDriveFrequency(int channel, float* frequency)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetDriveFrequency")) return false;

		if (useCachedData)
        {
            *frequency = cachedFreq[channel];
            success = false;

            if (cacheDataValid) success = true;
        }
        else
        {
        	int ret;
			if (0 == channel)
		    {
				ret = pQdCan.GetSDO(24848, 2, 6, m_NodeID, frequency);
			}
			else
		    {
				ret = pQdCan.GetSDO(25104, 2, 6, m_NodeID, frequency);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetDriveFrequency channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}

		}

        return success;
    }

    /// <summary>
    /// The range must be 0 to 6. Values outside that range are rejected without any log message,
    /// and before the channel check.
    /// </summary>
    public override bool SelectRange(int channel, int range)
    {
		int retryCount, ret;
		bool success = true;

		if (range < 0 || range > 6) return false;

		if (!IsChannelRangeOk(channel, "ETO_HW::SelectRange")) return false;

		string messageString = string.Format("Ch. {0:D} range = {1:D}.", channel + 1, range);
        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24848, 3, 0, m_NodeID, range);
                if (ret == 0) break;
                DelayWrite(100);

                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25104, 3, 0, m_NodeID, range);
                if (ret == 0) break;
                DelayWrite(100);

                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SelectRange channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success; 
    }

    /// <summary>
    /// Writes the AC drive amplitude to subindex 6 of the channel's drive object.
    /// SetACVoltageSetpoint also comes through here, with its value multiplied by 10.
    /// </summary>
    public override bool SetACCurrentSetpoint(int channel, float setpoint)
    {
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetACCurrentSetpoint")) return false;

		string messageString = string.Format("Ch. {0:D} drive amplitude = {1:G} mA.", channel + 1, setpoint);
        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24848, 6, 6, m_NodeID, (double)setpoint);
                if (ret == 0) break;
                DelayWrite(100);

                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25104, 6, 6, m_NodeID, (double)setpoint);
                if (ret == 0) break;
                DelayWrite(100);

                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetACCurrentSetpoint channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Valid only in wire mode 0; returns false in any other mode. The cached path copies
    /// cachedAcAmp and returns true without checking cacheDataValid.
    /// </summary>
    public override unsafe bool GetACCurrentSetpoint(int channel, float* setpoint)
    {
		bool success = true;

		if (wireMode != 0)
			return false;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetACCurrentSetpoint")) return false;

		if (useCachedData)
        {
            *setpoint = cachedAcAmp[channel];
        }
        else
        {    
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24848, 6, 6, m_NodeID, setpoint);
			}
			else
			{
				ret = pQdCan.GetSDO(25104, 6, 6, m_NodeID, setpoint);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetACCurrentSetpoint channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Writes subindex 7 of the channel's drive object. In wire mode 0 the value is logged as mA;
    /// otherwise it is logged as volts, divided by 10. Both branches send the same number.
    /// </summary>
    public override bool SetDCCurrentSetpoint(int channel, float setpoint)
    {
		int HWChannel, retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetDCCurrentSetpoint")) return false;

		float tempSetpoint = 0.0f;

        // HWChannel is the 1-based channel number used in log text.
        if (wireMode == 0)
        {
            HWChannel = channel + 1;
            string messageString = string.Format("Ch. {0:D} DC current setpoint = {1:G} mA.", HWChannel, setpoint);
            raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);
        }
        else  // voltage wiring we want the DC voltage setpoint, not current
        {
            // tempSetpoint equals setpoint here, so the voltage-wiring writes below send exactly
            // the value that was passed in.
            tempSetpoint = setpoint;
            HWChannel = channel + 1;
            string messageString = string.Format("Ch. {0:D} DC voltage setpoint = {1:G} V.", HWChannel, setpoint / 10);
            raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);
        }

        // Channel selects the object, and wire mode selects which local is sent.
        if (0 == channel)
        {
            if (wireMode == 0)
            {
                retryCount = 1;
                do
                {
                    ret = pQdCan.SendSDO(24848, 7, 6, m_NodeID, (double)setpoint);
                    if (ret == 0) break;
                    DelayWrite(100);
                    ++retryCount;
                } while (retryCount < 3);
                DelayWrite();
            }
            else // voltage wiring
            {
                retryCount = 1;
                do
                {
                    ret = pQdCan.SendSDO(24848, 7, 6, m_NodeID, (double)tempSetpoint);
                    if (ret == 0) break;
                    DelayWrite(100);
                    ++retryCount;
                } while (retryCount < 3);
                DelayWrite();
            }
        }
        else
        {
            if (wireMode == 0)
            {
                retryCount = 1;
                do
                {
                    ret = pQdCan.SendSDO(25104, 7, 6, m_NodeID, (double)setpoint);
                    if (ret == 0) break;
                    DelayWrite(100);
                    ++retryCount;
                } while (retryCount < 3);
                DelayWrite();
            }
            else // voltage wiring
            {
                retryCount = 1;
                do
                {
                   ret = pQdCan.SendSDO(25104, 7, 6, m_NodeID, (double)tempSetpoint);
                    if (ret == 0) break;
                    DelayWrite(100);
                    ++retryCount;
                } while (retryCount < 3);
                DelayWrite();
            }
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetDCCurrentSetpoint, channel {1:D}, err code {0:D}", ret, HWChannel);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Wire mode 0 only. It reads subindex 7, the value written by SetDCCurrentSetpoint; the cached
    /// path uses cachedDcOffset.
    /// </summary>
    public override unsafe bool GetDCCurrentSetpoint(int channel, float* setpoint)
    {
		bool success = true;

		if (wireMode != 0)
			return false;
        
		if (!IsChannelRangeOk(channel, "ETO_HW::GetDCCurrentSetpoint")) return false;

		if (useCachedData)
		{
			*setpoint = cachedDcOffset[channel];
		}
		else
		{   
			int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24848, 7, 6, m_NodeID, setpoint);
			}
			else
			{
				ret = pQdCan.GetSDO(25104, 7, 6, m_NodeID, setpoint);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetDCCurrentSetpoint channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

		return success;
    }

   /// <summary>
   /// Voltage is sent as ten times its value through the current path, so 1.5 V goes out as 15 and
   /// is logged as 1.5 V only in wire mode 1.
   /// </summary>
   public override bool SetACVoltageSetpoint(int channel, float setpoint)
   {
       return SetACCurrentSetpoint(channel, setpoint * 10);
   }

   /// <summary>
   /// Wire mode 1 only. It reads the same cache element or object as GetACCurrentSetpoint, then
   /// divides by 10 to undo the scaling in SetACVoltageSetpoint. The division also runs on the
   /// cached path and after a failed read.
   /// </summary>
   public override unsafe bool GetACVoltageSetpoint(int channel, float* setpoint)
    {
		bool success = true;

		if (wireMode != 1)
			return false;


		if (!IsChannelRangeOk(channel, "ETO_HW::GetACVoltageSetpoint")) return false;

		if (useCachedData)
        {
            *setpoint = cachedAcAmp[channel];
        }
        else
        {

        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24848, 6, 6, m_NodeID, setpoint);
			}
			else
			{
				ret = pQdCan.GetSDO(25104, 6, 6, m_NodeID, setpoint);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetACVoltageSetpoint channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}
        *setpoint = *setpoint / 10;

        return success;
    }

   /// <summary>
   /// Multiplies by 10 so that GetDCVoltageSetpoint's division by 10 returns the value passed in
   /// here. In wire mode 1, SetDCCurrentSetpoint logs the volts.
   /// </summary>
   public override bool SetDCVoltageSetpoint(int channel, float setpoint)
   {
       return SetDCCurrentSetpoint(channel, setpoint * 10);
   }

   /// <summary>
   /// Wire mode 1 only. It reads subindex 7 or cachedDcOffset and then divides by 10; the log text
   /// uses the current-setpoint method name.
   /// </summary>
   public override unsafe bool GetDCVoltageSetpoint(int channel, float* setpoint)
    {
		bool success = true;

		if (wireMode != 1)
			return false;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetDCCurrentSetpoint")) return false;

		if (useCachedData)
		{
			*setpoint = cachedDcOffset[channel];
		}
		else
		{   
			int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24848, 7, 6, m_NodeID, setpoint);
			}
			else
			{
				ret = pQdCan.GetSDO(25104, 7, 6, m_NodeID, setpoint);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetDCCurrentSetpoint channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        *setpoint = *setpoint / 10;

		return success;
    }

    /// <summary>
    /// Writes 1 or 0 to subindex 8 of the channel's drive object. Connect and GetWaveformData call
    /// this with false on both channels.
    /// </summary>
    public override bool SetCurrentDriveEnabled(int channel, bool enabled)
    {
		string messageString;
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetCurrentDriveEnabled"))
			return false;

		messageString = string.Format("Ch. {0:D} current drive enabled = ", channel + 1);
        if (enabled)
        {
            messageString = messageString + "true.";
        }
        else
        {
            messageString = messageString + "false.";
        }

        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24848, 8, 0, m_NodeID, enabled ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25104, 8, 0, m_NodeID, enabled ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetCurrentDriveEnabled channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// Writes 1 or 0 to subindex 9 of the channel's drive object.
    /// </summary>
    public override bool SetCurrentDriveHiZEnabled(int channel, bool enabled)
    {
		string messageString;
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetCurrentDriveHiZEnabled")) return false;

		messageString = string.Format("Ch. {0:D} HiZ enabled = ", channel + 1);
        if (enabled)
        {
            messageString = messageString + "true.";
        }
        else
        {
            messageString = messageString + "false.";
        }

        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24848, 9, 0, m_NodeID, enabled ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25104, 9, 0, m_NodeID, enabled ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetCurrentDriveHiZEnabled channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// Always read live from subindex 1 of the channel's peak object (24850, or 25106 for channel
    /// 1); there is no cached copy.
    /// </summary>
    public override unsafe bool GetACPeakCurrent(int channel, float* current)
    {
        int ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetACPeakCurrent"))
			return false;

		if (0 == channel)
		{
			ret = pQdCan.GetSDO(24850, 1, 6, m_NodeID, current);
		}
		else
		{
			ret = pQdCan.GetSDO(25106, 1, 6, m_NodeID, current);
		}
		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetACPeakCurrent channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Always read live from subindex 2 of the same peak object.
    /// </summary>
    public override unsafe bool GetDCPeakCurrent(int channel, float* current)
    {
        int ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetDCPeakCurrent"))
			return false;

		if (0 == channel)
		{
			ret = pQdCan.GetSDO(24850, 2, 6, m_NodeID, current);
		}
		else
		{
			ret = pQdCan.GetSDO(25106, 2, 6, m_NodeID, current);
		}
		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetDCPeakCurrent channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}
		return success;
    }

    /// <summary>
    /// Always read live from subindex 4 of the peak object. SetLowZCorrectionEnabled writes
    /// subindex 5 of that object.
    /// </summary>
    public override unsafe bool GetLowZCorrectionFactor(int channel, float* correction)
    {
        int ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetLowZCorrectionFactor"))
			return false;

		if (0 == channel)
		{
			ret = pQdCan.GetSDO(24850, 4, 6, m_NodeID, correction);
		}
		else
		{
			ret = pQdCan.GetSDO(25106, 4, 6, m_NodeID, correction);
		}
		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetLowZCorrectionFactor channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}
		return success;
    }


    /// <summary>
    /// Writes 1 or 0 to subindex 5 of the channel's peak object.
    /// </summary>
    public override bool SetLowZCorrectionEnabled(int channel, bool enabled)
    {
		string messageString;
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetLowZCorrectionEnabled")) return false;

		messageString = string.Format("Ch. {0:D} low Z correction enabled = ", channel + 1);
        if (enabled)
        {
            messageString = messageString + "true.";
        }
        else
        {
            messageString = messageString + "false.";
        }

        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24850, 5, 0, m_NodeID, enabled ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25106, 5, 0, m_NodeID, enabled ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetLowZCorrectionEnabled channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    // DSP Controls
    public override bool SelectPreamp(int channel, int config)
    {
		// Writes the preamp configuration number unchanged to subindex 1 of the channel's DSP
		// object (24864, or 25120 for channel 1); no range check is made here.
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SelectPreamp")) return false;

		string messageString = string.Format("Selecting channel {0:D} preamp cofiguration {1:D}.", channel + 1, config);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
        
        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24864, 1, 0, m_NodeID, config);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25120, 1, 0, m_NodeID, config);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SelectPreamp, channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// PGA gain goes to subindex 2 of the DSP object. SetTotalGain sends twice its own level here.
    /// </summary>
    public override bool SetPGAGain(int channel, int gainLevel)
    {
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetPGAGain")) return false;
	
		string messageString = string.Format("Setting channel {0:D} PGA gain to {1:D}.", channel + 1, gainLevel);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
        
        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24864, 2, 0, m_NodeID, gainLevel);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25120, 2, 0, m_NodeID, gainLevel);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetPGAGain channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Module gain goes to subindex 3 of the DSP object. SetTotalGain sends only the low bit of its
    /// level here.
    /// </summary>
    public override bool SetModuleGain(int channel, int gainLevel)
    {
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetModuleGain")) return false;

		string messageString = string.Format("Setting channel {0:D} module gain to {1:D}.", channel + 1, gainLevel);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24864, 3, 0, m_NodeID, gainLevel);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25120, 3, 0, m_NodeID, gainLevel);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetModuleGain channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Splits one gain level into both settings: level 3 gives module gain 3 % 2 = 1 and PGA gain 3
    /// &lt;&lt; 1 = 6. Both results are ignored, so this always returns true, even for an invalid
    /// channel.
    /// </summary>
    public override bool SetTotalGain(int channel, int gainLevel)
    {
        SetModuleGain(channel, gainLevel % 2);
        SetPGAGain(channel, gainLevel << 1);

        return true;
    }

    /// <summary>
    /// Writes 1 or 0 to subindex 4 of the channel's DSP object.
    /// </summary>
    public override bool SetAutorangeEnable(int channel, bool enable)
    {
		string messageString;
        int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetAutorangeEnable")) return false;

		messageString = string.Format("Ch. {0:D} autorange enabled = ", channel + 1);
        if (enable)
        {
            messageString = messageString + "true.";
        }
        else
        {
            messageString = messageString + "false.";
        }

        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24864, 4, 0, m_NodeID, enable ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25120, 4, 0, m_NodeID, enable ? 1 : 0);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetAutorangeEnable channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// Averaging time goes to subindex 1 of the channel's measurement object (24928, or 25184 for
    /// channel 1) as a double; the matching getter reads subindex 2.
    /// </summary>
    public override bool SetDSPAveragingTime(int channel, float seconds)
    {
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetDSPAveragingTime")) return false;

		string messageString = string.Format("Setting channel {0:D} DSP averaging time to  {1:G} seconds.", channel + 1, seconds);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24928, 1, 6, m_NodeID, (double)seconds);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25184, 1, 6, m_NodeID, (double)seconds);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetDSPAveragingTime channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Always read live from subindex 2 of the measurement object; there is no cache path.
    /// </summary>
    public override unsafe bool GetDSPAveragingTime(int channel, float* seconds)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetDSPAveragingTime"))
			return false;

        int ret; 
		if (0 == channel)
		{
			ret = pQdCan.GetSDO(24928, 2, 6, m_NodeID, seconds);
		}
		else
		{
			ret = pQdCan.GetSDO(25184, 2, 6, m_NodeID, seconds);
		}
		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetDSPAveragingTime channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Wire mode 0 only. It reads subindex 3 live and never uses the cache.
    /// </summary>
    public override unsafe bool GetADCPeakVoltage(int channel, float* voltage)
    {
		bool success = true;

		if (wireMode != 0)
			return false; // this value is not valid in this wiring mode

		if (!IsChannelRangeOk(channel, "ETO_HW::GetADCPeakVoltage"))
			return false;

        int ret;
		if (0 == channel)
		{
			ret = pQdCan.GetSDO(24928, 3, 6, m_NodeID, voltage);
		}
		else
		{
			ret = pQdCan.GetSDO(25184, 3, 6, m_NodeID, voltage);
		}
		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetADCPeakVoltage channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Wire mode 0 only. The live read uses subindex 13; the cached path copies cachedAdcVoltAmp
    /// and does not consult cacheDataValid.
    /// </summary>
    public override unsafe bool GetADCSamplePeakVoltage(int channel, float* voltage)
    {
		bool success = true;

		if (wireMode != 0)
			return false; // this value is not valid in this wiring mode

		if (!IsChannelRangeOk(channel, "ETO_HW::GetADCSamplePeakVoltage"))
			return false;

        if (useCachedData)
        {
            *voltage = cachedAdcVoltAmp[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24928, 13, 6, m_NodeID, voltage);
			}
			else
			{
				ret = pQdCan.GetSDO(25184, 13, 6, m_NodeID, voltage);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetADCSamplePeakVoltage channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Wire mode 0 only. It reads subindex 4 of the measurement object, or cachedInPhaseVolt.
    /// </summary>
    public override unsafe bool GetInPhaseVoltage(int channel, float* voltage)
    {
		bool success = true;

		if (wireMode != 0)
			return false; // this value is not valid in this wiring mode

		if (!IsChannelRangeOk(channel, "ETO_HW::GetInPhaseVoltage"))
			return false;

        if (useCachedData)
        {
            *voltage = cachedInPhaseVolt[channel];
        }
        else 
        {
            int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24928, 4, 6, m_NodeID, voltage);
			}
			else
			{
				ret = pQdCan.GetSDO(25184, 4, 6, m_NodeID, voltage);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetInPhaseVoltage channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Wire mode 0 only. It reads subindex 5, or cachedQuadVolt.
    /// </summary>
    public override unsafe bool GetQuadratureVoltage(int channel, float* voltage)
    {
		bool success = true;

		if (wireMode != 0)
			return false; // this value is not valid in this wiring mode

		if (!IsChannelRangeOk(channel, "ETO_HW::GetQuadratureVoltage"))
			return false;

        if (useCachedData)
        {
            *voltage = cachedQuadVolt[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24928, 5, 6, m_NodeID, voltage);
			}
			else
			{
				ret = pQdCan.GetSDO(25184, 5, 6, m_NodeID, voltage);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetQuadratureVoltage channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// No wire-mode restriction. It reads subindex 6, or cachedPhaseAngle.
    /// </summary>
    public override unsafe bool GetPhaseAngle(int channel, float* angle)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetPhaseAngle"))
			return false;

        if (useCachedData)
        {
            *angle = cachedPhaseAngle[channel];
        }
        else 
        {    
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24928, 6, 6, m_NodeID, angle);
			}
			else
			{
				ret = pQdCan.GetSDO(25184, 6, 6, m_NodeID, angle);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetPhaseAngle channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Always read live from subindex 7. Its error message carries the GetPhaseAngle name.
    /// </summary>
    public override unsafe bool GetPhaseDelay(int channel, float* delay)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetPhaseDelay"))
			return false;

        int ret;
        if (0 == channel)
        {
        	ret = pQdCan.GetSDO(24928, 7, 6, m_NodeID, delay);
        }
        else
        {
            ret = pQdCan.GetSDO(25184, 7, 6, m_NodeID, delay);
        }
        if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetPhaseAngle channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Returns false without reading unless m_Compliant is set; this is checked before the channel.
    /// </summary>
    public override unsafe bool GetACResistance(int channel, float* resistance)
    {
		bool success = true;

		if (!m_Compliant)
			return false;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetACResistance"))
			return false;

        if (useCachedData)
        {
            *resistance = cachedResistance[channel];
        }
        else 
        {    
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24928, 8, 6, m_NodeID, resistance);
			}
			else
			{
				ret = pQdCan.GetSDO(25184, 8, 6, m_NodeID, resistance);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetACResistance channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Harmonic values come from a separate object (24933, or 25189 for channel 1). Subindex 1
    /// holds the 2nd harmonic amplitude.
    /// </summary>
    public override unsafe bool Get2ndHarmonicAmplitude(int channel, float* amplitude)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::Get2ndHarmonicAmplitude"))
			return false;

        if (useCachedData)
        {
            *amplitude = cachedHarmonic2nd[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24933, 1, 6, m_NodeID, amplitude);
			}
			else
			{
				ret = pQdCan.GetSDO(25189, 1, 6, m_NodeID, amplitude);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::Get2ndHarmonicAmplitude channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Subindex 2 of the harmonic object, or cachedHarmonicPhase2nd.
    /// </summary>
    public override unsafe bool Get2ndHarmonicPhaseAngle(int channel, float* angle)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::Get2ndHarmonicPhaseAngle"))
			return false;

        if (useCachedData)
        {
            *angle = cachedHarmonicPhase2nd[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24933, 2, 6, m_NodeID, angle);
			}
			else
			{
				ret = pQdCan.GetSDO(25189, 2, 6, m_NodeID, angle);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::Get2ndHarmonicPhaseAngle channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Subindex 4 of the harmonic object, or cachedHarmonic3rd.
    /// </summary>
    public override unsafe bool Get3rdHarmonicAmplitude(int channel, float* amplitude)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::Get3rdHarmonicAmplitude"))
			return false;

        if (useCachedData)
        {
            *amplitude = cachedHarmonic3rd[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24933, 4, 6, m_NodeID, amplitude);
			}
			else
			{
				ret = pQdCan.GetSDO(25189, 4, 6, m_NodeID, amplitude);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::Get3rdHarmonicAmplitude channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Subindex 5 of the harmonic object, or cachedHarmonicPhase3rd.
    /// </summary>
    public override unsafe bool Get3rdHarmonicPhaseAngle(int channel, float* angle)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::Get3rdHarmonicPhaseAngle"))
			return false;

        if (useCachedData)
        {
            *angle = cachedHarmonicPhase3rd[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24933, 5, 6, m_NodeID, angle);
			}
			else
			{
				ret = pQdCan.GetSDO(25189, 5, 6, m_NodeID, angle); 
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::Get3rdHarmonicPhaseAngle channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Chooses which harmonic the module reports at subindexes 8 and 9 by writing its number to
    /// subindex 7. Connect sets it to 3 on both channels.
    /// </summary>
    public override bool SetExtraHarmonic(int channel, int harmonic)
    {
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ACT_HW::SetExtraHarmonic"))
			return false;

		string messageString = string.Format("Setting channel {0:D} extra harmonic to {1:D}.", channel + 1, harmonic);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24933, 7, 3, m_NodeID, harmonic);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25189, 7, 3, m_NodeID, harmonic);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetExtraHarmonic channel {1:D}, err code {0:D}.", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Reads back subindex 7, the value SetExtraHarmonic writes. The cached copy is an sbyte,
    /// widened to int.
    /// </summary>
    public override unsafe bool GetExtraHarmonic(int channel, int* harmonic)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetExtraHarmonic"))
			return false;

        if (useCachedData)
        {
            *harmonic = cachedExtraHarmonicNumber[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24933, 7, 3, m_NodeID, harmonic);
			}
			else
			{
				ret = pQdCan.GetSDO(25189, 7, 3, m_NodeID, harmonic);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetExtraHarmonic channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

     /// <summary>
     /// Amplitude of the harmonic chosen with SetExtraHarmonic, from subindex 8, or
     /// cachedHarmonicExtra.
     /// </summary>
     public override unsafe bool GetNthHarmonicAmplitude(int channel, float* amplitude)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetNthHarmonicAmplitude"))
			return false;

        if (useCachedData)
        {
            *amplitude = cachedHarmonicExtra[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24933, 8, 6, m_NodeID, amplitude);
			}
			else
			{
				ret = pQdCan.GetSDO(25189, 8, 6, m_NodeID, amplitude);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetNthHarmonicAmplitude channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Phase of the chosen extra harmonic, from subindex 9, or cachedHarmonicPhaseExtra.
    /// </summary>
    public override unsafe bool GetNthHarmonicPhaseAngle(int channel, float* angle)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetNthHarmonicPhaseAngle"))
			return false;

        if (useCachedData)
        {
            *angle = cachedHarmonicPhaseExtra[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24933, 9, 6, m_NodeID, angle);
			}
			else
			{
				ret = pQdCan.GetSDO(25189, 9, 6, m_NodeID, angle); 
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetNthHarmonicPhaseAngle channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Subindex 17 of the measurement object, or cachedVoltageStdDev.
    /// </summary>
    public override unsafe bool GetVoltageStdDev(int channel, float* voltage)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetVoltageStdDev"))
			return false;

        if (useCachedData)
        {
            *voltage = cachedVoltageStdDev[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24928, 17, 6, m_NodeID, voltage);
			}
			else
			{
				ret = pQdCan.GetSDO(25184, 17, 6, m_NodeID, voltage);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetVoltageStdDev channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Like GetACResistance, it needs m_Compliant, and it reads subindex 18.
    /// </summary>
    public override unsafe bool GetResistanceStdDev(int channel, float* resistance)
    {
		bool success = true;

		if (!m_Compliant)
			return false;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetResistanceStdDev"))
			return false;

        if (useCachedData)
        {
            *resistance = cachedResistanceStdDev[channel];
        }
        else 
        {
        	int ret;
			if (0 == channel)
			{
				ret = pQdCan.GetSDO(24928, 18, 6, m_NodeID, resistance);
			}
			else
			{
				ret = pQdCan.GetSDO(25184, 18, 6, m_NodeID, resistance);
			}
			if (ret != 0)
			{
				string errorString = string.Format("Error! ACT_HW::GetResistanceStdDev channel {1:D}, err code {0:D}", ret, channel + 1);
				raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
				success = false;
			}
		}

        return success;
    }

    /// <summary>
    /// Returns true without writing anything into gains.
    /// </summary>
    public override bool GetPossibleGainSettings(int channel, int[] gains)
    {
        return true;
    }

    // IV Controls
    public override bool SelectIVChannel(int channel)
    {
		// The channel number (0 or 1) is written as it is to subindex 1 of the IV object 24672,
		// which is shared by both channels.
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SelectIVChannel"))
			return false;

		string messageString = string.Format("Selecting IV channel {0:D}.", channel + 1);
        raise_LogMessageItem((uint)LoggingSeverity.Status, messageString);
        
        retryCount = 1;
        do
        {
            ret = pQdCan.SendSDO(24672, 1, 0, m_NodeID, channel);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SelectIVChannel, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// The count is sent unchecked to subindex 2 of the IV object; GetIVSweepCount reads it back.
    /// </summary>
    public override bool SelectIVSweepCount(int count)
    {
		int retryCount, ret;
		bool success = true;

		string messageString = string.Format("Selecting IV sweep count {0:D}.", count);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        retryCount = 1;
        do
        {
            ret = pQdCan.SendSDO(24672, 2, 0, m_NodeID, count);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SelectIVSweepCount, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// No channel or cache; always a live read.
    /// </summary>
    public override unsafe bool GetIVSweepCount(int* count)
    {
		bool success = true;

		int ret = pQdCan.GetSDO(24672, 2, 0, m_NodeID, count);
		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetIVSweepCount, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Maps an IV waveform selector to two values: localWF (0 or 1), written to subindex 3 of the
    /// IV object, and waveNumber, sent afterwards through SelectWaveform. For example, wf 3 gives
    /// localWF 1, waveNumber 3 and ivEndQuad 2.
    /// </summary>
    public override bool SelectIVWaveform(int wf)
    {
		int waveNumber = 1;
		int localWF = 0;

        switch(wf)
        {
        // Cases 0–3 also set ivEndQuad; cases 4 and 5 and the default keep its current value.
        case 0:  // Positive bridge
			ivEndQuad = 4;
            waveNumber = 1;
            break;

        case 1:  // Positive single
            localWF = 1;
			ivEndQuad = 4;
            waveNumber = 1;
            break;

        case 2: // Quad 1
            ivEndQuad = 2;
            waveNumber = 3;
            break;

        case 3:  // Positive violating
            localWF = 1;
            ivEndQuad = 2;
            waveNumber = 3;
            break;

        case 4: // Quad 3
            waveNumber = 0;
            break;

        case 5: // Quad 3 violating
            localWF = 1;
            waveNumber = 0;
            break;
        // Any other value behaves like case 0, except that ivEndQuad is not reset.
        default:
            waveNumber = 1;
            break;
        }

		// The log line shows waveNumber, not the localWF value that is actually written next.
		int retryCount, ret;
		bool success = true;

		string messageString = string.Format("Selecting IV waveform {0:D}.", waveNumber);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        retryCount = 1;
        do
        {
            ret = pQdCan.SendSDO(24672, 3, 0, m_NodeID, localWF);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SelectIVSweepWaveform, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}
		else
		{ 
		    // At least 100 ms required to make sure all data is free from garbo 
		    Thread.Sleep(100);
		    // Runs only when the IV waveform write succeeded and 100 ms have passed. Its own
		    // result is not reflected in this method's return value.
		    SelectWaveform(waveNumber);
		}

		return success;
    }

    /// <summary>
    /// Writes the factor to subindex 11 of object 24576, with a different type code from the other
    /// integer writes.
    /// </summary>
    public override bool SetDecimationFactor(int dFactor)
    {
		int retryCount, ret;
		bool success = true;

		string messageString = string.Format("Setting decimation factor {0:D}.", dFactor);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        retryCount = 1;
        do
        {
            ret = pQdCan.SendSDO(24576, 11, 1, m_NodeID, dFactor);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetDecimationFactor, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// Writes the waveform number to subindex 3 of the control object 24656, which also holds the
    /// status code and the measurement mode.
    /// </summary>
    public override bool SelectWaveform(int waveformType)
    {
		int retryCount, ret;
		bool success = true;

		string messageString = string.Format("Selecting waveform {0:D}.", waveformType);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);

        retryCount = 1;
        do
        {
            ret = pQdCan.SendSDO(24656, 3, 0, m_NodeID, waveformType);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SelectWaveform, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// Returns true whenever waveformGood is set, writing point number waveformDatapointCount −
    /// waveformCountdown of the given channel, and false with nothing written otherwise. It must be
    /// called together with GetVoltageWaveformPoint for each point.
    /// </summary>
    public override unsafe bool GetCurrentWaveformPoint(int channel, float* current)
    {
		bool sweepFinished = false;

        if(waveformGood)
        {
            // Marks the current half of the pair. If the voltage half was already read, the pair
            // is complete and the next point is selected.
            currentWFPointRetrieved = true;
            *current = currentWaveform[channel, waveformDatapointCount - waveformCountdown];
            if (voltageWFPointRetrieved)
            {
                currentWFPointRetrieved = false;
                voltageWFPointRetrieved = false;
                // The countdown stops at 0, so further calls keep returning the same point. With 4
                // points the indexes are 0,1,2,3 and then stay at 4.
                if (waveformCountdown > 0)
                {
                    string messageString = string.Format("Debug: Retrieving I Waveform point #{0:D} = {1:G}.", waveformDatapointCount - waveformCountdown, *current);
                    raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
                    waveformCountdown--;
                }
            }
            sweepFinished = true;
        }

        return sweepFinished;
    }

    /// <summary>
    /// Voltage half of the pair. Whichever of the two getters completes the pair decrements
    /// waveformCountdown, so both return the same point index.
    /// </summary>
    public override unsafe bool GetVoltageWaveformPoint(int channel, float* voltage)
    {
		bool sweepFinished = false;

        if (waveformGood)
        {
            *voltage = voltageWaveform[channel, waveformDatapointCount - waveformCountdown];
            voltageWFPointRetrieved = true;
            if (currentWFPointRetrieved)
            {
                currentWFPointRetrieved = false;
                voltageWFPointRetrieved = false;
                if (waveformCountdown > 0)
                {
                    // Logs only the first point (countdown equal to the point count) and the last
                    // point (countdown 1), while the current getter logs every point.
                    if (waveformCountdown == waveformDatapointCount || waveformCountdown == 1)
                    {
                        string messageString = string.Format("Debug: Retrieving V Waveform point #{0:D} = {1:G}.", waveformDatapointCount - waveformCountdown, *voltage);
                        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
                    }
                    waveformCountdown--;
                }
            }
            sweepFinished = true;            
        }

        return sweepFinished;
    }

    /// <summary>
    /// Per-channel measure mode at subindex 19 of the measurement object, which is distinct from
    /// the module-wide mode of SetACTMeasurementMode. Connect writes mode 4 to both channels.
    /// </summary>
    public override bool SetMeasureMode(int channel, int mode)
    {
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::SetMeasureMode"))
			return false;

		string messageString = string.Format("Setting channel {0:D} measure mode to {1:D}.", channel + 1, mode);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
        
        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24928, 19, 2, m_NodeID, mode);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(25184, 19, 2, m_NodeID, mode);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::SetMeasureMode channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// Always a live read of subindex 19.
    /// </summary>
    public override unsafe bool GetMeasureMode(int channel, int* mode)
    {
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::GetMeasureMode"))
			return false;

        int ret;
        if (0 == channel)
        {
            ret = pQdCan.GetSDO(24928, 19, 2, m_NodeID, mode);
        }
        else
        {
            ret = pQdCan.GetSDO(25184, 19, 2, m_NodeID, mode);
        }
        if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::GetMeasureMode channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
    }

    /// <summary>
    /// Always reports compliance as true; the channel is not used.
    /// </summary>
    public override unsafe bool GetHWVoltageCompliance(int channel, bool* compliance)
    {
        *compliance = true;
        return true;
    }

    public override bool GetReadError(ref string readerror)
    {
		readerror = m_readError;

        return true;
    }

    /// <summary>
    /// Triggers a measurement by writing 1 to subindex 4 (channel 0) or subindex 5 (channel 1) of
    /// the control object 24656.
    /// </summary>
    public override bool RequestMeasure(int channel)
    {
		
		int retryCount, ret;
		bool success = true;

		if (!IsChannelRangeOk(channel, "ETO_HW::RequestMeasure"))
			return false;

		string messageString = string.Format("Requesting a measure on channel {0:D}.", channel + 1);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
        
        if (0 == channel)
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24656, 4, 0, m_NodeID, 1);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }
        else
        {
            retryCount = 1;
            do
            {
                ret = pQdCan.SendSDO(24656, 5, 0, m_NodeID, 1);
                if (ret == 0) break;
                DelayWrite(100);
                ++retryCount;
            } while (retryCount < 3);
            DelayWrite();
        }

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::RequestMeasure channel {1:D}, err code {0:D}", ret, channel + 1);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// A non-zero argument selects setup mode and 0 selects measurement mode; the byte is written
    /// as an int to subindex 6 of the control object.
    /// </summary>
    public override bool EnterSetupMode(byte active)
    {
		int retryCount, ret;
		bool success = true;

		if (active != 0) raise_LogMessageItem((uint)LoggingSeverity.Debug, "Entering setup mode."); 
        else raise_LogMessageItem((uint)LoggingSeverity.Debug, "Entering measurement mode.");
        
		retryCount = 1;
		do
		{
			ret = pQdCan.SendSDO(24656, 6, 0, m_NodeID, (int)active);
			if (ret == 0) break;
			DelayWrite(100);
			++retryCount;
		} while (retryCount < 3);
		DelayWrite();

		if (ret != 0)
		{
			string errorString = string.Format("Error! ACT_HW::EnterSetupMode, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, errorString);
			success = false;
		}

		// Block counters are reset whether or not the write succeeded.
		m_lastCh1BlockCount = 0;
		m_lastCh2BlockCount = 0;

		return success;
	}

	/// <summary>
	/// Replaces the OnInternalTypedReady handler: mode 1 attaches GetData, mode 2 attaches
	/// GetWaveformData, and mode 0 leaves neither attached. Asking for the current mode again
	/// changes nothing but still stores the mode.
	/// </summary>
	public override void SetCallbackMode(int mode)
    {
		string messageString = string.Format("Setting callback mode to {0:D}.", mode);
        raise_LogMessageItem((uint)LoggingSeverity.Debug, messageString);
        
        int oldMode = m_currentCallbackMode;

        if(mode != oldMode)
        {

            // Detaches what the old mode attached. Mode 0 detaches both handlers; removing a
            // handler that is not attached has no effect.
            switch (oldMode)
            {
                case 0:
                    OnInternalTypedReady -= GetData;
                    OnInternalTypedReady -= GetWaveformData;
                    break;

                // These events override themselves
                case 1:
                    OnInternalTypedReady -= GetData;
                    break;
                case 2:
                    OnInternalTypedReady -= GetWaveformData;
                    break;
            }

            switch (mode)
            {
            case 1:
                // Queued PDOs are discarded before the new handler is attached, so it does not
                // process data that arrived under the previous mode.
                pQdCan.ClearPdoQueue();
                OnInternalTypedReady += GetData;
                break;
            case 2:
                pQdCan.ClearPdoQueue();
                OnInternalTypedReady += GetWaveformData;
                break;
            }
        }
        raise_LogMessageItem((uint)LoggingSeverity.Debug, "ETO callback mode set.");
        m_currentCallbackMode = mode;
    }

    public override bool RetrieveWaveform(int channel, ref float[,] currentWaveform)
    {
        // Copies all 2 × 1024 elements, for both channels, whatever the channel argument. The
        // destination must be a two-dimensional array with at least 2048 elements, or Array.Copy
        // throws.
        Array.Copy(this.currentWaveform, currentWaveform, this.currentWaveform.Length);
        return true;
    }

    /// <summary>
    /// Same as RetrieveWaveform, but for the voltage buffer; the channel is ignored.
    /// </summary>
    public override bool RetrieveVoltageWaveform(int channel, ref float[,] voltageWaveform)
    {
        Array.Copy(this.voltageWaveform, voltageWaveform, this.voltageWaveform.Length);
        return true;
    }

    /// <summary>
    /// Reads object 4107 as a string into serial. The constructor calls this and falls back to
    /// "Unknown".
    /// </summary>
    public override bool GetModuleSerial(ref string serial)
    {
		bool success = true;

        int ret = pQdCan.GetSDO(4107, 0, 8, m_NodeID, ref serial);
        if (ret != 0)
		{
			string messageString = string.Format("Error! ACT_HW::GetModuleSerial, err code {0:D}", ret);
			raise_LogMessageItem((uint)LoggingSeverity.Severe, messageString);
			success = false;
		}

		return success;
	}

    /// <summary>
    /// Stores the wire mode with no range check. Several getters are allowed only in 0 or only in
    /// 1, so other values disable both sets.
    /// </summary>
    public override void SetWireMode(int mode)
    {
        wireMode = mode;
    }

    // A more robust SendSDO to retry on failure up to two times with inter-frame space.
    int SendSDO(int Index, int SubIndex, int Type, int NodeId, string pStrData)
    {
        // Same retry pattern as the inline loops: two attempts at most, then a 60 ms gap. It
        // returns the last SDO result, 0 on success.
        int retryCount = 1, ret;
        do
        {
            ret = pQdCan.SendSDO(Index, SubIndex, Type, NodeId, pStrData);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

        return ret;
    }

    /// <summary>
    /// Overload for raw byte payloads of length Len.
    /// </summary>
    int SendSDO(int Index, int SubIndex, int Type, int NodeId, int Len, byte[] pData)
    {
        int retryCount = 1, ret;
        do
        {
            ret = pQdCan.SendSDO(Index, SubIndex, Type, NodeId, Len, pData);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

        return ret;
    }

    /// <summary>
    /// Overload for integer payloads.
    /// </summary>
    int SendSDO(int Index, int SubIndex, int Type, int NodeId, int Data)
    {
        int retryCount = 1, ret;
        do
        {
            ret = pQdCan.SendSDO(Index, SubIndex, Type, NodeId, Data);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

        return ret;
    }

    /// <summary>
    /// Overload for floating-point payloads.
    /// </summary>
    int SendSDO(int Index, int SubIndex, int Type, int NodeId, double Data)
    {
        int retryCount = 1, ret;
        do
        {
            ret = pQdCan.SendSDO(Index, SubIndex, Type, NodeId, Data);
            if (ret == 0) break;
            DelayWrite(100);
            ++retryCount;
        } while (retryCount < 3);
        DelayWrite();

        return ret;
    }

    // Timing Functions
    void DelayWrite(int requestedDelay)
    {
        // Blocks the calling thread so that bus writes are spaced out. Holding the cachedFreq lock
        // makes concurrent writers wait their turn.
        DateTime tempTime;
        TimeSpan elapsedTime;
        int finalSleepTime;

        Monitor.Enter(cachedFreq);


        // The wait is shortened by the time already passed: with a 60 ms request and 40 ms since
        // the last write, it sleeps 20 ms.
        elapsedTime = DateTime.Now - lastWriteTime;
        if (elapsedTime.Milliseconds < requestedDelay)
            finalSleepTime = requestedDelay - elapsedTime.Milliseconds;
        else
            finalSleepTime = requestedDelay;

        // The sleep happens while the lock is held, so every other caller of DelayWrite waits for
        // it too.
        Thread.Sleep(finalSleepTime);

        tempTime = DateTime.Now;
        // Taking the time after the sleep makes the next call measure from the end of this delay.
        lastWriteTime = tempTime;

        Monitor.Exit(cachedFreq);
    }

    /// <summary>
    /// Default 60 ms gap, used after each write sequence.
    /// </summary>
    void DelayWrite()
    {
        DelayWrite(60);
    }

    // Helpers
    bool IsChannelRangeOk(int range, string method)
    {
		// The range parameter holds a channel number; only 0 and 1 are accepted. Anything else is
		// logged with the caller's name and returns false.
		string pMessageString;
		bool bRTN = true;

		if (range < 0 || range > 1)
        {
            pMessageString = "Error!  Channel out of range in " + method;
            raise_LogMessageItem((uint)LoggingSeverity.Severe, pMessageString);
            bRTN = false;
        }

		return bRTN;
    }

    /// <summary>
    /// Does nothing and returns true; the same holds for the two methods below.
    /// </summary>
    private bool SetUpACT_Threads()
    {
        return true;
    }

    private bool StartCheckPreopThread()
    {
        return true;
    }

    private bool StopCheckPreopThread(bool Recovering)
    {
        return true;
    }

    private void StartPollingThread()
    {
        // A new event is created on each call. The pool wait below runs WaitProc every 10 s while
        // the event is not signalled, until it is unregistered.
        signalThreadEvent = new AutoResetEvent(false);
        
        // Register the polling task for the thread
        ACTModulePollingTaskInfo info = new ACTModulePollingTaskInfo();
        // WaitProc is static, so it reaches this instance and the wait handle through this info
        // object.
        info.parent = this;
        info.otherInfo = "ETO Polling Task";
		// The polling function gets called every time a grab is made, or every 10 seconds while idle.
        info.handle = ThreadPool.RegisterWaitForSingleObject(signalThreadEvent, WaitProc, info, 10000, false);
    }

    /// <summary>
    /// Signals the event, which makes WaitProc run with timedOut false and unregister the pool
    /// wait.
    /// </summary>
    private void StopPollingThread()
    {
        signalThreadEvent.Set(); // signal the thread to stop
    }

    /// <summary>
    /// Bus messages below debug severity are passed on unchanged. Debug-level and higher ones
    /// appear only when debugOut is set, and are then re-logged at Debug severity.
    /// </summary>
    private void LogCANMessage(uint severity, string message)
    {
        if(severity < (uint)LoggingSeverity.__Debug) raise_LogMessageItem(severity, message);
        else if (debugOut)
        {
            string outMsg;
            // Messages above __Debug get the "CAN Err" prefix; exactly __Debug gets "CAN cmd".
            if (severity > (uint)LoggingSeverity.__Debug)
                outMsg = "CAN Err: " + message;
            else
                outMsg = "CAN cmd: " + message;

            raise_LogMessageItem((uint)LoggingSeverity.Debug, outMsg);
        }
    }

    /// <summary>
    /// Ready-event handler for callback mode 2. It loads one waveform, prepares the point countdown
    /// and raises a typed ready event for the point getters. The order matters: the handler is
    /// detached first and the count is final before the countdown starts.
    /// </summary>
    private void GetWaveformData(uint channel)
    {
        // Detaches both ready handlers, so further ready events during or after this retrieval do
        // not call it again.
        SetCallbackMode(0);

        raise_LogMessageItem((uint)LoggingSeverity.Status, "Retrieving waveform data");

        // Not all retrieval functions switch these off
        SetCurrentDriveEnabled(0, false);
        // Drive on both channels is switched off before the data is loaded.
        SetCurrentDriveEnabled(1, false);

        ETOOption.ACTApplication pApp = ETOOption.ACTApplication.Instance();

        // Presumably fills the waveform buffers and waveformDatapointCount, which the lines below
        // use.
        LoadWaveformCache((int)channel);

        // With ivEndQuad 2, only the first half of the points is used: 1024 points become 512.
        if (ivEndQuad == 2)
            waveformDatapointCount = waveformDatapointCount / 2;


        // The countdown starts at the full count, so the first point handed out is index 0.
        waveformCountdown = waveformDatapointCount;

        // update traces
        LoadCoreData();

        // Prevents reload in RocT_CordData callback
        ETOOption.ACTApplication.Instance().pMultiVu.readCachedValues = true;

        // The grabber is given the same (possibly halved) point count that the getters will hand
        // out.
        pApp.grabber.Datacount = waveformDatapointCount;

        WaveformDataReceived = true;

        raise_LogMessageItem((uint)LoggingSeverity.Status, "Triggering Point retrieval");

        // The typed event number is the channel offset by ACTDataTypes.Circuit.
        raise_OnTypedReady(channel + (uint)ACTDataTypes.Circuit);
    }

    /// <summary>
    /// Pool callback for the polling wait. On each 10 s timeout it flushes the node's emergency
    /// queue; when the event is signalled it unregisters the wait.
    /// </summary>
    static void WaitProc(object state, bool timedOut)
    {
        // m_NodeID is read here without an instance, so it is a static member shared by all
        // instances.
        if (timedOut)
        {
            ((ACTModulePollingTaskInfo)state).parent.pQdCan.FlushEmergQueue(m_NodeID, true);
        }
        else
        {
            // The null check covers a signal that arrives before StartPollingThread has stored the
            // handle.
            if (((ACTModulePollingTaskInfo)state).handle != null)
                ((ACTModulePollingTaskInfo)state).handle.Unregister(null);
        }
    }

}
