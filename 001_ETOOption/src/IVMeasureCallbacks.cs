using System;

internal partial class IVMeasure
{
    public void AutorangeReadyCallback(uint channel)
    {
        throw new NotImplementedException();
    }
}
