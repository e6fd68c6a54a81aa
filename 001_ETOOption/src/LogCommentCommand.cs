/*
 * Runs the datafile-comment sequence step. With the measurement flag raised, it passes the loaded
 * comment to the application logger as a one-item list, then clears the flag and turns holdoff
 * off. LoadParams must supply a LogCommentParams first, and RunMeasure does nothing and returns 0.
 */
using ElectricalTransport;
using System.Collections.Generic;

internal class LogCommentCommand : CommandBase
{
    private LogCommentParams commentParams;

    public override int RunSeqCommand()
    {
        MeasurementHandler.Instance.MeasureRunning = true;
        List<string> list = new List<string>();
        list.Add(this.commentParams.LogComment);
        ETOOption.ACTApplication.Instance().logger.AddDataList(list);
        MeasurementHandler.Instance.MeasureRunning = false;
        ETOOption.ACTApplication.Instance().pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
        return 1;
    }

    public override int RunMeasure()
    {
        return 0;
    }

    public override void StopMeasure()
    {
    }

    public override int AbortMeasure(int queryAbort)
    {
        return 0;
    }

    public override void LoadParams(CommandParamsBase commandParams)
    {
        this.commentParams = (commandParams as LogCommentParams);
        base.LoadParams(commandParams);
    }
}
