using System.Threading;

internal partial class ResistanceMeasure
{
    /// <summary>
    /// Starts the wait that aborts the channel's measure when no data arrives in time: 20 s plus
    /// twice the averaging time. A module without PDOs is polled instead, once the averaging time
    /// plus 500 ms has passed; MeasureReadyCallback starts the next poll.
    /// </summary>
    private void StartTimeout(uint channel)
    {
        int ch = (int)channel;
        int averagingMs = (int)(resParams.get_AveragingTime(ch) * 1000f);
        AutoResetEvent timeoutEvent = new AutoResetEvent(false);
        ResistanceTimeoutTaskInfo state = new ResistanceTimeoutTaskInfo();
        state.parent = this;
        state.channel = ch;
        state.otherInfo = "ETO Resistance Timeout task";
        if (ch == 0)
        {
            signalTimeoutThreadEventCh1 = timeoutEvent;
        }
        else
        {
            signalTimeoutThreadEventCh2 = timeoutEvent;
        }
        if (actHW.IsNonPDO())
        {
            state.handle = ThreadPool.RegisterWaitForSingleObject(timeoutEvent, PollingProcNonPDO, state, averagingMs + 500, true);
        }
        else
        {
            state.handle = ThreadPool.RegisterWaitForSingleObject(timeoutEvent, TimeoutProc, state, 20000 + 2 * averagingMs, true);
        }
    }
}
