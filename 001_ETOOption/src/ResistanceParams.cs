/*
 * Holds the settings for a two-channel resistance measurement command and converts them to and
 * from a sequence text line that starts with "ETOR", and to a readable summary for the sequence
 * editor. A line is read by ParseCommandString, which fills the per-channel arrays. LoadParams
 * then pushes the values to the command object, and only after that does the command run, so
 * RunSeqCommand and RunMeasure both keep that order. GetFileString writes the line back in the
 * layout ParseCommandString reads. The RunMode1, RunMode2 and HoldParams properties raise change
 * notifications so bound controls stay current.
 */
using ElectricalTransport;
using System;

/// <summary>
/// Resistance Measurement Parameters
/// </summary>
public class ResistanceParams : MeasureParamsBase
{
    /// <summary>
    /// Per-channel run mode codes. RM_HOLD_EXCITATION (6) exists only in the file format: parsing
    /// turns it into RM_MEASURE with holdParams set, and GetFileString writes it back for measuring
    /// channels while holdParams is true.
    /// </summary>
    internal const int RM_NOT_RUNNING = 0;
    internal const int RM_START_EXCITATION = 1;
    internal const int RM_MEASURE_CONT = 2;
    internal const int RM_MEASURE = 3;
    internal const int RM_WAIT_EXCITATION = 4;
    internal const int RM_STOP_EXCITATION = 5;
    private const int RM_HOLD_EXCITATION = 6;

    private const int PGA_GAIN_1 = 0;
    private const int PGA_GAIN_10 = 1;
    private const int PGA_GAIN_100 = 2;

    private const int MODULE_GAIN_2x = 1;

    private const int PREAMP_FIFTYFIFTY = 3;

    private const int WIRESETUP_AS_CURRENT = 0;
    private const int WIRESETUP_AS_VOLTAGE = 1;

    /// <summary>
    /// Run Mode
    /// </summary>
    public sbyte[] runMode = new sbyte[2];

    /// <summary>
    /// Hold measure parameters
    /// </summary>
    public bool holdParams;

    /// <summary>
    /// For each channel, excitation stays after measurement is complete
    /// </summary>
    public bool[] excitationPersistant = new bool[2];


    /// <summary>
    /// Copy Constructor
    /// </summary>
    public ResistanceParams(ResistanceParams rOther)
    {
        // Copies only holdParams, the run modes and the measure counts; command,
        // excitationPersistant and the other settings are not set here.
        holdParams = rOther.holdParams;

        for (int i = 0; i < 2; ++i)
        {
            runMode[i] = rOther.runMode[i];
            measureCount[i] = rOther.measureCount[i];
        }
    }

    /// <summary>
    /// Constructor
    /// </summary>
    public ResistanceParams(CommandBase pCmd)
    {
        // Sets the defaults for a new command on both channels: one measurement per run,
        // auto-ranging on, run mode RM_NOT_RUNNING, and persistent excitation off.
        command = pCmd;

        excitationPersistant[0] = excitationPersistant[1] = false;
        measureCount[0] = measureCount[1] = 1;

        autoRange[0] = autoRange[1] = true;

        for (int i = 0; i < 2; ++i)
        {
            runMode[i] = 0;

            // The default frequency is the first permitted frequency the hardware reports for that
            // channel; if the list is empty, freq[i] keeps whatever value it already had.
            float[] f = actHW.get_PermittedResistanceFrequencies(i);
            if (f.Length > 0)
            {
                freq[i] = f[0];
            }
        }
    }

    /// <summary>
    /// Assignment operator
    /// </summary>
    new public ResistanceParams op_Assign(ResistanceParams rOther)
    {
        // Skips self-assignment and returns this, so calls can be chained as with the copy
        // constructor's fields.
        if (rOther != this)
        {
            holdParams = rOther.holdParams;

            for (int i = 0; i < 2; ++i)
            {
                runMode[i] = rOther.runMode[i];
                measureCount[i] = rOther.measureCount[i];
            }
        }
        return this;
    }

    /// <summary>
    /// Clone this object
    /// </summary>
    public override CommandParamsBase Clone()
    {
        MeasureParamsBase newParams = new ResistanceParams(this);
        // newParams is typed as MeasureParamsBase and this class's op_Assign is declared with new,
        // so this call binds to the base class's op_Assign, not the one above.
        newParams.op_Assign(this);

        return newParams;
    }

    /// <summary>
    /// Get text string in file sequence format
    /// </summary>
    public override string GetMnemonic()
    {
        return "ETOR";
    }

    /// <summary>
    /// Get text for the toolbar button
    /// </summary>
    public override string GetToolbarString()
    {
        return "ETO Resistance";
    }

    /// <summary>
    /// Is this a command with a lot of parameters and a separate dialog
    /// </summary>
    public bool IsAdvancedMeasure()
    {
        // Example: channel 1 in RM_MEASURE with measureCount 1 and no hold gives false; the same
        // channel with measureCount 3 gives true, as does any start or stop excitation on either
        // channel.
        if (holdParams ||
            runMode[0] == RM_START_EXCITATION || runMode[1] == RM_START_EXCITATION ||
            runMode[0] == RM_STOP_EXCITATION || runMode[1] == RM_STOP_EXCITATION ||
            (runMode[0] == RM_MEASURE && measureCount[0] > 1) ||
            (runMode[1] == RM_MEASURE && measureCount[1] > 1))
            return true;

        return false;
    }

    /// <summary>
    /// Run a sequence command
    /// </summary>
    public override int RunSeqCommand(string @params)
    {
        // A nonzero parse result is returned without running. LoadParams must come before the
        // command runs so the command sees the values just parsed.
        int rc = ParseCommandString(@params);
        if (rc == 0)
        {
            LoadParams();
            rc = command.RunSeqCommand();
        }

        return rc;
    }

    public override int RunMeasure()
    {
        int rc = 1;

        // When the sequence-measurement check returns true, nothing is loaded or run and 1 is
        // returned.
        if (!CheckSequenceMeasureRunning())
        {
            LoadParams();
            rc = command.RunMeasure();
        }
        return rc;
    }

    public override void StopMeasure()
    {
    }

    public override int AbortMeasure(int queryAbort)
    {
        return command.AbortMeasure(queryAbort);
    }

    /// <summary>
    /// prepare params to be written in file
    /// </summary>
    public override string GetFileString()
    {
        string cmd = $"ETOR '{mapfilePath}' {datafileMask}";

        for (int i = 0; i < 2; ++i)
        {
            int saveRunMode = runMode[i];
            if (holdParams && saveRunMode == RM_MEASURE)
            {
                saveRunMode = RM_HOLD_EXCITATION;
            }
            cmd += $" {saveRunMode}";

            bool isMeasuring;
            switch (saveRunMode)
            {
                default:
                    isMeasuring = false;
                    break;

                case RM_MEASURE:
                case RM_HOLD_EXCITATION:
                    isMeasuring = true;
                    break;
            }

            if (isMeasuring)
            {
                cmd += $" {measureCount[i]}";
            }

            // Modes RM_NOT_RUNNING, RM_WAIT_EXCITATION and RM_STOP_EXCITATION write only the mode
            // number. This matches ParseCommandString, which reads nothing more for them.
            if (isMeasuring || saveRunMode == RM_START_EXCITATION || saveRunMode == RM_MEASURE_CONT)
            {
                // The average time is written with at least two and at most eight decimals, so 1
                // becomes "1.00" and 0.125 becomes "0.125".
                cmd += $" {range[i]} {amp[i]} {freq[i]} {avgTime[i]:0.00######} {(autoRange[i] ? 1 : 0)} {preampConfig[i]} {pgaGain[i]} {moduleGain[i]} {m_wireSetup[i]}";
            }
        }

        return cmd;
    }

    public override string GetEditorString()
    {
        int gain;
        string sVoltage;
        string range;
        string unit = "ETO Resistance";
        bool comma = false;

        // Builds a line such as "ETO Resistance Ch. 1: Meas. 5 times (hold excitation) ..., Ch. 2:
        // Stop Excitation". Channels with RM_NOT_RUNNING are left out, and the comma is added only
        // before the second active channel.
        for (int i = 0; i < 2; ++i)
        {
            if (runMode[i] != RM_NOT_RUNNING)
            {
                if (comma)
                {
                    unit += ",";
                }

                unit += $" Ch. {i + 1}:";

                switch (runMode[i])
                {
                    default:
                        break;

                    case RM_START_EXCITATION:
                        unit += " Start Excit.";
                        break;

                    case RM_MEASURE_CONT:
                        unit += " Meas. Cont.";
                        break;

                    case RM_MEASURE:
                        unit += $" Meas. {measureCount[i]} times";
                        if (holdParams)
                        {
                            unit += " (hold excitation)";
                        }
                        break;

                    // Mode RM_WAIT_EXCITATION is shown as "Stop Measure".
                    case RM_WAIT_EXCITATION:
                        unit += " Stop Measure";
                        break;

                    case RM_STOP_EXCITATION:
                        unit += " Stop Excitation";
                        break;
                }

                if (runMode[i] == RM_START_EXCITATION ||
                    runMode[i] == RM_MEASURE ||
                    runMode[i] == RM_MEASURE_CONT ||
                    runMode[i] == RM_HOLD_EXCITATION)
                {
                    gain = 0;

                    switch (pgaGain[i])
                    {
                        case PGA_GAIN_1:
                            gain = 1;
                            break;

                        case PGA_GAIN_10:
                            gain = 10;
                            break;

                        case PGA_GAIN_100:
                            gain = 100;
                            break;
                    }

                    if (moduleGain[i] == MODULE_GAIN_2x)
                    {
                        gain *= 3;
                    }

                    if (preampConfig[i] == PREAMP_FIFTYFIFTY)
                    {
                        gain *= 300;
                    }

                    // The unit shown after the amplitude depends on the wire setup: "mA" when the
                    // channel is set up as current, "V" for any other setup.
                    if (m_wireSetup[i] == WIRESETUP_AS_CURRENT)
                    {
                        sVoltage = "mA";
                        switch (gain)
                        {
                            case 1:
                                range = "4V";
                                break;

                            case 3:
                                range = "1.33V";
                                break;

                            case 10:
                                range = "400mV";
                                break;

                            case 30:
                                range = "133mV";
                                break;

                            case 100:
                                range = "40mV";
                                break;

                            case 300:
                                range = "13.3mV";
                                break;

                            case 900:
                                range = "4.4mV";
                                break;

                            case 3000:
                                range = "1.3mV";
                                break;

                            case 9000:
                                range = "444uV";
                                break;

                            case 30000:
                                range = "133uV";
                                break;

                            case 90000:
                                range = "44uV";
                                break;

                            default:
                                range = "invalid";
                                break;
                        }

                    }
                    else
                    {
                        sVoltage = "V";
                        switch (gain)
                        {
                            case 30:
                                range = "13.3nA";
                                break;

                            case 1:
                                range = "400nA";
                                break;

                            case 3:
                                range = "133nA";
                                break;

                            case 10:
                                range = "40nA";
                                break;

                            case 100:
                                range = "4nA";
                                break;

                            case 300:
                                range = "1.3nA";
                                break;

                            default:
                                range = "invalid";
                                break;
                        }

                    }
                    float ampf = amp[i];
                    float freqf = freq[i];
                    float avgf = avgTime[i];
                    // With amp 0.5, freq 20 and avgTime 1, this appends " 0.5mA 20Hz for 1sec" for
                    // a current setup.
                    unit += $" {ampf:G}{sVoltage} {freqf:G}Hz for {avgf:G}sec";
                }
                comma = true;
            }
        }

        return unit;
    }

    public override int ParseCommandString(String cmd)
    {
        int i, cntItems, n, j, v;
        string[] items;
        int itemCtr;
        String[] channels;

        // The map file path is quoted with single quotes if the line contains any, otherwise with
        // double quotes.
        if (cmd.Contains("'"))
        {
            char[] splitter = { '\'' };
            channels = cmd.Split(splitter);
        }
        else
        {
            char[] splitter = { '"' };
            channels = cmd.Split(splitter);
        }

        // Only one quoted path gives exactly three pieces. A line with no quotes, or with a quote
        // character inside the path, gives another count and returns 1.
        if (3 == channels.Length)
        {
            mapfilePath = channels[1];

            char[] splitter = { ' ' };
            // The text after the path is split on single spaces. Item 0 is the data file mask; the
            // channel fields start at item 1.
            items = channels[2].Trim().Split(splitter);
            cntItems = items.GetLength(0);

            datafileMask = Convert.ToInt32(items[0]);

            itemCtr = 1;
            // holdParams is cleared first, so only a 6 in this line turns it on.
            holdParams = false;
            // j starts 9 ahead of itemCtr and both advance together, so j > cntItems means the
            // nine settings do not all follow. n is the other channel's index: 1 while parsing
            // channel 0, then 0.
            for (i = 0, j = 10, n = 1; i < 2; ++i, --n)
            {
                // Running out of items returns 0, not 1. Fields already parsed keep their new
                // values, later fields keep their previous values, and RunSeqCommand still loads
                // and runs.
                if (itemCtr >= cntItems)
                {
                    return 0; // not enough items in command
                }

                string sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                v = Convert.ToInt32(sItem.Trim());
                // A 6 on either channel sets the single shared holdParams flag and is stored as
                // RM_MEASURE.
                if (v == RM_HOLD_EXCITATION)
                {
                    runMode[i] = RM_MEASURE;
                    holdParams = true;
                }
                else
                {
                    runMode[i] = (sbyte)v;
                }

                switch (runMode[i])
                {
                    default:
                        // Any mode other than RM_MEASURE, RM_START_EXCITATION or RM_MEASURE_CONT
                        // goes straight to the next channel without reading settings.
                        continue;

                    case RM_MEASURE:
                        if (itemCtr >= cntItems)
                        {
                            return 0; // not enough items in command
                        }

                        sItem = items[itemCtr];
                        ++itemCtr;
                        ++j;
                        measureCount[i] = Convert.ToInt32(sItem.Trim());
                        break;

                    case RM_START_EXCITATION:
                    case RM_MEASURE_CONT:
                        break;
                }

                if (j > cntItems)
                {
                    return 0; // not enough items in command
                }

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                range[i] = Convert.ToInt32(sItem.Trim());

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                amp[i] = Convert.ToSingle(sItem.Trim());

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                freq[i] = Convert.ToSingle(sItem.Trim());

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                avgTime[i] = Convert.ToSingle(sItem.Trim());

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                autoRange[i] = (Convert.ToInt32(sItem.Trim()) != 0) ? true : false;

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                preampConfig[i] = Convert.ToInt32(sItem.Trim());

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                pgaGain[i] = (Convert.ToInt32(sItem.Trim()));

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                moduleGain[i] = (Convert.ToInt32(sItem.Trim()));

                sItem = items[itemCtr];
                ++itemCtr;
                ++j;
                // When this channel ends up with the voltage wire setup, the other channel is set
                // to 0, the current setup. If channel 2 is voltage, channel 1's parsed value is
                // overwritten on the second pass.
                set_WireSetup(i, Convert.ToInt32(sItem.Trim()));
                if (m_wireSetup[i] == WIRESETUP_AS_VOLTAGE)
                {
                    set_WireSetup(n, 0);
                }
            }

            return 0; // OK
        }

        return 1; // command parse error
    }

    /// <summary>
    /// Indexer to access runMode by index.
    /// </summary>
    /// <param name="idx">channel index</param>
    [System.Runtime.CompilerServices.IndexerName("RunMode")]
    public int this[int idx]
    {
        // Index 0 is channel 1. Unlike RunMode1 and RunMode2, this indexer raises no change
        // notification.
        get
        {
            return runMode[idx];
        }
        set
        {
            runMode[idx] = (sbyte)value;
        }
    }

    public int RunMode1
    {
        get
        {
            return runMode[0];
        }
        set
        {
            runMode[0] = (sbyte)value;
            // Raising the notification lets controls bound to this property refresh when it
            // changes.
            OnPropertyChanged("RunMode1");
        }
    }

    public int RunMode2
    {
        get
        {
            return runMode[1];
        }
        set
        {
            runMode[1] = (sbyte)value;
            OnPropertyChanged("RunMode2");
        }
    }

    public bool HoldParams
    {
        get
        {
            return holdParams;
        }
        set
        {
            // Raises a notification so bound controls see the new hold setting. GetFileString and
            // GetEditorString read the field directly.
            holdParams = value;
            OnPropertyChanged("HoldParams");
        }
    }
};
