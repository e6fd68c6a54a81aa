using System;

/// <summary>
/// Module readings that ACT_HW answers over CAN, and its caches of the module's data.
/// </summary>
internal partial class ACT_HW
{
    public override unsafe bool GetADCPeakCurrent(int channel, float* current)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetADCSamplePeakCurrent(int channel, float* current)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetActualGain(int channel, float* gain)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetInPhaseCurrent(int channel, float* current)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetQuadratureCurrent(int channel, float* current)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetAutorangeEnable(int channel, bool* enable)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetCurrentDriveCompliance(int channel, bool* compliance)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetCurrentDriveEnabled(int channel, bool* enabled)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetCurrentDriveHiZEnabled(int channel, bool* enabled)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetDriveCompliance(int channel, bool* compliance)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetDriveComplianceActive(int channel, bool* complianceActive)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetLowZCorrectionEnabled(int channel, bool* enabled)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetVoltageCompliance(int channel, bool* compliance)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetDriveComplianceType(int channel, int* compType)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetModuleGain(int channel, int* gainLevel)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetPGAGain(int channel, int* gainLevel)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetSelectedPreamp(int channel, int* config)
    {
        throw new NotImplementedException();
    }

    public override unsafe bool GetTotalGain(int channel, int* gainLevel)
    {
        throw new NotImplementedException();
    }

    private void CheckNonPDO()
    {
        throw new NotImplementedException();
    }

    private void LoadDataCache(int channel)
    {
        throw new NotImplementedException();
    }

    private void LoadWaveformCache(int channel)
    {
        throw new NotImplementedException();
    }

    private void LoadCoreData()
    {
        throw new NotImplementedException();
    }
}
