/*
 * Collects header lines, column labels and queued data rows and writes them as a text file. The
 * file holds a [Header] section, a [Data] marker, the comma-joined label row and one comma-joined
 * line per row. WriteHeader recreates the file, and WriteDataLines then appends every row queued
 * by AddDataList or AddBlockData. The lock on dataBlock guards the queue between the producers and
 * the writer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;


public class LogFile : System.ComponentModel.INotifyPropertyChanged
{

	public virtual event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

	/// <summary>
	/// Rows waiting to be appended; every access shown here takes its lock.
	/// </summary>
	protected readonly Queue<List<string>> dataBlock = new Queue<List<string>>();
	protected bool headerCompleted;
	protected string fileName;
	protected string fileTitle;

	protected List<string> headerItems;
	protected List<string> listItems;
	protected List<string> dataLineItems;

	public LogFile(string fName)
	{
		headerCompleted = false;
		headerItems = new List<string>();
		listItems = new List<string>();
		dataLineItems = new List<string>();
		fileName = fName;
	}

	public LogFile()
	{
		fileName = ETOOption.ETOOptionInterface.baseDirectory + @"\Data\ETO\eto_default.dat";
		headerCompleted = false;
		headerItems = new List<string>();
		listItems = new List<string>();
		dataLineItems = new List<string>();
	}

	public void AddHeaderItem(string headerItem)
	{
		headerItems.Add(headerItem);
	}

	public void AddLabelListItem(string labelListItem)
	{
		listItems.Add(labelListItem);
	}

	public void AddDataItem(string dataItem)
	{
		dataLineItems.Add(dataItem);
	}

	public void AddDataList(List<string> dataList)
	{
		Monitor.Enter(this.dataBlock);
		this.dataBlock.Enqueue(dataList);
		Monitor.Exit(this.dataBlock);
	}

	/// <summary>
	/// Moves all rows out of the caller's queue in order, leaving it empty.
	/// </summary>
	public void AddBlockData(Queue<List<string>> block)
	{
		Monitor.Enter(this.dataBlock);
		if (block.Count > 0)
		{
			do
			{
				this.dataBlock.Enqueue(block.Dequeue());
			}
			while (block.Count > 0);
		}

		Monitor.Exit(this.dataBlock);
	}

	public bool WriteHeader()
	{
		StreamWriter outputStream = null;

		try
		{
			// Opened with append set to false, so an existing file is replaced; an I/O exception
			// propagates and leaves headerCompleted unchanged.
			outputStream = new StreamWriter(fileName, false);
			outputStream.WriteLine("[Header]");
			for (int i = 0, loopTo = headerItems.Count - 1; i <= loopTo; i++)
				outputStream.WriteLine(headerItems[i]);

			// Labels are joined with commas, e.g. Time and Voltage give "Time,Voltage"; with no
			// labels the row is an empty line.
			string labels = "";
			int limit = listItems.Count;
			if (limit > 0)
			{
				labels += listItems[0];
			}

			for (int i = 1, loopTo1 = limit - 1; i <= loopTo1; i++)
				labels += "," + listItems[i];

			outputStream.WriteLine("[Data]");
			outputStream.WriteLine(labels);
			outputStream.WriteLine("");
			outputStream.Close();
			headerCompleted = true;
		}
		finally
		{
			if (outputStream != null)
			{
				outputStream.Dispose();
			}
		}

		return headerCompleted;
	}

	public bool WriteDataLines()
	{
		var writeCompleted = false;
		StreamWriter outputStream = null;

		try
		{
			Queue<string> temp;
			List<string> theData;
			string theLine;

			int limit;
			temp = new Queue<string>();
			theData = null;
			theLine = "";
			Monitor.Enter(dataBlock);
			// Opened before any row is taken: rows stay queued when the file cannot be opened.
			outputStream = new StreamWriter(fileName, true);
			// Each row becomes one line of comma-joined items, and an empty row gives an empty
			// line. All lines are built before any is written, and the lock is kept until the file
			// is closed, so rows are written in queue order.
			while (dataBlock.Count > 0)
			{
				theData = dataBlock.Dequeue();
				limit = theData.Count;
				if (limit > 0)
				{
					theLine += theData[0];
				}

				for (int i = 1; i < limit; i++)
					theLine += "," + theData[i];

				temp.Enqueue(theLine);
				theLine = "";
			}

			while (temp.Count > 0)
			{
				theLine = temp.Dequeue();
				outputStream.WriteLine(theLine);
			}

			outputStream.Close();
			writeCompleted = true;
		}
		catch (IOException)
		{
			// For example a file locked by another program: false, and the rows are written
			// with the next ones.
		}
		finally
		{
			if (outputStream != null)
			{
				outputStream.Dispose();
			}
			Monitor.Exit(dataBlock);
		}

		return writeCompleted;
	}

	public void ClearHeaderItems()
	{
		headerItems.Clear();
	}

	public void ClearListItems()
	{
		listItems.Clear();
	}

	public void ClearDataLineItems()
	{
		dataLineItems.Clear();
	}

	public void ForceClose()
	{
	}

	public bool FileExists()
	{
		return true;
	}

	public bool appendToExisting { get; set; } = false;

	public string FileName
	{
		get
		{
			// Returns the text after the last backslash, e.g. run.dat for C:\Data\run.dat; a path
			// without a backslash is returned whole.
			char[] sep = { '\\' };
			string[] names = fileName.Split(sep);
			return names[names.Length - 1];
		}
	}

	public string FilePath
	{
		get
		{
			// Joins every segment but the last, each followed by a backslash, e.g. C:\Data\ for
			// C:\Data\run.dat; the result is empty when the path has no backslash.
			char[] sep = { '\\' };
			string[] names = fileName.Split(sep);
			string fp = "";
			for (int i = 0, loopTo = names.Length - 2; i <= loopTo; i++)
				fp += names[i] + @"\";
			return fp;
		}
	}

	public string FullFilePath
	{
		get
		{
			return fileName;
		}
		set
		{
			fileName = value;
		}
	}

	protected void OnPropertyChanged(string propertyName)
	{
		// Raises PropertyChanged for the named property; nothing happens when no handler is
		// attached.
		PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
	}
}
