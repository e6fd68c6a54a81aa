using System;

/// <summary>
/// Module readings that ACT_HW answers over CAN, and its caches of the module's data. Channel 2's
/// objects sit 256 above channel 1's. In voltage wiring (wireMode 1) the module measures current
/// in the objects that hold the measured voltage in current wiring, as the voltage setpoints use
/// the current setpoint objects. Besides the objects of ACT_HW.cs, these are read: 0x6110 sub 4
/// drive compliance type, sub 5 drive compliance active; 0x6112 sub 3 current drive compliance;
/// 0x6120 sub 5 actual gain; 0x6160 sub 15 voltage compliance; 0x6060 sub 4 the I-V sweep's point
/// count, sub 5 a point's index (written), subs 6 and 7 its current and voltage; 0x1800 sub 1 the
/// COB-ID of transmit PDO 1.
/// </summary>
internal partial class ACT_HW
{
    public override unsafe bool GetADCPeakCurrent(int channel, float* current)
    {
        if (wireMode != 1)
            return false; // this value is not valid in this wiring mode
        return ReadChannelFloat(channel, 24928, 3, current, "GetADCPeakCurrent");
    }

    public override unsafe bool GetADCSamplePeakCurrent(int channel, float* current)
    {
        return ReadMeasuredCurrent(channel, 13, cachedAdcVoltAmp, current, "GetADCSamplePeakCurrent");
    }

    public override unsafe bool GetActualGain(int channel, float* gain)
    {
        return ReadChannelFloat(channel, 24864, 5, gain, "GetActualGain");
    }

    public override unsafe bool GetInPhaseCurrent(int channel, float* current)
    {
        return ReadMeasuredCurrent(channel, 4, cachedInPhaseVolt, current, "GetInPhaseCurrent");
    }

    public override unsafe bool GetQuadratureCurrent(int channel, float* current)
    {
        return ReadMeasuredCurrent(channel, 5, cachedQuadVolt, current, "GetQuadratureCurrent");
    }

    public override unsafe bool GetAutorangeEnable(int channel, bool* enable)
    {
        return ReadChannelFlag(channel, 24864, 4, enable, "GetAutorangeEnable");
    }

    public override unsafe bool GetCurrentDriveCompliance(int channel, bool* compliance)
    {
        return ReadChannelFlag(channel, 24850, 3, compliance, "GetCurrentDriveCompliance");
    }

    public override unsafe bool GetCurrentDriveEnabled(int channel, bool* enabled)
    {
        return ReadChannelFlag(channel, 24848, 8, enabled, "GetCurrentDriveEnabled");
    }

    public override unsafe bool GetCurrentDriveHiZEnabled(int channel, bool* enabled)
    {
        return ReadChannelFlag(channel, 24848, 9, enabled, "GetCurrentDriveHiZEnabled");
    }

    /// <summary>
    /// The compliance of the drive in use: the current drive's in current wiring, the voltage's in
    /// voltage wiring.
    /// </summary>
    public override unsafe bool GetDriveCompliance(int channel, bool* compliance)
    {
        if (wireMode == 0)
            return GetCurrentDriveCompliance(channel, compliance);
        return GetVoltageCompliance(channel, compliance);
    }

    public override unsafe bool GetDriveComplianceActive(int channel, bool* complianceActive)
    {
        return ReadChannelFlag(channel, 24848, 5, complianceActive, "GetDriveComplianceActive");
    }

    public override unsafe bool GetLowZCorrectionEnabled(int channel, bool* enabled)
    {
        return ReadChannelFlag(channel, 24850, 5, enabled, "GetLowZCorrectionEnabled");
    }

    public override unsafe bool GetVoltageCompliance(int channel, bool* compliance)
    {
        return ReadChannelFlag(channel, 24928, 15, compliance, "GetVoltageCompliance");
    }

    public override unsafe bool GetDriveComplianceType(int channel, int* compType)
    {
        return ReadChannelInt(channel, 24848, 4, compType, "GetDriveComplianceType");
    }

    public override unsafe bool GetModuleGain(int channel, int* gainLevel)
    {
        return ReadChannelInt(channel, 24864, 3, gainLevel, "GetModuleGain");
    }

    public override unsafe bool GetPGAGain(int channel, int* gainLevel)
    {
        return ReadChannelInt(channel, 24864, 2, gainLevel, "GetPGAGain");
    }

    public override unsafe bool GetSelectedPreamp(int channel, int* config)
    {
        return ReadChannelInt(channel, 24864, 1, config, "GetSelectedPreamp");
    }

    /// <summary>
    /// The inverse of SetTotalGain, which writes the total level shifted up one bit as PGA gain.
    /// </summary>
    public override unsafe bool GetTotalGain(int channel, int* gainLevel)
    {
        int pgaGain;
        if (!GetPGAGain(channel, &pgaGain))
            return false;
        *gainLevel = pgaGain >> 1;
        return true;
    }

    /// <summary>
    /// A module without transmit PDO 1's communication object (which SetupPdos configures) sends no
    /// PDOs; it is then run without them and its data polled.
    /// </summary>
    private unsafe void CheckNonPDO()
    {
        int cobId;
        m_nonPDO = pQdCan.GetSDO(0x1800, 1, 1, m_NodeID, &cobId) != 0;
    }

    /// <summary>
    /// Reloads the cache with the channel's data when the module reports it ready; the cache is
    /// valid only once every read succeeded. m_Compliant follows the channel's voltage compliance.
    /// </summary>
    private unsafe void LoadDataCache(int channel)
    {
        int harmonic = 0;
        bool compliant = false;
        if (!IsChannelRangeOk(channel, "ETO_HW::LoadDataCache"))
            return;
        LoadCoreData();
        bool ok = cacheDataValid
            && LoadChannelCache(channel, 24848, 2, cachedFreq)
            && LoadChannelCache(channel, 24848, 6, cachedAcAmp)
            && LoadChannelCache(channel, 24848, 7, cachedDcOffset)
            && LoadChannelCache(channel, 24928, 4, cachedInPhaseVolt)
            && LoadChannelCache(channel, 24928, 5, cachedQuadVolt)
            && LoadChannelCache(channel, 24928, 6, cachedPhaseAngle)
            && LoadChannelCache(channel, 24928, 8, cachedResistance)
            && LoadChannelCache(channel, 24928, 13, cachedAdcVoltAmp)
            && LoadChannelCache(channel, 24928, 17, cachedVoltageStdDev)
            && LoadChannelCache(channel, 24928, 18, cachedResistanceStdDev)
            && LoadChannelCache(channel, 24933, 1, cachedHarmonic2nd)
            && LoadChannelCache(channel, 24933, 2, cachedHarmonicPhase2nd)
            && LoadChannelCache(channel, 24933, 4, cachedHarmonic3rd)
            && LoadChannelCache(channel, 24933, 5, cachedHarmonicPhase3rd)
            && LoadChannelCache(channel, 24933, 8, cachedHarmonicExtra)
            && LoadChannelCache(channel, 24933, 9, cachedHarmonicPhaseExtra)
            && CheckRead(pQdCan.GetSDO(24933 + 256 * channel, 7, 3, m_NodeID, &harmonic), "LoadDataCache")
            && GetVoltageCompliance(channel, &compliant);
        if (ok)
        {
            cachedExtraHarmonicNumber[channel] = (sbyte)harmonic;
            m_Compliant = compliant;
        }
        cacheDataValid = ok;
    }

    /// <summary>
    /// Reads the module's I-V sweep of the channel point by point: the point count, then for each
    /// point its index written and its current and voltage read. The waveform end time is the time
    /// of the read; waveformGood only once every point was read.
    /// </summary>
    private unsafe void LoadWaveformCache(int channel)
    {
        int count;
        float current, voltage;
        waveformGood = false;
        if (!IsChannelRangeOk(channel, "ETO_HW::LoadWaveformCache")
            || !CheckRead(pQdCan.GetSDO(24672, 4, 1, m_NodeID, &count), "LoadWaveformCache"))
            return;
        for (waveformIterator = 0; waveformIterator < count && waveformIterator < 1024; waveformIterator++)
        {
            if (!CheckRead(pQdCan.SendSDO(24672, 5, 1, m_NodeID, waveformIterator), "LoadWaveformCache")
                || !CheckRead(pQdCan.GetSDO(24672, 6, 6, m_NodeID, &current), "LoadWaveformCache")
                || !CheckRead(pQdCan.GetSDO(24672, 7, 6, m_NodeID, &voltage), "LoadWaveformCache"))
                return;
            currentWaveform[channel, waveformIterator] = current;
            voltageWaveform[channel, waveformIterator] = voltage;
        }
        waveformDatapointCount = waveformIterator;
        waveformTimestamp = pQdCan.GetTimeStamp();
        waveformGood = true;
    }

    /// <summary>
    /// Reloads the module-wide part of the cache: status word, measurement mode and the time of
    /// the data.
    /// </summary>
    private unsafe void LoadCoreData()
    {
        int status = 0, mode = 0;
        bool ok = CheckRead(pQdCan.GetSDO(24656, 1, 2, m_NodeID, &status), "LoadCoreData")
            && CheckRead(pQdCan.GetSDO(24656, 2, 0, m_NodeID, &mode), "LoadCoreData");
        if (ok)
        {
            cachedStatusCode = status;
            cachedMeasurementMode = (sbyte)mode;
        }
        cachedTime = pQdCan.GetTimeStamp();
        cacheDataValid = ok;
    }

    private unsafe bool LoadChannelCache(int channel, int index, int subIndex, float[] cache)
    {
        float value;
        if (!ReadChannelFloat(channel, index, subIndex, &value, "LoadDataCache"))
            return false;
        cache[channel] = value;
        return true;
    }

    /// <summary>
    /// A current measured in voltage wiring, from the cache or, uncached, from the module.
    /// </summary>
    private unsafe bool ReadMeasuredCurrent(int channel, int subIndex, float[] cache, float* current, string method)
    {
        if (wireMode != 1)
            return false; // this value is not valid in this wiring mode
        if (!useCachedData)
            return ReadChannelFloat(channel, 24928, subIndex, current, method);
        if (!IsChannelRangeOk(channel, "ETO_HW::" + method))
            return false;
        *current = cache[channel];
        return true;
    }

    /// <summary>
    /// Reads the channel's object (index is channel 1's) as a float; a failure is logged.
    /// </summary>
    private unsafe bool ReadChannelFloat(int channel, int index, int subIndex, float* value, string method)
    {
        return IsChannelRangeOk(channel, "ETO_HW::" + method)
            && CheckRead(pQdCan.GetSDO(index + 256 * channel, subIndex, 6, m_NodeID, value), method + " channel " + (channel + 1));
    }

    /// <summary>
    /// Reads the channel's object as the unsigned byte its setter writes.
    /// </summary>
    private unsafe bool ReadChannelInt(int channel, int index, int subIndex, int* value, string method)
    {
        return IsChannelRangeOk(channel, "ETO_HW::" + method)
            && CheckRead(pQdCan.GetSDO(index + 256 * channel, subIndex, 0, m_NodeID, value), method + " channel " + (channel + 1));
    }

    private unsafe bool ReadChannelFlag(int channel, int index, int subIndex, bool* value, string method)
    {
        int flag;
        if (!ReadChannelInt(channel, index, subIndex, &flag, method))
            return false;
        *value = flag != 0;
        return true;
    }

    private bool CheckRead(int ret, string what)
    {
        if (ret != 0)
            raise_LogMessageItem((uint)LoggingSeverity.Severe, string.Format("Error! ACT_HW::{0}, err code {1:D}", what, ret));
        return ret == 0;
    }
}
