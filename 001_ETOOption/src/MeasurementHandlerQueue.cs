using System.Threading;

/// <summary>
/// The measure request thread: runs queued requests one after the other, and while a measure
/// runs with nothing queued, reads the range data every 100 ms.
/// </summary>
internal partial class MeasurementHandler
{
	private void BeginMeasureThreads()
	{
		this.mainMeasureRequestThread = new Thread(this.MeasureRequestLoop);
		this.mainMeasureRequestThread.IsBackground = true;
		this.mainMeasureRequestThread.Name = "ETO measure requests";
		this.mainMeasureRequestThread.Start();
	}

	/// <summary>
	/// Ends when KillMeasureThreads signals, and then releases the handler, which is what
	/// KillMeasureThreads waits for.
	/// </summary>
	private void MeasureRequestLoop()
	{
		AutoResetEvent killEvent = this.killMeasureRequestQueueEvent;
		while (!killEvent.WaitOne(100))
		{
			MeasurementRequestDelegate request = null;
			Monitor.Enter(this.measureRequests);
			if (this.measureRequests.Count > 0)
			{
				request = this.measureRequests.Dequeue();
			}
			Monitor.Exit(this.measureRequests);
			if (request != null)
			{
				request();
			}
			else if (this.MeasureRunning)
			{
				this.ReadRangeData();
			}
		}
		this.Dispose();
	}

	public void EnqueueMeasureRequest(MeasurementRequestDelegate request)
	{
		Monitor.Enter(this.measureRequests);
		this.measureRequests.Enqueue(request);
		Monitor.Exit(this.measureRequests);
	}

	public void ClearMeasureQueue()
	{
		Monitor.Enter(this.measureRequests);
		this.measureRequests.Clear();
		Monitor.Exit(this.measureRequests);
	}
}
