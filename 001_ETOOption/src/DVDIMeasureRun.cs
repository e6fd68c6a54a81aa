using System.Threading;
using ElectricalTransport;

/// <summary>
/// The dV/dI measure's run control. The sweep steps the DC offset through the quadrants from
/// QuadrantStart to QuadrantEnd, StepsPerQuadrant points each, taking one reading per point:
/// quadrant 0 ramps from 0 to +DCAmplitude, 1 back to 0, 2 to -DCAmplitude and 3 back to 0.
/// </summary>
partial class DVDIMeasure
{
    /// <summary>
    /// Flags the running sweep to end at its next reading. When no sweep runs (the queued request
    /// was cleared), a sequence step's holdoff is released at once.
    /// </summary>
    public override int AbortMeasure(int queryAbort)
    {
        raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Requesting dV/dI Measure Abort--");
        abortDVDIMeasure = true;
        if (!measuring[0] && !measuring[1] && isSequenceCommand)
        {
            isSequenceCommand = false;
            measureStopped = true;
            MeasurementHandler.Instance.ResetMeasureRequest();
            app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
        }
        return 1;
    }

    /// <summary>
    /// Each reading while the module autoranges at the full DC offset: once the range has
    /// settled the sweep starts from its first point, otherwise the next reading is requested.
    /// </summary>
    public void AutorangeReadyCallback(uint channel)
    {
        int ch = dvdiParams.ChannelSelect;
        if (!measuring[ch])
        {
            // Left subscribed by a run that was stopped while it autoranged.
            actHW.OnTypedReady -= AutorangeReadyCallback;
            return;
        }
        if (channel != ch || !TakeRequestedReading())
        {
            return;
        }
        if (!abortDVDIMeasure && !AutorangeSettled(ch, ref hasRangedUp, ref hasRangedDown))
        {
            RequestAutorange();
            return;
        }
        actHW.OnTypedReady -= AutorangeReadyCallback;
        autorangeComplete[ch] = true;
        measuring[ch] = false;
        MeasurementHandler.Instance.EnqueueMeasureRequest(delegate
        {
            dvdiParams.CurrentQuadrant = currentQuadrant;
            SetSweepOffset(ch);
            StartMeasure(ch);
        });
    }

    /// <summary>
    /// A reading of the sweep: the next point's offset is set and its reading requested after the
    /// settling time; after the last point (or an abort) the run ends once twice the averaging
    /// time has passed.
    /// </summary>
    public void MeasureReadyCallback(uint channel)
    {
        int ch = dvdiParams.ChannelSelect;
        if (channel != ch || !measuring[ch] || !TakeRequestedReading())
        {
            return;
        }
        timedOutOnce = false;
        measureNumber[ch]++;
        if (abortDVDIMeasure || currentQuadrant >= dvdiParams.get_QuadrantEnd(ch))
        {
            abortDVDIMeasure = false;
            MeasureStatus = MeasureStatusType.Complete;
            waitMode = WaitMode.AfterTakeData;
        }
        else
        {
            if (++rampIncrement >= dvdiParams.get_StepsPerQuadrant(ch))
            {
                rampIncrement = 0;
                currentQuadrant++;
            }
            dvdiParams.CurrentQuadrant = currentQuadrant;
            SetSweepOffset(ch);
            waitMode = WaitMode.BeforeTakeData;
        }
        SignalWait();
    }

    /// <summary>
    /// Queued by StopMeasure: ends the run as after its last point and releases the console.
    /// </summary>
    public void StopMeasureRequest()
    {
        actHW.OnTypedReady -= AutorangeReadyCallback;
        abortDVDIMeasure = false;
        EndMeasure();
        app.actConsoleDlg.CurrentMeasureParams = null;
        app.actConsoleDlg.RemoveGrabberCallback();
    }

    /// <summary>
    /// True for the reading that answers the pending request, whose timeout is then cancelled;
    /// readings that come while no request is pending are not taken.
    /// </summary>
    private bool TakeRequestedReading()
    {
        AutoResetEvent requested = Interlocked.Exchange(ref signalTimeoutThreadEvent, null);
        if (requested == null)
        {
            return false;
        }
        requested.Set();
        return true;
    }

    /// <summary>
    /// Sets the DC offset of the present point, for the sweep and for RequestMeasure's ramp to
    /// the start quadrant.
    /// </summary>
    private void SetSweepOffset(int ch)
    {
        int steps = dvdiParams.get_StepsPerQuadrant(ch);
        float fraction = steps > 0 ? (float)rampIncrement / steps : 0f;
        // Even quadrants ramp outward from zero and odd quadrants ramp back toward zero.
        // In quadrant 1, step 1 of 4 gives 1 - 0.25 = 0.75.
        if (currentQuadrant % 2 != 0)
        {
            fraction = 1.0f - fraction;
        }
        // Quadrants 0 and 1 (mod 4) drive positive, quadrants 2 and 3 negative, matching the
        // fixed offsets chosen in SetMeasureParameters.
        int sign = (currentQuadrant % 4 <= 1) ? 1 : -1;
        dvdiParams.QuadrantOffset = fraction;
        actHW.SetDCCurrentSetpoint(ch, sign * fraction * dvdiParams.get_DCAmplitude(ch));
    }
}
