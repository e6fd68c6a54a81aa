/*
 * Holds the settings of the new-datafile sequence step (folder, file name, title, append flag) and
 * converts them to and from one line of sequence text, such as ETODF 'C:\data\run.dat' 1 Test.
 * GetFileString writes that line and ParseCommandString reads it back into the fields.
 * RunSeqCommand parses a line and, on success, calls LoadParams and then the owning command's
 * RunSeqCommand. The copy constructor, op_Assign and Clone each copy all four fields.
 */
using System;
using System.Runtime.CompilerServices;

internal class DatafileParams : CommandParamsBase
{
    private string datafilePath;

    private string datafileName;

    private string datafileTitle;

    private bool appendToExisting;

    public string DatafileName
    {
		get
		{
			return datafileName;
		}
		set
		{
			datafileName = value;
		}
    }

    public string DatafilePath
    {
		get
		{
			return datafilePath;
		}
		set
		{
			datafilePath = value;
		}
    }

    public string DatafileTitle
    {
		get
		{
			return datafileTitle;
		}
		set
		{
			datafileTitle = value;
		}
    }

    public bool AppendToExisting
    {
		get
		{
			return appendToExisting;
		}
		set
		{
			appendToExisting = value;
		}
    }

    public DatafileParams(DatafileParams other)
    {
        bool constructed = false;
        try
        {
            datafilePath = other.datafilePath;
            datafileName = other.datafileName;
            datafileTitle = other.datafileTitle;
            appendToExisting = other.appendToExisting;
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                Dispose(true);
            }
        }
    }

    public DatafileParams(CommandBase cmd)
    {
        // The flag stays false only if an assignment throws, and then Dispose(true) runs before
        // the exception leaves the constructor.
        bool constructed = false;
        try
        {
            command = cmd;
            datafilePath = ETOOption.ETOOptionInterface.baseDirectory;
            datafileName = "default.dat";
            datafileTitle = "Untitled";
            appendToExisting = false;
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                Dispose(true);
            }
        }
    }

    [SpecialName]
    public DatafileParams op_Assign(DatafileParams b)
    {
        if ((object)b == this)
        {
            return this;
        }
        datafilePath = b.datafilePath;
        datafileName = b.datafileName;
        datafileTitle = b.datafileTitle;
        appendToExisting = b.appendToExisting;
        return this;
    }

    public override CommandParamsBase Clone()
    {
        CommandParamsBase commandParamsBase = new DatafileParams(this);
        commandParamsBase.op_Assign(this);
        return commandParamsBase;
    }

    public override string GetMnemonic()
    {
        return "ETODF";
    }

    public override string GetToolbarString()
    {
        return "New Datafile";
    }

    public override int RunSeqCommand(string @params)
    {
        // A parse result of 0 stops here, so the command never runs with half-read values;
        // otherwise the command's own result is returned.
        int result = ParseCommandString(@params);
        if (result != 0)
        {
            LoadParams();
            result = command.RunSeqCommand();
        }
        return result;
    }

    public override int RunMeasure()
    {
        return 0;
    }

    public override void StopMeasure()
    {
    }

    public override int AbortMeasure(int queryAbort)
    {
        return 0;
    }

    public override string GetFileString()
    {
        // Trimming trailing backslashes and adding one gives exactly one separator: path C:\data\
        // or C:\data, name run.dat, append true and title Test both give ETODF 'C:\data\run.dat' 1
        // Test.
        return string.Concat(new string[6]
        {
            "ETODF '",
            datafilePath.TrimEnd('\\'),
            "\\",
            datafileName,
            "' ",
            Convert.ToInt32(appendToExisting).ToString() + " " + datafileTitle
        });
    }

    public override string GetEditorString()
    {
        // The append case reads Append to ETO Datafile: "C:\data\run.dat"; this text is for
        // display and is not parsed back.
        string text = "New ETO Datafile: ";
        if (appendToExisting)
        {
            text = "Append to ETO Datafile:";
        }
        return string.Concat(new string[5]
        {
            text + " \"",
            datafilePath.TrimEnd('\\'),
            "\\",
            datafileName,
            "\""
        });
    }

    public override int ParseCommandString(string cmd)
    {
        int result = 0;
        string[] parts;
        // Any apostrophe in the line makes it the quote, so a path that itself holds an apostrophe
        // yields more than three parts and the parse returns 0.
        if (cmd.Contains("'"))
        {
            char[] separator = new char[1] { '\'' };
            parts = cmd.Split(separator);
        }
        else
        {
            char[] separator2 = new char[1] { '"' };
            parts = cmd.Split(separator2);
        }
        if (parts.Length == 3)
        {
            char[] separator3 = new char[1] { ' ' };
            // Only the append flag and the title may follow the path, so a title containing a
            // space gives more than two fields and the parse returns 0.
            string[] fields = parts[2].Trim().Split(separator3);
            if (fields.Length == 2)
            {
                char[] separator4 = new char[1] { '\\' };
                string[] pathParts = parts[1].Split(separator4);
                // A path with no backslash returns 0 and leaves path, title and append flag as they
                // were.
                if (pathParts.Length > 1)
                {
                    datafileTitle = fields[1];
                    // A non-numeric flag makes Convert.ToInt32 throw FormatException; any nonzero
                    // number means append.
                    appendToExisting = Convert.ToInt32(fields[0]) != 0;
                    datafilePath = "";
                    // For C:\data\run.dat the parts are C:, data and run.dat; all but the last are
                    // rebuilt with a trailing backslash into C:\data\, and the last becomes the
                    // name.
                    for (int i = 0; i < pathParts.Length - 1; i++)
                    {
                        datafilePath = datafilePath + pathParts[i] + "\\";
                    }
                    datafileName = pathParts[pathParts.Length - 1];
                    result = 1;
                }
            }
        }
        return result;
    }
}
