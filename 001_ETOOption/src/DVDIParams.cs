using ElectricalTransport;
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

/// <summary>
/// dVdI Measure Params class
/// </summary>
partial class DVDIParams : MeasureParamsBase
{
    /// <summary>
    /// Per-channel settings, indexed by channel 0 or 1. Every array is created with two entries, so
    /// any other channel index throws IndexOutOfRangeException.
    /// </summary>
    private int[] startQuadrant;
    private int[] endQuadrant;
    private int[] stepsPerQuadrant;
    private bool[] rampToStart;
    private int[] settlingTime;
    private int rampIncrement;
    private int currentQuadrant;
    private float fractionalOffset;

    /// <summary>
    /// construct using values from some base. Copy constructor.
    /// </summary>
    /// <param name="b">params to copy</param>
    public DVDIParams(DVDIParams b)
    {
        // If any step below throws, for example when b is null, Dispose(true) runs before the
        // exception leaves the constructor.
        bool enteredOK = false;
        try
        {
            // First copy standard values from base
            m_selectedChannel = b.m_selectedChannel;
            // Fresh arrays, so later changes to this copy do not reach b.
            startQuadrant = new int[2];
            endQuadrant = new int[2];
            stepsPerQuadrant = new int[2];
            rampToStart = new bool[2];
            settlingTime = new int[2];
            // now copy our special values
            for (int ch = 0; ch < 2; ++ch)
            {
                // Only the channel selection and these five arrays are copied here;
                // CurrentQuadrant and QuadrantOffset are not.
                this.startQuadrant[ch] = b.startQuadrant[ch];
                this.endQuadrant[ch] = b.endQuadrant[ch];
                this.stepsPerQuadrant[ch] = b.stepsPerQuadrant[ch];
                this.rampToStart[ch] = b.rampToStart[ch];
                this.settlingTime[ch] = b.settlingTime[ch];
            }
            enteredOK = true;
        }
        finally
        {
            if (!enteredOK)
                Dispose(true);
        }
    }

    /// <summary>
    /// ETO dVdI Measure Parameters. Construct the params using the server command as a basis.
    /// </summary>
    public DVDIParams(CommandBase command)
    {
        // Same guard as the copy constructor: a throw during setup disposes the object before the
        // exception escapes.
        bool enteredOK = false;
        try
        {
            this.command = command;
            m_selectedChannel = 0;
            this.startQuadrant = new int[2];
            this.endQuadrant = new int[2];
            this.stepsPerQuadrant = new int[2];
            this.rampToStart = new bool[2];
            this.settlingTime = new int[2];

            for (int ch = 0; ch < 2; ++ch)
            {
                // Defaults for both channels: quadrants 0 to 4, 10 steps per quadrant and a
                // settling time of 100 ms.
                startQuadrant[ch] = 0;
                endQuadrant[ch] = 4;
                stepsPerQuadrant[ch] = 10;
                rampToStart[ch] = false;
                settlingTime[ch] = 100;
                // Assumptions
                amp[ch] = 2.0f;
                dcAmplitude[ch] = 50.0f;
                // Get a valid frequency from hardware
                float[] freqs = actHW.get_PermittedDVDIFrequencies(ch);
                if (freqs.Length > 0)
                    freq[ch] = freqs[0];
            }
            enteredOK = true;
        }
        finally
        {
            if (!enteredOK)
                Dispose(true);
        }
    }

    #region Methods

    /// <summary>
    /// Copies into the existing arrays element by element, so both objects keep their own arrays.
    /// Self-assignment returns at once. Returns this so calls can be chained.
    /// </summary>
    public DVDIParams op_Assign(DVDIParams b)
    {
        if (b == this)
        {
            return this;
        }
        // First copy standard values from base
        base.op_Assign(b);
        m_selectedChannel = b.m_selectedChannel;
        // now copy our special values
        for (int ch = 0; ch < 2; ++ch)
        {
            this.startQuadrant[ch] = b.startQuadrant[ch];
            this.endQuadrant[ch] = b.endQuadrant[ch];
            this.stepsPerQuadrant[ch] = b.stepsPerQuadrant[ch];
            this.rampToStart[ch] = b.rampToStart[ch];
            this.settlingTime[ch] = b.settlingTime[ch];
        }
        return this;
    }

    /// <summary>
    /// Make a copy of this instance's params.
    /// </summary>
    public override CommandParamsBase Clone()
    {
        MeasureParamsBase clone = new DVDIParams(this);
        clone.op_Assign(this);
        return clone;
    }

    /// <summary>
    /// Get the mnemonic string for the seq command.
    /// </summary>
    public override String GetMnemonic()
    {
        return "ETODVDI";
    }

    /// <summary>
    /// get the string that will be built into the measure command submenu
    /// </summary>
    public override String GetToolbarString()
    {
        return "ETO dVdI";
    }

    /// <summary>
    /// Run the measure as a sequence command. Called by the ISeqCommand interface. This method will be
    /// called for every occurance of the command mnemonic in a sequence, meaning that this method will
    /// be called many times for the same command in a single sequence execution.
    /// </summary>
    /// <param name="params">String of params to this command</param>
    public override int RunSeqCommand(String @params)
    {
        // Nonzero from the parser means go ahead. A string that does not split into exactly three
        // parts changes nothing and still returns 1, so the previous values run.
        int retcode = ParseCommandString(@params);
        if (retcode != 0)
        {
            // Parameters are loaded into the command before it runs, in both run paths.
            LoadParams();
            retcode = command.RunSeqCommand();
        }

        return retcode;
    }

    /// <summary>
    /// Run the measure as a "stand alone" measure
    /// </summary>
    public override int RunMeasure()
    {
        // Stays 1 when a sequence or measure is already running and nothing is started.
        int retCode = 1;
        // Only allowed to run if there is not already a sequence or measure command running
        if (CheckSequenceMeasureRunning() == false)
        {
            LoadParams();
            retCode = command.RunMeasure();
        }
        return retCode;
    }

    /// <summary>
    /// This method is called by the ISeqCommand interface to terminate the currently running DVDI
    /// measure. For DVDI we only flag that the measure is to be stopped. The individual elements (getdata etc.)
    /// are responsibly for monitoring for the flag and terminating when they see it set.
    /// </summary>
    public override void StopMeasure()
    {
        command.StopMeasure();
    }

    /// <summary>
    /// disallow command termination while in sequence
    /// </summary>
    public override int AbortMeasure(int queryAbort)
    {
        return command.AbortMeasure(queryAbort);
    }

    /// <summary>
    /// String that will be saved in the archive
    /// </summary>
    public override String GetFileString()
    {
        //EXAMPLE: ETODVDI 'c:\temp\test.mea' 1 3.00 0.000 5 0.100 0 1 500 50 0 2 10  100 25.000 2 4 10 1
        String cmd = "ETODVDI '" + mapfilePath + "' " + String.Format("{0:D}", datafileMask);
        // Only the selected channel is written. The order must match the tokens read in
        // ParseCommandString: mask, channel, amp, freq, range, avgTime, autoRange, preampConfig,
        // pgaGain, moduleGain, rampToStart, settlingTime, dcAmplitude, startQuadrant, endQuadrant,
        // stepsPerQuadrant, m_wireSetup. Booleans are written as 1 or 0. The path sits between
        // single quotes and the parser needs exactly three parts, so a path holding a single quote
        // will not read back.
        int ch = m_selectedChannel;
        // ac dc freq
        cmd += String.Format(" {0:D} {1:G} {2:G} {3:D} {4:G} {5:D} {6:D} {7:D} {8:D} {9:D} {10:D} {11:G} {12:D} {13:D} {14:D} {15:D}",
                ch, amp[ch], freq[ch], range[ch], avgTime[ch], autoRange[ch] ? 1 : 0,
                preampConfig[ch], pgaGain[ch], moduleGain[ch], rampToStart[ch] ? 1 : 0,
                settlingTime[ch], dcAmplitude[ch], startQuadrant[ch], endQuadrant[ch],
                stepsPerQuadrant[ch], m_wireSetup[ch]);
        return cmd;
    }

    /// <summary>
    /// string that will be shown in the sequence edit dlg
    /// </summary>
    public override String GetEditorString()
    {
        // Example: channel 0, amp 2, dcAmplitude 50, freq 1000, avgTime 0.1, 10 steps and wire
        // setup 0 give "ETO dV/dI Measure Ch. 1 2mA AC, 50mA DC at 1000.00Hz for 0.1sec 10ppq".
        String cstr = "ETO dV/dI Measure";
        int ch = m_selectedChannel;
        String volt;
        // A wire setup of 0 labels both amplitudes in mA, any other value in V.
        if (m_wireSetup[ch] == 0)
            volt = "mA";
        else
            volt = "V";
        // Program is 0 based, GUI is 1 based
        // For dV/dI measurements, make sure that the measure will run on correct number of steps
        cstr += String.Format(" Ch. {0:D} {1:G}{6:G} AC, {2:G}{6:G} DC at {3:F}Hz for {4:G}sec {5:D}ppq",
            ch + 1, amp[ch], dcAmplitude[ch], freq[ch], avgTime[ch], stepsPerQuadrant[ch], volt);
        return cstr;
    }

    /// <summary>
    /// Parses the passed command string and loads it into the params object. Params might not be
    /// in units that the hardware can generate - that's why GetAppliedParams() needs to be called.
    /// The hardware itself does not have a concept of units other than raw values. The values must therefor
    /// not be shifted to units that the hardware can generate at this point, otherwise GetAppliedParams() cannot
    /// report the shift.
    /// </summary>
    /// <param name="cmd">Command string to parse and load</param>
    public override int ParseCommandString(String cmd)
    {
        //ETODVDI 'foo\bar\tone.mea' 1 1 0.100 5 10 10 0 0 100 5.00 0.000 1 9 10 1
        String[] ss;
        // Single quotes take precedence; the string is split on double quotes only when it holds
        // no single quote at all.
        if (cmd.Contains("'"))
            ss = cmd.Split(new char[] { '\'' });
        else
            ss = cmd.Split(new char[] { '\"' });
        // The three parts are the mnemonic, the path and the numbers; any other count leaves every
        // value as it was.
        if (ss.Length == 3)
        {
            mapfilePath = ss[1];
            // Tokens are split on single spaces, so a doubled space yields an empty token and
            // Convert throws FormatException; fewer than 17 tokens throws
            // IndexOutOfRangeException.
            String[] ns = ss[2].Trim().Split(new char[] { ' ' });
            datafileMask = System.Convert.ToInt32(ns[0].Trim());
            // ch selects the entry of every per-channel array below, so it must be 0 or 1.
            int ch = Convert.ToInt32(ns[1].Trim());
            ChannelSelect = ch;
            amp[ch] = (float)System.Convert.ToDouble(ns[2].Trim());
            freq[ch] = (float)System.Convert.ToDouble(ns[3].Trim());
            range[ch] = System.Convert.ToInt32(ns[4].Trim());
            avgTime[ch] = (float)System.Convert.ToDouble(ns[5].Trim());
            // Any nonzero value turns auto range on.
            autoRange[ch] = System.Convert.ToInt32(ns[6].Trim()) != 0;
            preampConfig[ch] = System.Convert.ToInt32(ns[7].Trim());
            pgaGain[ch] = System.Convert.ToInt32(ns[8].Trim());
            moduleGain[ch] = System.Convert.ToInt32(ns[9].Trim());
            // Any nonzero value counts as true, as for auto range.
            rampToStart[ch] = System.Convert.ToInt32(ns[10].Trim()) != 0;
            settlingTime[ch] = System.Convert.ToInt32(ns[11].Trim());
            dcAmplitude[ch] = (float)System.Convert.ToDouble(ns[12].Trim());
            startQuadrant[ch] = System.Convert.ToInt32(ns[13].Trim());
            endQuadrant[ch] = System.Convert.ToInt32(ns[14].Trim());
            stepsPerQuadrant[ch] = System.Convert.ToInt32(ns[15].Trim());
            // Wire setup goes through its setter rather than straight into the array.
            set_WireSetup(ch, System.Convert.ToInt32(ns[16].Trim()));
        }
        return 1;
    }
    #endregion

    #region Properties

    /// <summary>
    /// quadrant start
    /// </summary>
    public int get_QuadrantStart(int ch)
    {
        return this.startQuadrant[ch];
    }

    /// <summary>
    /// quadrant start
    /// </summary>
    public void set_QuadrantStart(int ch, int quad)
    {
        this.startQuadrant[ch] = quad;
    }

    /// <summary>
    /// Quadrant start
    /// </summary>
    public int QuadrantStartCh1
    {
        get
        {
            return this.startQuadrant[0];
        }
        set
        {
            this.startQuadrant[0] = value;
        }
    }
    /// <summary>
    /// Quadrant start
    /// </summary>
    public int QuadrantStartCh2
    {
        get
        {
            return this.startQuadrant[1];
        }
        set
        {
            this.startQuadrant[1] = value;
        }
    }

    /// <summary>
    /// quadrant end
    /// </summary>
    public int get_QuadrantEnd(int ch)
    {
        return this.endQuadrant[ch];
    }

    /// <summary>
    /// quadrant end
    /// </summary>
    public void set_QuadrantEnd(int ch, int quad)
    {
        this.endQuadrant[ch] = quad;
    }

    /// <summary>
    /// Quadrant end
    /// </summary>
    public int QuadrantEndCh1
    {
        get
        {
            return this.endQuadrant[0];
        }
        set
        {
            this.endQuadrant[0] = value;
        }
    }
    /// <summary>
    /// Quadrant end
    /// </summary>
    public int QuadrantEndCh2
    {
        get
        {
            return this.endQuadrant[1];
        }
        set
        {
            this.endQuadrant[1] = value;
        }
    }


    /// <summary>
    /// Steps per quadrant
    /// </summary>
    public int get_StepsPerQuadrant(int ch)
    {
        return this.stepsPerQuadrant[ch];
    }
    /// <summary>
    /// Steps per quadrant
    /// </summary>
    public void set_StepsPerQuadrant(int ch, int steps)
    {
        this.stepsPerQuadrant[ch] = steps;
    }

    /// <summary>
    /// Steps per quadrant
    /// </summary>
    public int StepsPerQuadrantCh1
    {
        get
        {
            return this.stepsPerQuadrant[0];
        }
        set
        {
            this.stepsPerQuadrant[0] = value;
        }
    }
    /// <summary>
    /// Steps per quadrant
    /// </summary>
    public int StepsPerQuadrantCh2
    {
        get
        {
            return this.stepsPerQuadrant[1];
        }
        set
        {
            this.stepsPerQuadrant[1] = value;
        }
    }


    /// <summary>
    /// Ramp to start
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public bool get_RampToStart(int ch)
    {
        return this.rampToStart[ch];
    }
    /// <summary>
    /// Ramp to start
    /// </summary>
    public void set_RampToStart(int ch, [MarshalAs(UnmanagedType.U1)] bool val)
    {
        this.rampToStart[ch] = val;
    }

    /// <summary>
    /// Ramp to start
    /// </summary>
    public bool RampToStartCh1
    {
        // MarshalAs U1 makes the bool cross into unmanaged code as a single byte.
        [return: MarshalAs(UnmanagedType.U1)]
        get
        {
            return this.rampToStart[0];
        }
        [param: MarshalAs(UnmanagedType.U1)]
        set
        {
            this.rampToStart[0] = value;
        }
    }
    public bool RampToStartCh2
    {
        [return: MarshalAs(UnmanagedType.U1)]
        get
        {
            return this.rampToStart[1];
        }
        [param: MarshalAs(UnmanagedType.U1)]
        set
        {
            this.rampToStart[1] = value;
        }
    }


    /// <summary>
    /// settling time in ms
    /// </summary>
    public int SettlingTimeCh1
    {
        get
        {
            return this.settlingTime[0];
        }
        set
        {
            this.settlingTime[0] = value;
        }
    }
    /// <summary>
    /// settling time in ms
    /// </summary>
    public int SettlingTimeCh2
    {
        get
        {
            return this.settlingTime[1];
        }
        set
        {
            this.settlingTime[1] = value;
        }
    }
    /// <summary>
    /// settling time in ms
    /// </summary>
    [IndexerName("SettlingTime")]
    public int this[int ch]
    {
        // IndexerName only renames the indexer for other languages; C# callers still write p[ch],
        // with ch 0 or 1.
        get
        {
            return this.settlingTime[ch];
        }
        set
        {
            this.settlingTime[ch] = value;
        }
    }

    /// <summary>
    /// current quadrant
    /// </summary>
    public int CurrentQuadrant
    {
        // A single value shared by both channels, and not part of the copies or the file string.
        get
        {
            return this.currentQuadrant;
        }
        set
        {
            this.currentQuadrant = value;
        }
    }

    /// <summary>
    /// float value for arc sweep
    /// </summary>
    public float QuadrantOffset
    {
        get
        {
            return this.fractionalOffset;
        }
        set
        {
            this.fractionalOffset = value;
        }
    }
    #endregion
}
