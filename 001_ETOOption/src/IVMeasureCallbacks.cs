internal partial class IVMeasure
{
    /// <summary>
    /// Each reading while the module autoranges before a sweep: once the range has settled the
    /// autorange wait ends and the sweep is started from the request queue at that range.
    /// </summary>
    public void AutorangeReadyCallback(uint channel)
    {
        int ch = ivParams.ChannelSelect;
        if (!measuring[ch])
        {
            // Left subscribed by a run that was stopped while it autoranged.
            actHW.OnTypedReady -= AutorangeReadyCallback;
            return;
        }
        if (channel != ch || !AutorangeSettled(ch, ref hasRangedUp, ref hasRangedDown))
        {
            return;
        }
        actHW.OnTypedReady -= AutorangeReadyCallback;
        signalTimeoutThreadEvent.Set();
        measuring[ch] = false;
        autorangeComplete[ch] = true;
        MeasurementHandler.Instance.EnqueueMeasureRequest(delegate { StartMeasure(ch); });
    }
}
