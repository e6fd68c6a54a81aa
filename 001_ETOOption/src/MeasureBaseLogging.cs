using System;

internal abstract partial class MeasureBase
{
    /// <summary>
    /// Values of MeasureStatus while a measure is set up, runs and ends.
    /// </summary>
    public static class MeasurementStatus
    {
        public const int MS_Ready = 0;
        public const int MS_Running = 1;
        public const int MS_Aborted = 2;
    }

    /// <summary>
    /// Passes a message to the event log.
    /// </summary>
    public void raise_LogMessageItem(uint severity, string message)
    {
        LogMessageItem?.Invoke(severity, message);
    }

    /// <summary>
    /// Reads the module's present range (its total gain) of each measuring channel into the
    /// measure parameters while a measure runs; the handler calls it every 100 ms.
    /// </summary>
    public unsafe void ReadACTItems()
    {
        for (int ch = 0; ch < 2; ch++)
        {
            int gain = 0;
            if (measuring[ch] && actHW.GetTotalGain(ch, &gain) && mParams[ch] != gain)
            {
                mParams[ch] = gain;
            }
        }
    }

    private int autorangeGain = -1;

    /// <summary>
    /// Follows the module's own autoranging, one reading at a time. True once the channel's range
    /// (its total gain) has settled: two readings in a row agree, the module has ranged both up
    /// and down, or it has had as many readings as there are ranges (11).
    /// </summary>
    protected unsafe bool AutorangeSettled(int ch, ref bool rangedUp, ref bool rangedDown)
    {
        int gain = 0;
        actHW.GetTotalGain(ch, &gain);
        rangedUp |= autorangeGain >= 0 && gain > autorangeGain;
        rangedDown |= autorangeGain >= 0 && gain < autorangeGain;
        bool settled = gain == autorangeGain || (rangedUp && rangedDown) || ++measureNumber[ch] > 10;
        autorangeGain = settled ? -1 : gain;
        if (settled)
        {
            measureNumber[ch] = 0;
            raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, string.Format("Ch. {0:D} autorange complete at range {1:D}.", ch + 1, gain));
        }
        return settled;
    }
}
