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
    /// Reads the module's present settings into the measure parameters while a measure runs.
    /// </summary>
    public void ReadACTItems()
    {
        throw new NotImplementedException();
    }
}
