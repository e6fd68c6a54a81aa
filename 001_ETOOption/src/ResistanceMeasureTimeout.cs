using System;

internal partial class ResistanceMeasure
{
    /// <summary>
    /// Starts the wait that aborts the channel's measure when no data arrives in time.
    /// </summary>
    private void StartTimeout(uint channel)
    {
        throw new NotImplementedException();
    }
}
