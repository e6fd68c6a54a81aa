/*
 * Writes data rows to a file made of a header section and comma-separated data, built on LogFile,
 * and chooses and switches the target file. AddDataList and AddDataBlock queue rows in
 * itemListQueue and start a thread-pool writer as ACTLog does. After a one-second timeout,
 * WaitProc writes the header if one is due, moves the rows into the base dataBlock and appends
 * them, then sets the event so the following callback stops the writer. StartDatafileWrite changes
 * the target file, defers the change while LockFilenameChange is set, and decides whether a header
 * must be written. The label methods give each column name a slot in logValues.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;


/// <summary>
/// Passes the owning ACTLogFile and its wait registration to the static WaitProc.
/// </summary>
internal class ACTLoggerTaskInfo
{

	public RegisteredWaitHandle handle;
	public ACTLogFile parent;
	public string otherInfo;

	public ACTLoggerTaskInfo()
	{
		this.handle = null;
		this.parent = null;
		this.otherInfo = "default";
	}
}

public class ACTLogFile : LogFile
{

	private bool lockFilenameChange;
	private string pendingFilename;
	private string pendingFileTitle;
	private bool pendingAppendAction;
	private bool fileChangePending;
	private bool pendingHeaderWritten;
	/// <summary>
	/// Static, so it is shared by every ACTLogFile: a timed-out callback skips writing while any
	/// instance is inside WriteLogItems.
	/// </summary>
	private static bool inProcess;
	/// <summary>
	/// Maps each label to its slot in logValues; arrayIndex is both the next free slot and the
	/// number of labels.
	/// </summary>
	private SortedDictionary<string, LogEntryInfo> nameIndexDict;
	private string[] logValues;
	private readonly Queue<List<string>> itemListQueue;
	private int arrayIndex;
	private List<string> infoItemList;
	private bool headerWritten;

	private AutoResetEvent signalThreadEvent;

	public ACTLogFile()
	{
		itemListQueue = new Queue<List<string>>();
		arrayIndex = 0;
		nameIndexDict = new SortedDictionary<string, LogEntryInfo>();
		logValues = new string[10];
		fileName = ETOOption.ETOOptionInterface.baseDirectory + @"\Data\ETO\eto_default.dat";
		headerWritten = false;
		fileChangePending = false;
		lockFilenameChange = false;
		appendToExisting = false;
		inProcess = false;
		infoItemList = new List<string>();
		// Forwards this class's status messages to ACTApplication's LogMessage.
		LogMessageItem += ETOOption.ACTApplication.Instance().LogMessage;
	}

	public void AddHeaderComment(string comment)
	{
	}

	public void AddInfoItem(string item)
	{
		infoItemList.Add(item);
	}

	public void ClearInfoItems()
	{
		infoItemList.Clear();
	}

	public void ReadFileHeader(string filePath)
	{
	}

	public void ClearLabelListItems()
	{
		nameIndexDict.Clear();
		logValues = new string[10];
		ClearListItems();
		arrayIndex = 0;
	}

	public bool AddLabelListItem(string labelItem)
	{
		var status = false;
		// Returns true only for a new label. For example, with 10 slots the tenth label gets slot
		// 9, arrayIndex becomes 10 and the array doubles to 20, which keeps arrayIndex below the
		// array length.
		if (!nameIndexDict.ContainsKey(labelItem))
		{
			var logEntry = new LogEntryInfo
			{
				index = arrayIndex
			};
			nameIndexDict.Add(labelItem, logEntry);
			int idx = arrayIndex + 1;
			arrayIndex = idx;
			int arraySize = logValues.Length;
			if (idx == arraySize)
			{
				Array.Resize(ref logValues, arraySize * 2);
			}

			status = true;
		}

		// The base label list, which becomes the file's column row, gets the label whether or not
		// it was new.
		base.AddLabelListItem(labelItem);
		return status;
	}

	public bool ModifyLabelListItem(int idx, string labelItem)
	{
		return true;
	}

	public bool AddLabeledLogItem(string label, string value)
	{
		// Unknown labels are ignored, and the result is false in both cases.
		if (nameIndexDict.ContainsKey(label))
		{
			int idx = nameIndexDict[label].index;
			logValues[idx] = value;
		}
		return false;
	}

	public bool AddIndexedLogItem(int index, string value)
	{
		var status = false;
		// Only slots already given to a label are accepted.
		if (index < arrayIndex)
		{
			logValues[index] = value;
			status = true;
		}
		return status;
	}

	public bool EnqueueList()
	{
		return true;
	}

	/// <summary>
	/// Hides LogFile.AddDataList: rows go to itemListQueue instead of straight to dataBlock, and
	/// they reach the file through the timed writer.
	/// </summary>
	public bool AddDataList(List<string> dataItemList)
	{
		Monitor.Enter(itemListQueue);
		itemListQueue.Enqueue(dataItemList);

		// The event is tested and created under the itemListQueue lock, the same lock under which
		// KillLogging clears it.
		if (signalThreadEvent == null)
		{
			signalThreadEvent = new AutoResetEvent(false);

			var myTaskInfo = new ACTLoggerTaskInfo
			{
				parent = this,
				otherInfo = "ETO DataGrabber task"
			};
			myTaskInfo.handle = ThreadPool.RegisterWaitForSingleObject(signalThreadEvent, WaitProc, myTaskInfo, 1000, false);

		}

		Monitor.Exit(itemListQueue);
		return true;
	}

	/// <summary>
	/// Moves every row out of the caller's queue, leaving it empty, and starts a writer if none is
	/// registered; with an empty queue it only starts the writer, which KillLogging relies on.
	/// </summary>
	public bool AddDataBlock(Queue<List<string>> dataListBlock)
	{

		Monitor.Enter(itemListQueue);
		if (dataListBlock.Count > 0)
		{
			do
			{
				itemListQueue.Enqueue(dataListBlock.Dequeue());
			}
			while (dataListBlock.Count > 0);
		}

		if (signalThreadEvent == null)
		{
			signalThreadEvent = new AutoResetEvent(false);

			var myTaskInfo = new ACTLoggerTaskInfo
			{
				parent = this,
				otherInfo = "ETO DataGrabber task"
			};
			myTaskInfo.handle = ThreadPool.RegisterWaitForSingleObject(signalThreadEvent, WaitProc, myTaskInfo, 1000, false);

		}

		Monitor.Exit(itemListQueue);
		return true;
	}

	/// <summary>
	/// Write-only. Clearing the lock applies a change that StartDatafileWrite stored while the lock
	/// was set, including the header state.
	/// </summary>
	public bool LockFilenameChange
	{
		set
		{
			lockFilenameChange = value;
			if (!value && fileChangePending)
			{
				fileName = pendingFilename;
				fileTitle = pendingFileTitle;
				appendToExisting = pendingAppendAction;
				headerWritten = pendingHeaderWritten;
				fileChangePending = false;
			}
		}
	}

	public bool StartDatafileWrite(string datafilePath, string datafileTitle, bool append)
	{
		int delayCount;
		bool writeStatus = false;

		// An empty path returns false and changes nothing, not even the ini entry.
		if (datafilePath != "")
		{

			// The requested path is saved to ETO.ini before the file is checked, so it is saved
			// even when the file is then rejected.
			var iniFile = new IniFile(ETOOption.ETOOptionInterface.baseDirectory + @"\Electrical Transport\System\ETO.ini");

			iniFile.WriteValue("Logging", "Datafile Path", datafilePath);
			// Rows already queued belong to the present file; the writer runs every second, so
			// waiting up to 3 s lets it write them there before the name changes.
			for (delayCount = 30; delayCount > 0 && (LogItemsRemaining || dataBlock.Count > 0); delayCount--)
				Thread.Sleep(100);
			// Entering and leaving the dataBlock lock waits out a WriteDataLines call in progress,
			// so no append to the old file is under way when the name changes.
			Monitor.Enter(dataBlock);
			Monitor.Exit(dataBlock);
			// Kept so that a rejected append can restore the previous target.
			var otherDataFileName = fileName;
			var otherDataFileTitle = fileTitle;
			var otherAppendValue = appendToExisting;

			if (!lockFilenameChange)
			{
				fileName = datafilePath;
				fileTitle = datafileTitle;
				appendToExisting = append;
			}
			else
			{
				pendingFilename = datafilePath;
				pendingAppendAction = append;
				pendingFileTitle = datafileTitle;
				fileChangePending = true;
			}

			// Waits up to six 500 ms steps, 3 s in all, for the lock to clear; if it clears, the
			// setter has applied the pending change and the checks below take the unlocked
			// branches.
			delayCount = 6;

			while (lockFilenameChange)
			{
				Thread.Sleep(500);
				delayCount -= 1;
				if (delayCount == 0)
				{
					break;
				}
			}


			// VerifyFileFormat and NewFileName are given datafilePath, as fileName holds it only once
			// the lock is off.
			var fileInformation = new FileInfo(datafilePath);
			// Appending needs an existing file with this application's header; the header is not
			// written again, so new rows follow the existing data.
			if (fileInformation.Exists && append)
			{

				if (VerifyFileFormat(datafilePath))
				{
					var logMessage = "Appending to datafile: " + datafilePath;
					LogMessageItem?.Invoke((uint)ETOErrorLogger.LoggingLevels.NORMAL, logMessage);
					if (!lockFilenameChange)
					{
						headerWritten = true;
					}
					else
					{
						pendingHeaderWritten = true;
					}
					writeStatus = true;
				}
				else
				{
					char[] filenameSeparator = { '\\' };
					string[] filenameSegments = datafilePath.Split(filenameSeparator);
					var tempFilename = filenameSegments[filenameSegments.Length - 1];

					// Only the part of the path after the last backslash is shown. When unlocked,
					// the old target is restored; when locked, the pending change is dropped.
					// Either way the result is false.
					MessageBox.Show("Datafile: " + tempFilename + " has incorrect format.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
					if (!lockFilenameChange)
					{
						fileName = otherDataFileName;
						appendToExisting = otherAppendValue;
						fileTitle = otherDataFileTitle;
					}

					fileChangePending = false;
				}

			}
			else
			{
				// An existing file that is not to be appended to is kept, and rows go to a
				// numbered sibling instead, e.g. C:\Data\run.dat becomes C:\Data\run_00001.dat if
				// that name is free. A missing file is used as given.
				if (fileInformation.Exists)
				{
					var logMessage = "Logging to new datafile: " + datafilePath;
					LogMessageItem?.Invoke((uint)ETOErrorLogger.LoggingLevels.NORMAL, logMessage);
					var newFileName = NewFileName(datafilePath, ".dat");
					if (!lockFilenameChange)
					{
						fileName = newFileName;
					}
					else
					{
						pendingFilename = newFileName;
					}
				}

				// A new file needs a header; WriteLogItems writes it, replacing any content,
				// before the first rows.
				if (!lockFilenameChange)
				{
					headerWritten = false;
				}
				else
				{
					pendingHeaderWritten = false;
				}

				writeStatus = true;
			}
		}

		return writeStatus;
	}

	public void RequestNewFile()
	{
		// With append set and a valid existing file this keeps appending; otherwise an existing
		// file leads to a new numbered file.
		StartDatafileWrite(fileName, "Electrical Transport Option (CAN)", appendToExisting);
	}

	public void WriteHeader()
	{
		var appVersion = ETOOption.ACTApplication.Instance().GetAppVersion();
		ClearHeaderItems();
		AddHeaderItem(";Copyright 2015, Example Instruments, Inc. All rights reserved.");
		DateTime time = DateTime.Now;
		AddHeaderItem("FILEOPENTIME, 0.0, ," + time);
		AddHeaderItem("BYAPP, Electrical Transport Option, " + appVersion);
		AddHeaderItem("INFO, APPNAME, ETOption, " + appVersion);
		int limit = infoItemList.Count;
		for (int i = 0; i < limit; i++)
			AddHeaderItem("INFO," + infoItemList[i]);
		AddHeaderItem("TITLE, " + fileTitle);
		AddHeaderItem("STARTUPAXIS, X, 2, LINEAR, AUTO");
		AddHeaderItem("STARTUPAXIS, Y1, 7, LINEAR, AUTO");
		AddHeaderItem("STARTUPAXIS, Y2, 9, LINEAR, AUTO");
		AddHeaderItem("STARTUPAXIS, Y3, 27, LINEAR, AUTO");
		AddHeaderItem("STARTUPAXIS, Y4, 29, LINEAR, AUTO");
		AddHeaderItem("TIMEMODE, SECONDS, RELATIVE");
		AddHeaderItem("PLOT_APPEARANCE, ALL, HORZ_GRID_ON, VERT_GRID_ON,,AUTO_LINES");
		AddHeaderItem("RECORDS, ALL_RECORDS");
		AddHeaderItem("DATATYPE, COMMENT, 1");
		// base.WriteHeader runs under the itemListQueue lock, which AddDataList and
		// VerifyFileFormat also take, so neither runs while the header is written.
		Monitor.Enter(itemListQueue);
		base.WriteHeader();
		Monitor.Exit(itemListQueue);
	}

	public bool LogItemsRemaining
	{
		get
		{
			// Read without taking the itemListQueue lock.
			return itemListQueue.Count > 0;
		}
	}

	private void WriteLogItems()
	{
		// The header comes first because WriteHeader recreates the file; rows appended before it
		// would be overwritten.
		if (!headerWritten)
		{
			headerWritten = true;
			WriteHeader();
		}

		// Rows move in one step from itemListQueue to the base dataBlock, and then WriteDataLines
		// appends them all. The event is set even when nothing was written, which ends this
		// writer.
		if (itemListQueue.Count > 0)
		{
			Monitor.Enter(itemListQueue);
			AddBlockData(itemListQueue);
			Monitor.Exit(itemListQueue);
			WriteDataLines();
		}
		if (signalThreadEvent != null)
		{
			signalThreadEvent.Set();
		}
	}

	private class LogEntryInfo
	{
		public int index;
		public sbyte type;
	}

	private event LoggerLogDelegate LogMessageItem;


	/// <summary>
	/// Returns true only when the first line is [Header] and a BYAPP line naming this application
	/// comes before [Data], compared without regard to case. Any exception, such as a missing file
	/// or a line shorter than the text it is compared with, gives false.
	/// </summary>
	private bool VerifyFileFormat(string path)
	{
		StreamReader inputStream = null;
		string nextLine, findString;
		var verifyStatus = false;

		findString = "BYAPP, ELECTRICAL TRANSPORT OPTION";
		try
		{
			Monitor.Enter(itemListQueue);
			try
			{
				// Opened inside the try, so the lock is released when the file cannot be opened.
				inputStream = new StreamReader(path);
				nextLine = inputStream.ReadLine().ToUpper();
				if (nextLine == "[HEADER]")
				{
					while (!inputStream.EndOfStream)
					{
						nextLine = inputStream.ReadLine().ToUpper();
						if (nextLine.Substring(0, 6) == "[DATA]")
						{
							break;
						}

						if (nextLine.Substring(0, findString.Length) == findString)
						{
							verifyStatus = true;
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(itemListQueue);
				if (inputStream != null)
				{
					((IDisposable)inputStream).Dispose();
				}
			}
		}
		catch (Exception)
		{
		}

		return verifyStatus;
	}

	/// <summary>
	/// Builds the first free name of the form base_NNNNN plus the suffix. For example,
	/// C:\Data\run_00003.dat gives the base C:\Data\run, and then run_00001.dat, run_00002.dat and
	/// so on are tried until one does not exist.
	/// </summary>
	private string NewFileName(string oldFileName, string suffix)
	{
		string tmpName = null;
		string newSuffix, rawFileName;
		string newFileNameString = null;
		int fileCounter;
		int idx;


		if (oldFileName == "")
		{
			newFileNameString = ETOOption.ETOOptionInterface.baseDirectory + @"\MultiVu" + "ETOData_00001.dat";
		}

		tmpName = null;
		idx = oldFileName.Length;
		// The suffix is removed when the name ends with it, in any case; a name with another
		// ending is replaced by ETOData, with no directory.
		if (idx > 4)
		{
			if (oldFileName.Substring(idx - 4).ToUpper() == suffix.ToUpper())
			{
				tmpName = oldFileName.Substring(0, idx - 4);
			}
			else
			{
				tmpName = "ETOData";
			}
		}

		// Strip trailing n number after _  (eg   ..._xxxxx)

		int tempLimit = tmpName.Length;
		// A trailing underscore followed by five characters that parse as an integer is an earlier
		// counter and is dropped, so numbering restarts from 00001 instead of stacking counters.
		if (tmpName.Length > 6)
		{
			var split1Position = tempLimit - 6;
			if (tmpName[split1Position] == '_')
			{
				string split2String = tmpName.Substring(tempLimit - 5, 5);
				try
				{
					Int32.Parse(split2String);
					tmpName = tmpName.Substring(0, split1Position);
					// otherwise leave it as is
				}
				catch (FormatException)
				{
				}
			}
		}


		fileCounter = 1;
		do
		{
			// The counter is left-padded with zeros to five digits, e.g. 7 becomes 00007. Counts
			// from 1 to 99998 are tried, and the result is null when all of those names exist.
			newSuffix = string.Format("{0:D}", fileCounter);
			var newSuffixLimit = newSuffix.Length;
			if (newSuffixLimit < 5)
			{
				do
				{
					newSuffix = "0" + newSuffix;
				}
				while (newSuffix.Length < 5);
			}

			rawFileName = tmpName + "_" + newSuffix + suffix;
			FileInfo checkFile = new FileInfo(rawFileName);
			if (!checkFile.Exists)
			{
				newFileNameString = rawFileName;
				break;
			}
			fileCounter += 1;
		}
		while (fileCounter < 99999);


		return newFileNameString;
	}

	private void KillLogging()
	{
		// itemListQueue stays held across AddDataBlock; Monitor is reentrant, so AddDataBlock can
		// take the same lock again.
		Monitor.Enter(itemListQueue);
		signalThreadEvent = null;
		// Rows queued after the last write get a writer of their own.
		if (itemListQueue.Count > 0)
			AddDataBlock(new Queue<List<string>>());
		Monitor.Exit(itemListQueue);
	}

	/// <summary>
	/// A timed-out call writes under the static inProcess flag. A signaled call, which follows the
	/// event set by WriteLogItems, clears the event reference, restarts a writer if rows remain and
	/// unregisters this wait.
	/// </summary>
	private static void WaitProc(object state, [MarshalAs(UnmanagedType.U1)] bool timedOut)
	{
		if (timedOut)
		{
			if (!inProcess)
			{
				inProcess = true;
				((ACTLoggerTaskInfo)state).parent.WriteLogItems();
				inProcess = false;
			}
		}
		else
		{
			((ACTLoggerTaskInfo)state).parent.KillLogging();
			RegisteredWaitHandle waitHandle = ((ACTLoggerTaskInfo)state).handle;
			if (waitHandle != null)
			{
				waitHandle.Unregister(null);
			}
		}
	}
}
