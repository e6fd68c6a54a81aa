/*
 * Shows log messages in a dialog and appends them, each with a timestamp, to a text log file from
 * a thread-pool callback. LogEvent queues each message and, when no writer is waiting, registers a
 * one-second wait on a new AutoResetEvent. On timeout, WaitProc drains the queue to disk; the
 * event set after the drain makes the next callback drop the event and unregister the wait, so the
 * next message starts a new writer. Locks are taken in the order this, then logItems, and
 * loggingEnabled gates both queuing and writing.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using ETOOption;

/// <summary>
/// Carries the owning log and its wait registration into the static WaitProc, so the callback can
/// reach the instance and unregister itself.
/// </summary>
internal class ACTLogTaskInfo
{
	public RegisteredWaitHandle handle;
	public ACTLog parent;
	public string otherInfo;

	public ACTLogTaskInfo()
	{
		this.handle = null;
		this.parent = null;
		this.otherInfo = "default";
	}
}


public class ACTLog : IDisposable
{

	private string fileName;
	private string tempFileName;
	private readonly Queue<string> logItems;
	private ACTLogDlg loggerForm;
	private AutoResetEvent signalThreadEvent;
	private bool loggingEnabled;
	private bool debugMessagesOn;

	public ACTLog()
	{
		logItems = new Queue<string>();
		fileName = ETOOptionInterface.baseDirectory + @"\Electrical Transport\Log Files\ETOLog.txt";
		tempFileName = ETOOptionInterface.baseDirectory + @"\Electrical Transport\Log Files\ETOLog_temp.txt";
		loggerForm = new ACTLogDlg();
		Thread.Sleep(100);
		ACTApplication.Instance().StartForm(loggerForm);
		// The dialog is still created and still receives messages while hidden; ShowLog makes it
		// visible again.
		if (ETOOptionInterface.IsMpms3)
		{
			loggerForm.Hide();
		}

		loggingEnabled = true;
	}

	private void ReleaseResources()
	{
		// Logging stops before the file name is cleared, and the event ends the wait, so no later
		// callback writes with a null file name.
		Monitor.Enter(this);
		loggingEnabled = false;
		Monitor.Exit(this);
		fileName = null;
		tempFileName = null;
		loggerForm = null;
		if (signalThreadEvent != null)
		{
			signalThreadEvent.Set();
		}
		signalThreadEvent = null;
	}

	public void LogEvent(uint severity, string message)
	{
		// Debug messages get the prefix and are dropped entirely, dialog included, unless
		// DebugMessagesOn is set.
		if (severity == (uint)LoggingSeverity.Debug)
		{
			message = "Debug: " + message;
			if (!debugMessagesOn)
			{
				return;
			}
		}

		// The dialog gets the message even after logging is disabled; only queuing for the file is
		// gated.
		loggerForm.ShowNewMessage(message);
		Monitor.Enter(this);
		if (loggingEnabled)
		{
			Monitor.Enter(logItems);
			logItems.Enqueue(message);
			// A null event means no writer is registered; the 1000 ms timeout with repeated
			// execution makes WaitProc run about a second after the first queued message.
			if (signalThreadEvent == null)
			{
				signalThreadEvent = new AutoResetEvent(false);

				var logTaskInfo = new ACTLogTaskInfo
				{
					parent = this,
					otherInfo = "ETO DataGrabber task"
				};
				logTaskInfo.handle = ThreadPool.RegisterWaitForSingleObject(signalThreadEvent, WaitProc, logTaskInfo, 1000, false);

			}

			Monitor.Exit(logItems);
		}

		Monitor.Exit(this);
	}

	public void ShowLog()
	{
		loggerForm.Visible = true;
	}


	public void ShutdownLogging()
	{
		bool isMore;

		// Holding this while reading the count waits out any drain in progress, since
		// WriteLogItems keeps this for its whole run; a zero count therefore means every dequeued
		// message is already in the file.
		Monitor.Enter(this);
		Monitor.Enter(logItems);
		isMore = logItems.Count > 0;
		Monitor.Exit(logItems);
		Monitor.Exit(this);
		if (isMore)
		{
			// Polls every 100 ms, with no upper bound, until the writer empties the queue.
			do
			{
				Thread.Sleep(100);
				Monitor.Enter(this);
				Monitor.Enter(logItems);
				isMore = logItems.Count > 0;
				Monitor.Exit(logItems);
				Monitor.Exit(this);
			}
			while (isMore);
		}

		Monitor.Enter(this);
		loggingEnabled = false;
		Monitor.Exit(this);
		loggerForm.Closable = true;
	}

	public bool DebugMessagesOn
	{
		get
		{
			return debugMessagesOn;
		}
		set
		{
			debugMessagesOn = value;
		}
	}

	private void WriteLogItems()
	{
		Monitor.Enter(this);
		if (loggingEnabled)
		{
			bool isMore = true;
			string nextItem;
			do
			{
				Monitor.Enter(logItems);
				if (logItems.Count > 0)
				{
					// Each line is stamped with the time it is written, not the time LogEvent
					// queued it, giving lines such as "<date time> - Debug: text".
					nextItem = DateTime.Now + " - " + logItems.Dequeue();
					WriteDataLine(nextItem);
				}
				else
				{
					isMore = false;
					// Setting the event makes the next WaitProc call take the signaled branch,
					// which ends this writer.
					signalThreadEvent?.Set();
				}

				Monitor.Exit(logItems);
			}
			while (isMore);

			var fileToTest = new FileInfo(fileName);
			// Above 20,000,000 bytes the file is rebuilt from its first lines: lines are copied to
			// the temp file until their summed character count, line breaks not counted, reaches
			// 10,000,000, and then the temp file replaces the log.
			if (fileToTest.Exists && fileToTest.Length > 20000000)
			{
				Monitor.Enter(logItems);
				StreamReader inputStream = null;
				StreamWriter outputStream = null;
				try
				{

					outputStream = new StreamWriter(tempFileName, false);
					inputStream = new StreamReader(fileName);
					int byteCount = 0;

					var loggedMessage = "";

					loggedMessage = inputStream.ReadLine();
					while (byteCount < 10000000)
					{
						byteCount += loggedMessage.Length;
						outputStream.WriteLine(loggedMessage);
						loggedMessage = inputStream.ReadLine();
					}

					inputStream.Close();
					outputStream.Close();
					var fileToDelete = new FileInfo(fileName);
					fileToDelete.Delete();
					var fileToMove = new FileInfo(tempFileName);
					fileToMove.MoveTo(fileName);
				}
				finally
				{
					if (inputStream != null)
					{
						inputStream.Dispose();
					}

					if (outputStream != null)
					{
						outputStream.Dispose();
					}

					Monitor.Exit(logItems);
				}
			}
		}

		Monitor.Exit(this);
	}

	/// <summary>
	/// Runs on a thread-pool thread: a timeout writes the queued messages, while a signal, set
	/// after a drain or by ReleaseResources, stops the writer and unregisters the wait.
	/// </summary>
	private static void WaitProc(object state, [MarshalAs(UnmanagedType.U1)] bool timedOut)
	{
		if (timedOut)
		{

			((ACTLogTaskInfo)state).parent.WriteLogItems();
		}
		else
		{
			((ACTLogTaskInfo)state).parent.KillLogging();
			RegisteredWaitHandle waitHandle = ((ACTLogTaskInfo)state).handle;
			if (waitHandle != null)
			{
				waitHandle.Unregister(null);
			}
		}
	}

	/// <summary>
	/// Releases logItems before calling WriteLogItems, which takes this first, so the
	/// this-then-logItems order used elsewhere is not reversed.
	/// </summary>
	private void KillLogging()
	{
		Monitor.Enter(logItems);
		signalThreadEvent = null;
		// A message queued after the drain set the event found this wait still registered, so
		// it is written here.
		bool isMore = logItems.Count > 0;
		Monitor.Exit(logItems);
		if (isMore)
		{
			WriteLogItems();
		}
	}

	/// <summary>
	/// Opens the file, appends one line and closes it on each call, so every message is on disk as
	/// soon as it is written; an I/O failure throws from here instead of returning false.
	/// </summary>
	private bool WriteDataLine(string data)
	{
		var returnValue = false;
		StreamWriter outputStream = null;

		try
		{
			outputStream = new StreamWriter(fileName, true);
			outputStream.WriteLine(data);
			outputStream.Close();
			returnValue = true;
		}
		finally
		{
			if (outputStream != null)
			{
				outputStream.Dispose();
			}
		}

		return returnValue;
	}

	#region IDisposable Members

	protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
	{
		if (disposing)
		{
			ReleaseResources();
		}
	}

	public void Dispose()
	{
		Dispose(true);
		GC.SuppressFinalize(this);
	}

	#endregion
}
