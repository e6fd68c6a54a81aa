/*
 * Holds the text of the datafile-comment sequence step and converts it to and from the ETOLC line.
 * ParseCommandString fills the comment from a quoted line, RunSeqCommand then calls LoadParams and
 * runs the owning command, and GetFileString writes the line back. The copy constructor, op_Assign
 * and Clone copy the single field.
 */
using System.Runtime.CompilerServices;

internal class LogCommentParams : CommandParamsBase
{
    private string logComment;

    public string LogComment
    {
		get
		{
			return logComment;
		}
		set
		{
			logComment = value;
		}
    }

    public LogCommentParams(LogCommentParams other)
    {
        bool constructed = false;
        try
        {
            logComment = other.logComment;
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

    public LogCommentParams(CommandBase cmd)
    {
        // A new instance has no comment, and GetFileString then writes ETOLC '' because a null
        // string concatenates as empty.
        bool constructed = false;
        try
        {
            command = cmd;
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
    public LogCommentParams op_Assign(LogCommentParams b)
    {
        if ((object)b == this)
        {
            return this;
        }
        logComment = b.logComment;
        return this;
    }

    public override CommandParamsBase Clone()
    {
        CommandParamsBase commandParamsBase = new LogCommentParams(this);
        commandParamsBase.op_Assign(this);
        return commandParamsBase;
    }

    public override string GetMnemonic()
    {
        return "ETOLC";
    }

    public override string GetToolbarString()
    {
        return "Datafile Comment";
    }

    public override int RunSeqCommand(string @params)
    {
        // With a result of 0 the command is not run and 0 is returned.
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
        // The comment is always single-quoted; ParseCommandString takes all between the first and
        // the last quote, so a comment holding an apostrophe parses back whole.
        return "ETOLC '" + logComment + "'";
    }

    public override string GetEditorString()
    {
        // Display text only; these double quotes are never read back by ParseCommandString.
        return "Datafile Comment: \"" + logComment + "\"";
    }

    public override int ParseCommandString(string cmd)
    {
        int result = 0;
        string[] parts;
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
        // Quotes inside the comment give more parts, which are joined back. With fewer than three
        // parts the old comment is kept and 0 is returned, so the step is not run.
        if (parts.Length >= 3)
        {
            // ETOLC 'it's done' splits on apostrophes into ETOLC , it, s done and an empty tail;
            // parts 1 and 2 are joined with an apostrophe to give it's done.
            logComment = string.Join(cmd.Contains("'") ? "'" : "\"", parts, 1, parts.Length - 2);
            result = 1;
        }
        return result;
    }
}
