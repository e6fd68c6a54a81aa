/*
 * Holds the settings of an IV sweep for two channels, indexed 0 and 1: waveform and sweep count
 * per channel here, plus the amplitude, frequency, range, gain and wiring arrays of
 * MeasureParamsBase. GetFileString writes the selected channel's settings as one ETOIV line, and
 * ParseCommandString reads such a line back into the channel it names. RunSeqCommand and
 * RunMeasure call LoadParams and then the owning command, while StopMeasure and AbortMeasure
 * forward straight to it.
 */
using ElectricalTransport;
using System;
using System.Runtime.CompilerServices;

internal class IVParams : MeasureParamsBase
{
    private int[] waveform;

    private int[] sweepCount;

    /// <summary>
    /// IndexerName makes the indexer appear to other .NET languages as SweepCount rather than Item;
    /// idx must be 0 or 1.
    /// </summary>
    [IndexerName("SweepCount")]
    public int this[int idx]
    {
        get
        {
            return sweepCount[idx];
        }
        set
        {
            sweepCount[idx] = value;
        }
    }

    public int WaveformCh1
    {
		get
		{
			return waveform[0];
		}
		set
		{
			waveform[0] = value;
		}
    }

    public int WaveformCh2
    {
		get
		{
			return waveform[1];
		}
		set
		{
			waveform[1] = value;
		}
    }

    public int SweepCount1
    {
		get
		{
			return sweepCount[0];
		}
		set
		{
			sweepCount[0] = value;
		}
    }

    public int SweepCount2
    {
		get
		{
			return sweepCount[1];
		}
		set
		{
			sweepCount[1] = value;
		}
    }

    public IVParams(IVParams b)
    {
        // Copies the selected channel and both channels' waveform and sweep count; the
        // MeasureParamsBase arrays such as amp and freq are not copied by this constructor or by
        // op_Assign.
        bool constructed = false;
        try
        {
            waveform = new int[2];
            sweepCount = new int[2];
            m_selectedChannel = b.m_selectedChannel;
            for (int i = 0; i < 2; i++)
            {
                waveform[i] = b.waveform[i];
                sweepCount[i] = b.sweepCount[i];
            }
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

    public IVParams(CommandBase cmd)
    {
        bool constructed = false;
        try
        {
            command = cmd;
            m_selectedChannel = 0;
            waveform = new int[2];
            sweepCount = new int[2];
            // Each channel starts with waveform 0 and one sweep; freq is set to the first
            // permitted IV frequency the hardware lists for it, and an empty list leaves freq for
            // that channel unset here.
            for (int i = 0; i < 2; i++)
            {
                waveform[i] = 0;
                sweepCount[i] = 1;
                float[] freqs = actHW.get_PermittedIVFrequencies(i);
                if (freqs.Length > 0)
                {
                    freq[i] = freqs[0];
                }
            }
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

    public int get_Waveform(int ch)
    {
        return waveform[ch];
    }

    public void set_Waveform(int ch, int wf)
    {
        waveform[ch] = wf;
    }

    [SpecialName]
    public IVParams op_Assign(IVParams b)
    {
        if ((object)b == this)
        {
            return this;
        }
        m_selectedChannel = b.m_selectedChannel;
        for (int i = 0; i < 2; i++)
        {
            waveform[i] = b.waveform[i];
            sweepCount[i] = b.sweepCount[i];
        }
        return this;
    }

    public override CommandParamsBase Clone()
    {
        MeasureParamsBase measureParamsBase = new IVParams(this);
        measureParamsBase.op_Assign(this);
        return measureParamsBase;
    }

    public override string GetMnemonic()
    {
        return "ETOIV";
    }

    public override string GetToolbarString()
    {
        return "ETO IV";
    }

    public override int RunSeqCommand(string @params)
    {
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
        int result = 1;
        // While CheckSequenceMeasureRunning returns true, nothing is started and 1 is returned.
        if (!CheckSequenceMeasureRunning())
        {
            LoadParams();
            result = command.RunMeasure();
        }
        return result;
    }

    public override void StopMeasure()
    {
        command.StopMeasure();
    }

    public override int AbortMeasure(int queryAbort)
    {
        return command.AbortMeasure(queryAbort);
    }

    public override string GetFileString()
    {
        // After the map path and mask the fields are: channel, amp, freq, range, sweeps, auto
        // range as 0/1, preamp, PGA gain, module gain, waveform, wire setup and drive feedback off
        // as 0/1, in the order ParseCommandString reads them. Only the selected channel is
        // written.
        string text = "ETOIV '" + mapfilePath + "' " + datafileMask.ToString();
        int ch = m_selectedChannel;
        return text + string.Format(" {0:D} {1:G} {2:G} {3:D} {4:D} {5:D} {6:D} {7:D} {8:D} {9:D} {10:D} {11:D}", ch, amp[ch].ToString(), freq[ch].ToString(), range[ch], sweepCount[ch].ToString(), autoRange[ch] ? 1 : 0, preampConfig[ch], pgaGain[ch], moduleGain[ch], waveform[ch], m_wireSetup[ch], disableDriveFeedback[ch] ? 1 : 0);
    }

    public override string GetEditorString()
    {
        string text = "ETO IV";
        // Channels are stored 0-based and shown 1-based, so index 0 reads Ch. 1.
        int shownChannel = m_selectedChannel + 1;
        string prefix = text + string.Format(" Ch. {0:D}:", shownChannel);
        string units;
        // Wire setup 0 labels the amplitude in mA and any other value in V, for example ETO IV Ch.
        // 1: 0.5mA 10Hz for 1sec 1-sweeps.
        if (get_WireSetup(m_selectedChannel) == 0)
        {
            units = "mA";
        }
        else
        {
            units = "V";
        }
        int ch = ChannelSelect;
        return prefix + string.Format(" {0:G}{4:G} {1:G}Hz for {2:G}sec {3:D}-sweeps", amp[ch].ToString(), freq[ch].ToString(), avgTime[ch].ToString(), sweepCount[ch], units);
    }

    public override int ParseCommandString(string cmd)
    {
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
        if (parts.Length == 3)
        {
            mapfilePath = parts[1];
            char[] separator3 = new char[1] { ' ' };
            string[] fields = parts[2].Trim().Split(separator3);
            // For ETOIV 'map.txt' 3 1 0.5 10 2 1 0 0 1 1 0 0 0 this sets mask 3 and, for channel
            // 1, amp 0.5, freq 10, range 2 and one sweep. Fields are split on single spaces, so a
            // doubled space or fewer than 13 fields throws.
            datafileMask = Convert.ToInt32(fields[0].Trim());
            int channel = Convert.ToInt32(fields[1].Trim());
            ChannelSelect = channel;
            amp[channel] = (float)Convert.ToDouble(fields[2].Trim());
            freq[channel] = (float)Convert.ToDouble(fields[3].Trim());
            range[channel] = Convert.ToInt32(fields[4].Trim());
            sweepCount[channel] = Convert.ToInt32(fields[5].Trim());
            autoRange[channel] = Convert.ToInt32(fields[6].Trim()) != 0;
            preampConfig[channel] = Convert.ToInt32(fields[7].Trim());
            pgaGain[channel] = Convert.ToInt32(fields[8].Trim());
            moduleGain[channel] = Convert.ToInt32(fields[9].Trim());
            waveform[channel] = Convert.ToInt32(fields[10].Trim());
            set_WireSetup(channel, Convert.ToInt32(fields[11].Trim()));
            disableDriveFeedback[channel] = Convert.ToInt32(fields[12].Trim()) != 0;
        }
        // 1 is returned even when the line does not split into three quoted parts; then no field
        // changes and RunSeqCommand still runs the command.
        return 1;
    }
}
