/*
 * Keeps one process-wide handler that holds a queue of measurement request delegates, a range-read
 * delegate and flags for running, sequence-running and stop-requested. The running flags and the
 * delegate are guarded by the handler's own monitor, and the pending check is guarded by the
 * queue's monitor.
 */
using ETOOption;
using System;
using System.Collections.Generic;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Threading;

internal partial class MeasurementHandler : IDisposable
{
	private Thread mainMeasureRequestThread;

	private AutoResetEvent killMeasureRequestQueueEvent;

	private MeasurementRequestDelegate readRangeDat;

	private bool m_measureRunning;

	private bool m_sequenceMeasureRunning;

	private bool m_stopMeasureRequest;

	private static MeasurementHandler m_MeasurementHandlerInst = null;

	/// <summary>
	/// The getter and setter take the handler's own monitor, the same one that ResetMeasureRequest
	/// and ReadRangeData hold.
	/// </summary>
	public bool MeasureRunning
	{
		[return: MarshalAs(UnmanagedType.U1)]
		get
		{
			Monitor.Enter(this);
			bool running = this.m_measureRunning;
			Monitor.Exit(this);
			return running;
		}
		[param: MarshalAs(UnmanagedType.U1)]
		set
		{
			Monitor.Enter(this);
			this.m_measureRunning = value;
			Monitor.Exit(this);
		}
	}

	/// <summary>
	/// Locks the queue rather than the handler, so this check does not wait behind a running range
	/// read.
	/// </summary>
	public bool MeasureRequestPending
	{
		[return: MarshalAs(UnmanagedType.U1)]
		get
		{
			Monitor.Enter(this.measureRequests);
			bool pending = false;
			if (this.measureRequests.Count > 0)
			{
				pending = true;
			}
			Monitor.Exit(this.measureRequests);
			return pending;
		}
	}

	public MeasurementRequestDelegate RangeReadDelegate
	{
		set
		{
			Monitor.Enter(this);
			this.readRangeDat = value;
			Monitor.Exit(this);
		}
	}

	public bool SequenceMeasureRunning
	{
		[return: MarshalAs(UnmanagedType.U1)]
		get
		{
			Monitor.Enter(this);
			bool running = this.m_sequenceMeasureRunning;
			Monitor.Exit(this);
			return running;
		}
		[param: MarshalAs(UnmanagedType.U1)]
		set
		{
			Monitor.Enter(this);
			this.m_sequenceMeasureRunning = value;
			Monitor.Exit(this);
		}
	}

	/// <summary>
	/// Creates the handler on first access, which also runs BeginMeasureThreads; after Destroy, the
	/// next access builds a new handler.
	/// </summary>
	public static MeasurementHandler Instance
	{
		get
		{
			if (MeasurementHandler.m_MeasurementHandlerInst == null)
			{
				MeasurementHandler.m_MeasurementHandlerInst = new MeasurementHandler();
			}
			return MeasurementHandler.m_MeasurementHandlerInst;
		}
	}

	public bool StopMeasureRequested
	{
		[return: MarshalAs(UnmanagedType.U1)]
		get
		{
			return this.m_stopMeasureRequest;
		}
	}

	private readonly Queue<MeasurementRequestDelegate> measureRequests = new Queue<MeasurementRequestDelegate>();


	private MeasurementHandler()
	{
		this.m_measureRunning = false;
		this.m_sequenceMeasureRunning = false;
		this.m_stopMeasureRequest = false;
		this.readRangeDat = null;
		this.killMeasureRequestQueueEvent = new AutoResetEvent(false);
		this.BeginMeasureThreads();
	}

	/// <summary>
	/// Must follow at least one Instance access, since it uses the static field directly. It
	/// returns only after KillMeasureThreads sees the kill event cleared.
	/// </summary>
	public static void Destroy()
	{
		MeasurementHandler.m_MeasurementHandlerInst.KillMeasureThreads();
		MeasurementHandler.m_MeasurementHandlerInst = null;
	}

	/// <summary>
	/// Returns at once when nothing runs. Otherwise it raises the stop flag and blocks the caller
	/// in 250 ms steps until other code sets MeasureRunning false, as MeasureCleanup and
	/// ResetMeasureRequest do.
	/// </summary>
	public void RequestStopMeasure()
	{
		if (this.m_measureRunning)
		{
			this.m_stopMeasureRequest = true;
			do
			{
				Thread.Sleep(250);
			}
			while (this.m_measureRunning);
		}
	}

	public void ResetMeasureRequest()
	{
		Monitor.Enter(this);
		this.m_measureRunning = false;
		this.m_sequenceMeasureRunning = false;
		this.m_stopMeasureRequest = false;
		Monitor.Exit(this);
	}

	private void ReleaseManaged()
	{
		this.killMeasureRequestQueueEvent = null;
		this.readRangeDat = null;
		foreach (MeasurementRequestDelegate request in this.measureRequests)
		{
		}
	}

	private void ReleaseUnmanaged()
	{
		this.readRangeDat = null;
		foreach (MeasurementRequestDelegate request in this.measureRequests)
		{
		}
	}

	public void Dispose()
	{
		this.Dispose(true);
		GC.SuppressFinalize(this);
	}

	[HandleProcessCorruptedStateExceptions]
	protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
	{
		if (disposing)
		{
			this.ReleaseManaged();
		}
		else
		{
			this.ReleaseUnmanaged();
		}
	}

	/// <summary>
	/// Signals the kill event, then polls every 100 ms until the field is null; ReleaseManaged is
	/// the method shown that sets it to null.
	/// </summary>
	private void KillMeasureThreads()
	{
		AutoResetEvent autoResetEvent = this.killMeasureRequestQueueEvent;
		if (autoResetEvent != null)
		{
			autoResetEvent.Set();
		}
		if (this.killMeasureRequestQueueEvent != null)
		{
			do
			{
				Thread.Sleep(100);
			}
			while (this.killMeasureRequestQueueEvent != null);
		}
	}

	/// <summary>
	/// Calls the installed range-read delegate, if any, while holding the handler's monitor. Other
	/// threads using the monitor-guarded members wait until it returns.
	/// </summary>
	private void ReadRangeData()
	{
		Monitor.Enter(this);
		if (this.readRangeDat != null)
		{
			this.readRangeDat();
		}
		Monitor.Exit(this);
	}
}
