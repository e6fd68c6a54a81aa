using System;

/// <summary>
/// The dV/dI measure's run control.
/// </summary>
partial class DVDIMeasure
{
    public override int AbortMeasure(int queryAbort)
    {
        throw new NotImplementedException();
    }

    public void AutorangeReadyCallback(uint channel)
    {
        throw new NotImplementedException();
    }

    public void MeasureReadyCallback(uint channel)
    {
        throw new NotImplementedException();
    }

    public void StopMeasureRequest()
    {
        throw new NotImplementedException();
    }
}
