/*
 * Runs the new-datafile sequence step. With the measurement flag raised, it creates the target
 * folder if it is missing, has the application logger start the file with its title and append
 * choice, then clears the flag and turns holdoff off. LoadParams must supply a DatafileParams
 * before RunSeqCommand runs.
 */
using ElectricalTransport;
using System.IO;

internal class DatafileCommand : CommandBase
{
    private DatafileParams dfileParams;

    public override int RunSeqCommand()
    {
        MeasurementHandler.Instance.MeasureRunning = true;
        if (!Directory.Exists(this.dfileParams.DatafilePath))
        {
            Directory.CreateDirectory(this.dfileParams.DatafilePath);
        }
        // Path and name are joined with no separator added; a path built by
        // DatafileParams.ParseCommandString already ends with a backslash.
        ETOOption.ACTApplication.Instance().logger.StartDatafileWrite(this.dfileParams.DatafilePath + this.dfileParams.DatafileName, this.dfileParams.DatafileTitle, this.dfileParams.AppendToExisting);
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
        this.dfileParams = (commandParams as DatafileParams);
        base.LoadParams(commandParams);
    }
}
