/*
 * Defines an abstract base for a two-channel measurement module. Subclasses implement the device
 * operations, most of which report results through pointer arguments and a bool status. The base
 * keeps per-channel configuration in two-slot arrays (index 0 and 1): permitted frequency lists,
 * default frequencies, and amplitude and averaging-time ranges. The constructor fills these with
 * placeholders, and ReadIniFile overwrites them from the ini file named in m_IniFileName. Data
 * arrival reaches subscribers through the Ch1/Ch2 callbacks or GetCh1Data/GetCh2Data, which raise
 * the internal typed event first and the public typed event second, gated by the bypass flags.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ETOOption;

/// <summary>
/// Holds shared state and event plumbing for the hardware-specific subclasses, which supply the
/// device behaviour through the abstract members.
/// </summary>
public abstract class ACT_HWBase : IDisposable
{
		private LoggerMessage logMessageItem;

		private DataReadyDelegate onCh1DataReady;

		private DataReadyDelegate onCh2DataReady;

		private TypedDataReadyDelegate onInternalTypedReady;

		private TypedDataReadyDelegate onTypedReady;

		public event LoggerMessage LogMessageItem
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.logMessageItem = (LoggerMessage)Delegate.Combine(this.logMessageItem, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.logMessageItem = (LoggerMessage)Delegate.Remove(this.logMessageItem, value);
			}
		}

		/// <summary>
		/// Does nothing here; subclasses override it to release their resources, and the public
		/// Dispose always passes true.
		/// </summary>
		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
		}

		public void Dispose()
		{
			Dispose(true);
			// After Dispose(true) has run, a finalizer would have nothing left to do, so
			// finalization is suppressed.
			System.GC.SuppressFinalize(this);
		}

	/// <summary>
	/// Used only as a lock object. WaveformDataReceived takes this lock; the other flags are read
	/// and written without it.
	/// </summary>
	protected readonly Queue<int> monitor = new Queue<int>();

		public ACT_HWBase()
		{
			// The constructor does not call ReadIniFile, so until that call each channel allows
			// only frequency 0, has default frequency 0, and has default-constructed ranges.
			this.bypassingDataRead = false;
			this.m_Running = false;
			// ReadIniFile reads the path stored here, so a subclass that changes m_IniFileName
			// must do so before calling ReadIniFile.
			this.m_IniFileName = ETOOptionInterface.baseDirectory + "\\Electrical Transport\\System\\ETO.ini";
			// Outer index is the channel (0 or 1). Each single-zero inner array is a placeholder
			// that ReadIniFile replaces with a newly sized array.
			this.permittedResistanceFreqVals = new float[2][];
			this.permittedResistanceFreqVals[0] = new float[] { 0f };
			this.permittedResistanceFreqVals[1] = new float[] { 0f };
			this.permittedDVDIFreqVals = new float[2][];
			this.permittedDVDIFreqVals[0] = new float[] { 0f };
			this.permittedDVDIFreqVals[1] = new float[] { 0f };
			this.permittedIVFreqVals = new float[2][];
			this.permittedIVFreqVals[0] = new float[] { 0f };
			this.permittedIVFreqVals[1] = new float[] { 0f };
			defaultFrequency = new float[2];
			// Each MinMaxRange is created here so that ReadIniFile can assign min and max on existing
			// entries.
			acAmpRange = new MinMaxRange[2];
			acAmpRange[0] = new MinMaxRange();
			acAmpRange[1] = new MinMaxRange();
			dcAmpRange = new MinMaxRange[2];
			dcAmpRange[0] = new MinMaxRange();
			dcAmpRange[1] = new MinMaxRange();
			avgTimeRange = new MinMaxRange[2];
			avgTimeRange[0] = new MinMaxRange();
			avgTimeRange[1] = new MinMaxRange();
			// m_NodeID is static, so every new instance resets the shared value to 16 for all
			// instances, including any a subclass changed earlier.
			m_NodeID = 16;
		}

		public abstract bool StartSystemOperation();

		/// <summary>
		/// Returns the static node id shared by all instances, not a per-instance value.
		/// </summary>
		public virtual int GetNodeId()
		{
			return m_NodeID;
		}

		public abstract bool ShutDownSystemOperation([MarshalAs(UnmanagedType.U1)] bool recovering);

		public abstract bool Simulating();

		public abstract bool ModuleIsRecovering();

		public virtual void GetData(uint channel)
		{
		}

		/// <summary>
		/// The base waits for nothing and reports success at once, whatever the timeout.
		/// </summary>
		public virtual bool WaitDataReady(uint channel, int timeout)
		{
			return true;
		}

		/// <summary>
		/// Channel 1 maps to index 0U. When bypassPDO is set, neither event fires. Otherwise
		/// internal listeners always run before public ones, and the public event is skipped while
		/// data reads are bypassed.
		/// </summary>
		public void Ch1ReadyCallback(ref TxPDO_Type pdo_data)
		{
			if (!this.bypassPDO)
			{
				this.raise_OnInternalTypedReady(0U);
				if (!this.bypassingDataRead)
				{
					this.raise_OnTypedReady(0U);
				}
			}
		}

		/// <summary>
		/// Same flow as Ch1ReadyCallback for index 1U.
		/// </summary>
		public void Ch2ReadyCallback(ref TxPDO_Type pdo_data)
		{
			if (!this.bypassPDO)
			{
				this.raise_OnInternalTypedReady(1U);
				if (!this.bypassingDataRead)
				{
					this.raise_OnTypedReady(1U);
				}
			}
		}

		public void SetBypassPDO([MarshalAs(UnmanagedType.U1)] bool bypass)
		{
			// Only the two PDO callbacks check this flag. GetCh1Data and GetCh2Data raise events
			// whatever its value.
			this.bypassPDO = bypass;
		}

		/// <summary>
		/// Raises the same event sequence as Ch1ReadyCallback but ignores bypassPDO, so data can
		/// still be delivered on demand while callbacks are bypassed.
		/// </summary>
		public void GetCh1Data()
		{
			this.raise_OnInternalTypedReady(0U);
			if (!this.bypassingDataRead)
			{
				this.raise_OnTypedReady(0U);
			}
		}

		public void GetCh2Data()
		{
			this.raise_OnInternalTypedReady(1U);
			if (!this.bypassingDataRead)
			{
				this.raise_OnTypedReady(1U);
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public bool IsNonPDO()
		{
			// m_nonPDO has no setter here; only a subclass can change it.
			return this.m_nonPDO;
		}

		public abstract bool ResetSystem();

		public abstract unsafe bool GetTimeStamp(double* time);

		public abstract unsafe bool GetACTStatusCode(int* status, [MarshalAs(UnmanagedType.U1)] bool forceRead);

		public abstract unsafe bool GetACTStatusCode(int* status);

		public abstract bool SetACTMeasurementMode(int mode);

		public abstract unsafe bool GetACTMeasurementMode(int* mode);

		public abstract bool SetDriveFrequency(int channel, float frequency);

		public abstract unsafe bool GetDriveFrequency(int channel, float* frequency);

		public abstract bool SelectRange(int channel, int range);

		public abstract bool SetACCurrentSetpoint(int channel, float setpoint);

		public abstract unsafe bool GetACCurrentSetpoint(int channel, float* setpoint);

		public abstract bool SetDCCurrentSetpoint(int channel, float setpoint);

		public abstract unsafe bool GetDCCurrentSetpoint(int channel, float* setpoint);

		public abstract bool SetACVoltageSetpoint(int channel, float setpoint);

		public abstract unsafe bool GetACVoltageSetpoint(int channel, float* setpoint);

		public abstract bool SetDCVoltageSetpoint(int channel, float setpoint);

		public abstract unsafe bool GetDCVoltageSetpoint(int channel, float* setpoint);

		public abstract bool SetCurrentDriveEnabled(int channel, [MarshalAs(UnmanagedType.U1)] bool enabled);

		public abstract unsafe bool GetCurrentDriveEnabled(int channel, bool* enabled);

		public abstract bool SetCurrentDriveHiZEnabled(int channel, [MarshalAs(UnmanagedType.U1)] bool enabled);

		public abstract unsafe bool GetCurrentDriveHiZEnabled(int channel, bool* enabled);

		public abstract unsafe bool GetACPeakCurrent(int channel, float* current);

		public abstract unsafe bool GetDCPeakCurrent(int channel, float* current);

		public abstract unsafe bool GetLowZCorrectionFactor(int channel, float* correction);

		public abstract bool SetLowZCorrectionEnabled(int channel, [MarshalAs(UnmanagedType.U1)] bool enabled);

		public abstract unsafe bool GetLowZCorrectionEnabled(int channel, bool* enabled);

		public abstract bool SelectPreamp(int channel, int config);

		public abstract unsafe bool GetSelectedPreamp(int channel, int* config);

		public abstract bool SetPGAGain(int channel, int gainLevel);

		public abstract unsafe bool GetPGAGain(int channel, int* gainLevel);

		public abstract bool SetModuleGain(int channel, int gainLevel);

		public abstract unsafe bool GetTotalGain(int channel, int* gainLevel);

		public abstract bool SetTotalGain(int channel, int gainLevel);

		public abstract unsafe bool GetModuleGain(int channel, int* gainLevel);

		public abstract bool SetAutorangeEnable(int channel, [MarshalAs(UnmanagedType.U1)] bool enable);

		public abstract unsafe bool GetAutorangeEnable(int channel, bool* enable);

		public abstract unsafe bool GetActualGain(int channel, float* gain);

		public abstract bool SetDSPAveragingTime(int channel, float seconds);

		public abstract unsafe bool GetDSPAveragingTime(int channel, float* seconds);

		public abstract unsafe bool GetADCPeakVoltage(int channel, float* voltage);

		public abstract unsafe bool GetADCSamplePeakVoltage(int channel, float* voltage);

		public abstract unsafe bool GetInPhaseVoltage(int channel, float* voltage);

		public abstract unsafe bool GetQuadratureVoltage(int channel, float* voltage);

		public abstract unsafe bool GetADCPeakCurrent(int channel, float* current);

		public abstract unsafe bool GetADCSamplePeakCurrent(int channel, float* current);

		public abstract unsafe bool GetInPhaseCurrent(int channel, float* current);

		public abstract unsafe bool GetQuadratureCurrent(int channel, float* current);

		public abstract unsafe bool GetPhaseAngle(int channel, float* angle);

		public abstract unsafe bool GetPhaseDelay(int channel, float* delay);

		public abstract unsafe bool GetACResistance(int channel, float* resistance);

		public abstract unsafe bool Get2ndHarmonicAmplitude(int channel, float* amplitude);

		public abstract unsafe bool Get2ndHarmonicPhaseAngle(int channel, float* angle);

		public abstract unsafe bool Get3rdHarmonicAmplitude(int channel, float* amplitude);

		public abstract unsafe bool Get3rdHarmonicPhaseAngle(int channel, float* angle);

		public abstract bool SetExtraHarmonic(int channel, int harmonic);

		public abstract unsafe bool GetExtraHarmonic(int channel, int* harmonic);

		public abstract unsafe bool GetNthHarmonicAmplitude(int channel, float* amplitude);

		public abstract unsafe bool GetNthHarmonicPhaseAngle(int channel, float* angle);

		public abstract unsafe bool GetVoltageStdDev(int channel, float* voltage);

		public abstract unsafe bool GetResistanceStdDev(int channel, float* resistance);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool GetPossibleGainSettings(int channel, int[] gains);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool SetDecimationFactor(int dFactor);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool SelectWaveform(int waveformType);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetCurrentWaveformPoint(int channel, float* current);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool RetrieveWaveform(int channel, ref float[,] currentWaveform);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetVoltageWaveformPoint(int channel, float* voltage);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool RetrieveVoltageWaveform(int channel, ref float[,] voltageWaveform);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool SelectIVChannel(int channel);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool SelectIVSweepCount(int count);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetIVSweepCount(int* count);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool SelectIVWaveform(int wf);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool SetMeasureMode(int channel, int mode);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetMeasureMode(int channel, int* mode);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetVoltageCompliance(int channel, bool* compliance);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetHWVoltageCompliance(int channel, bool* compliance);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetDriveComplianceActive(int channel, bool* complianceActive);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetDriveComplianceType(int channel, int* compType);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetDriveCompliance(int channel, bool* compliance);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract unsafe bool GetCurrentDriveCompliance(int channel, bool* compliance);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool GetReadError(ref string readerror);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool GetModuleSerial(ref string serial);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool RequestMeasure(int channel);

		[return: MarshalAs(UnmanagedType.U1)]
		public abstract bool EnterSetupMode(byte active);

		public abstract void SetCallbackMode(int mode);

		public abstract void SetWireMode(int mode);

		protected string m_IniFileName;

		protected bool m_Running;

		protected bool bypassingDataRead;

		/// <summary>
		/// While true, only OnInternalTypedReady fires on data arrival, and OnTypedReady
		/// subscribers receive nothing.
		/// </summary>
		public bool DataReadBypassed
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				return this.bypassingDataRead;
			}
			[param: MarshalAs(UnmanagedType.U1)]
			set
			{
				this.bypassingDataRead = value;
			}
		}

		/// <summary>
		/// Both accessors lock on monitor so that one thread's write becomes visible to a reader on
		/// another thread.
		/// </summary>
		public bool WaveformDataReceived
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				bool result;
				try
				{
					System.Threading.Monitor.Enter(this.monitor);
					result = this.waveformDataReceived;
				}
				finally
				{
					System.Threading.Monitor.Exit(this.monitor);
				}
				return result;
			}
			[param: MarshalAs(UnmanagedType.U1)]
			set
			{
				try
				{
					System.Threading.Monitor.Enter(this.monitor);
					this.waveformDataReceived = value;
				}
				finally
				{
					System.Threading.Monitor.Exit(this.monitor);
				}
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public bool IsCacheDataValid()
		{
			// Returns the flag as last set by a subclass, without locking.
			return this.cacheDataValid;
		}

		/// <summary>
		/// The public getters return these inner arrays themselves, not copies, so a caller that
		/// writes into one changes the stored configuration.
		/// </summary>
		protected float[][] permittedResistanceFreqVals;

		protected float[][] permittedDVDIFreqVals;

		protected float[][] permittedIVFreqVals;

		/// <summary>
		/// Casting to uint turns a negative index into a large value, so one comparison rejects
		/// both negatives and anything above 1. For example, -1 becomes 4294967295 and falls
		/// through to an empty array.
		/// </summary>
		public float[] get_PermittedResistanceFrequencies(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.permittedResistanceFreqVals[idx];
			}
			return new float[0];
		}

		public float[] get_PermittedDVDIFrequencies(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.permittedDVDIFreqVals[idx];
			}
			return new float[0];
		}

		public float[] get_PermittedIVFrequencies(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.permittedIVFreqVals[idx];
			}
			return new float[0];
		}

		public float get_DefaultFrequency(int ch)
		{
			// A channel outside 0..1 gets 100, which matches the ini default for
			// defaultFreqCh1/Ch2.
			if ((uint)ch <= 1u)
			{
				return this.defaultFrequency[ch];
			}
			return 100f;
		}

		/// <summary>
		/// An out-of-range index returns a new, separate MinMaxRange, so changes made to it are not
		/// stored.
		/// </summary>
		public MinMaxRange get_ACAmplitudeRange(int idx)
		{
			// For 0 or 1 the stored instance is returned, so ReadIniFile's later writes to min and
			// max show up through a reference obtained earlier.
			if ((uint)idx <= 1u)
			{
				return this.acAmpRange[idx];
			}
			return new MinMaxRange();
		}

		/// <summary>
		/// Reads from the same stored range as get_ACAmplitudeRange. Out-of-range channels give 0
		/// rather than a default-constructed range.
		/// </summary>
		public float get_ACAmplitudeMin(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.acAmpRange[idx].min;
			}
			return 0f;
		}

		public float get_ACAmplitudeMax(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.acAmpRange[idx].max;
			}
			return 0f;
		}

		/// <summary>
		/// Same lookup rules as get_ACAmplitudeRange, applied to the DC range array.
		/// </summary>
		public MinMaxRange get_DCAmplitudeRange(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.dcAmpRange[idx];
			}
			return new MinMaxRange();
		}

		public float get_DCAmplitudeMin(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.dcAmpRange[idx].min;
			}
			return 0f;
		}

		public float get_DCAmplitudeMax(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.dcAmpRange[idx].max;
			}
			return 0f;
		}

		/// <summary>
		/// Same lookup rules as get_ACAmplitudeRange, applied to the averaging-time ranges.
		/// </summary>
		public MinMaxRange get_AvgTimeRange(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.avgTimeRange[idx];
			}
			return new MinMaxRange();
		}

		public float get_AvgTimeMin(int idx)
		{
			if ((uint)idx <= 1u)
			{
				return this.avgTimeRange[idx].min;
			}
			return 0f;
		}

		/// <summary>
		/// Exposes the averaging-time maximum as an indexer under the name AvgTimeMax, which
		/// completes the min/max accessor pair above. It returns 0 for a channel outside 0..1.
		/// </summary>
		[IndexerName("AvgTimeMax")]
		public float this[int idx]
		{
			get
			{
				if ((uint)idx <= 1u)
				{
					return this.avgTimeRange[idx].max;
				}
				return 0f;
			}
		}

		public event DataReadyDelegate OnCh1DataReady
		{
			// Synchronized add and remove lock on this instance, so concurrent subscriptions do
			// not lose one another's delegates during Combine or Remove.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.onCh1DataReady = (DataReadyDelegate)Delegate.Combine(this.onCh1DataReady, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.onCh1DataReady = (DataReadyDelegate)Delegate.Remove(this.onCh1DataReady, value);
			}
		}

		protected void raise_OnCh1DataReady()
		{
			// Copying the delegate to a local means a removal on another thread between the null
			// check and the invoke cannot leave a null to call.
			DataReadyDelegate handler = this.onCh1DataReady;
			if (handler != null)
			{
				handler.Invoke();
			}
		}

		public event DataReadyDelegate OnCh2DataReady
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.onCh2DataReady = (DataReadyDelegate)Delegate.Combine(this.onCh2DataReady, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.onCh2DataReady = (DataReadyDelegate)Delegate.Remove(this.onCh2DataReady, value);
			}
		}

		protected void raise_OnCh2DataReady()
		{
			DataReadyDelegate handler = this.onCh2DataReady;
			if (handler != null)
			{
				handler.Invoke();
			}
		}

		/// <summary>
		/// Fires for every data arrival that passes the bypassPDO check, even while
		/// DataReadBypassed is true, so internal consumers always see the channel index.
		/// </summary>
		public event TypedDataReadyDelegate OnInternalTypedReady
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.onInternalTypedReady = (TypedDataReadyDelegate)Delegate.Combine(this.onInternalTypedReady, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.onInternalTypedReady = (TypedDataReadyDelegate)Delegate.Remove(this.onInternalTypedReady, value);
			}
		}

		/// <summary>
		/// value_0 is the channel index: 0U for channel 1 and 1U for channel 2.
		/// </summary>
		protected void raise_OnInternalTypedReady(uint value_0)
		{
			TypedDataReadyDelegate handler = this.onInternalTypedReady;
			if (handler != null)
			{
				handler.Invoke(value_0);
			}
		}

		/// <summary>
		/// Fires after OnInternalTypedReady and only when data reads are not bypassed.
		/// </summary>
		public event TypedDataReadyDelegate OnTypedReady
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.onTypedReady = (TypedDataReadyDelegate)Delegate.Combine(this.onTypedReady, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.onTypedReady = (TypedDataReadyDelegate)Delegate.Remove(this.onTypedReady, value);
			}
		}

		protected void raise_OnTypedReady(uint value_0)
		{
			TypedDataReadyDelegate handler = this.onTypedReady;
			if (handler != null)
			{
				handler.Invoke(value_0);
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public bool ReadIniFile()
		{
			// Each call reads the file again and replaces the frequency arrays with newly sized
			// ones, while the range objects are updated in place.
			IniFile iniFile = new IniFile(this.m_IniFileName);
			char[] separator = new char[]
			{
				','
			};
			// The do/while runs exactly twice, ch = 0 then ch = 1. Every name is chosen with the
			// suffix Ch1 or Ch2 to match.
			int ch = 0;
			do
			{
				string section;
				if (ch == 0)
				{
					section = "ResistanceFreqsCh1";
				}
				else
				{
					section = "ResistanceFreqsCh2";
				}
				// Each GetValue call passes "Config", a per-channel name, and a default used by
				// the IniFile lookup. The default list yields six entries, 10 through 60.
				string value = iniFile.GetValue("Config", section, "10,20,30,40,50,60");
				// The array length follows the number of comma-separated tokens. "5, 15" yields
				// two values after Trim. A trailing comma leaves an empty token, and
				// Convert.ToSingle throws on it, so the exception escapes ReadIniFile.
				string[] resistanceFreqs = value.Split(separator);
				int resistanceCount = resistanceFreqs.GetLength(0);
				this.permittedResistanceFreqVals[ch] = new float[resistanceCount];
				for (int i = 0; i < resistanceCount; i++)
				{
					// Convert.ToSingle parses with the current culture, so the decimal separator
					// the file needs depends on the machine settings. Any token that does not
					// parse throws and leaves the remaining settings unread.
					this.permittedResistanceFreqVals[ch][i] = Convert.ToSingle(resistanceFreqs[i].Trim());
				}
				string section2;
				if (ch == 0)
				{
					section2 = "DVDIFreqsCh1";
				}
				else
				{
					section2 = "DVDIFreqsCh2";
				}
				// Same parsing as the resistance list, stored in the dV/dI frequency table for
				// this channel.
				string[] dvdiFreqs = iniFile.GetValue("Config", section2, "10,20,30,40,50,60").Split(separator);
				int dvdiCount = dvdiFreqs.GetLength(0);
				this.permittedDVDIFreqVals[ch] = new float[dvdiCount];
				for (int i = 0; i < dvdiCount; i++)
				{
					this.permittedDVDIFreqVals[ch][i] = Convert.ToSingle(dvdiFreqs[i].Trim());
				}
				string section3;
				if (ch == 0)
				{
					section3 = "IVFreqsCh1";
				}
				else
				{
					section3 = "IVFreqsCh2";
				}
				// Same parsing again, for the IV frequency table.
				string[] ivFreqs = iniFile.GetValue("Config", section3, "10,20,30,40,50,60").Split(separator);
				int ivCount = ivFreqs.GetLength(0);
				this.permittedIVFreqVals[ch] = new float[ivCount];
				for (int i = 0; i < ivCount; i++)
				{
					this.permittedIVFreqVals[ch][i] = Convert.ToSingle(ivFreqs[i].Trim());
				}
				string section4;
				if (ch == 0)
				{
					section4 = "defaultFreqCh1";
				}
				else
				{
					section4 = "defaultFreqCh2";
				}
				// A single value rather than a list. When the entry is absent, the default "100"
				// gives 100f.
				this.defaultFrequency[ch] = Convert.ToSingle(iniFile.GetValue("Config", section4, "100"));
				string section5;
				if (ch == 0)
				{
					section5 = "acMinCh1";
				}
				else
				{
					section5 = "acMinCh2";
				}
				// Writes into the MinMaxRange created in the constructor. The file supplies min
				// and max separately, and nothing here checks that min does not exceed max.
				this.acAmpRange[ch].min = Convert.ToSingle(iniFile.GetValue("Config", section5, "0.00001"));
				string section6;
				if (ch == 0)
				{
					section6 = "acMaxCh1";
				}
				else
				{
					section6 = "acMaxCh2";
				}
				// The default AC range is therefore 0.00001 to 100 when neither entry is present.
				this.acAmpRange[ch].max = Convert.ToSingle(iniFile.GetValue("Config", section6, "100"));
				string section7;
				if (ch == 0)
				{
					section7 = "dcMinCh1";
				}
				else
				{
					section7 = "dcMinCh2";
				}
				// The DC range defaults the same way as the AC range, 0.00001 to 100.
				this.dcAmpRange[ch].min = Convert.ToSingle(iniFile.GetValue("Config", section7, "0.00001"));
				string section8;
				if (ch == 0)
				{
					section8 = "dcMaxCh1";
				}
				else
				{
					section8 = "dcMaxCh2";
				}
				this.dcAmpRange[ch].max = Convert.ToSingle(iniFile.GetValue("Config", section8, "100"));
				string section9;
				if (ch == 0)
				{
					section9 = "avgTimeMinCh1";
				}
				else
				{
					section9 = "avgTimeMinCh2";
				}
				// The averaging-time range defaults to 0.1 through 10000, with each bound read
				// independently.
				this.avgTimeRange[ch].min = Convert.ToSingle(iniFile.GetValue("Config", section9, "0.1"));
				string section10;
				if (ch == 0)
				{
					section10 = "avgTimeMaxCh1";
				}
				else
				{
					section10 = "avgTimeMaxCh2";
				}
				this.avgTimeRange[ch].max = Convert.ToSingle(iniFile.GetValue("Config", section10, "10000"));
				ch = ch + 1;
			}
			while (ch < 2);
			// Returns true whenever no parse throws; a failure surfaces as an exception, not as
			// false.
			return true;
		}

		/// <summary>
		/// Passes a numeric code and a text message to every LogMessageItem subscriber. The same
		/// local-copy step guards against a handler being removed mid-call.
		/// </summary>
		protected void raise_LogMessageItem(uint value_0, string value_1)
		{
			var logMsg = this.logMessageItem;
			if (logMsg != null)
			{
				logMsg.Invoke(value_0, value_1);
			}
		}

		public string m_strHWversion;

		public string m_strSWversion;

		public string serialNo;

		protected bool bypassPDO;

		/// <summary>
		/// Static, so all instances share one node id, and every constructor call sets it back to
		/// 16.
		/// </summary>
		public static int m_NodeID;

		protected bool m_nonPDO;

		protected int m_currentMeasurementMode;

		/// <summary>
		/// These per-channel counters and m_currentMeasurementMode are not touched in this class;
		/// they are left for subclasses to maintain.
		/// </summary>
		protected int m_lastCh1BlockCount;

		protected int m_lastCh2BlockCount;

		protected bool cacheDataValid;

		protected bool waveformDataReceived;

		protected MinMaxRange[] avgTimeRange;

		protected MinMaxRange[] acAmpRange;

		protected MinMaxRange[] dcAmpRange;

		/// <summary>
		/// Two entries, one per channel. They stay 0 until ReadIniFile fills them, and
		/// get_DefaultFrequency reads them for indices 0 and 1.
		/// </summary>
		protected float[] defaultFrequency;
}
