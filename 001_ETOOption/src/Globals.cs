using ETOOption;

/// <summary>
/// Minimum and maximum of one permitted setting range; ACT_HWBase assigns the fields in place.
/// </summary>
public class MinMaxRange
{
    public float min;
    public float max;
}

/// <summary>
/// How a resistance channel's timeout wait ended.
/// </summary>
public enum TIMER_MODE
{
    SIGNALLED
}

/// <summary>
/// Severity passed as uint to the log. 4 is ACTLog's debug level; __Debug and above are CAN driver
/// traces that ACT_HW forwards only when DebugOutput is set.
/// </summary>
public enum LoggingSeverity
{
    Severe = 0,
    Status = 1,
    Info = 2,
    Debug = 4,
    __Debug = 5
}

/// <summary>
/// Offset added to a channel number when typed data is raised for the circuit values.
/// </summary>
public enum ACTDataTypes
{
    Circuit = 2
}

public enum IVWaveform
{
    kTriangle,
    kInvertedTriangle,
    kCarrot,
    kInvertedCarrot
}

/// <summary>
/// The running option application, for objects built before they are handed one.
/// </summary>
public static class Globals
{
    public static ACTApplication app
    {
        get { return ACTApplication.Instance(); }
    }
}

/// <summary>
/// Kinds of measurement the console shows; the I-V measure sets 2.
/// </summary>
public static class MeasurementType
{
    public const int Resistance = 0;
    public const int DVDI = 1;
    public const int IV = 2;
}

public static class ACTMeasurementType
{
    public const int DVDI = MeasurementType.DVDI;
}

/// <summary>
/// Values of MeasureBase.MeasureStatus.
/// </summary>
public static class MeasureStatusType
{
    public const int Complete = 0;
    public const int Measuring = 1;
    public const int Error = 3;
}

public enum ETOStatusLevel
{
    Running = MeasureStatusType.Measuring,
    Timeout = MeasureStatusType.Error
}

/// <summary>
/// Waveform, module mode and channel measure mode numbers that the dV/dI measure sends.
/// </summary>
public enum OutputWaveform
{
    DVDI = 4
}

public enum ACTMode
{
    CurrentInstrumentAversion = 1
}

public enum ACTMeasureMode
{
    DVDI = 1
}

public static class ETOErrorLogger
{
    public enum LoggingLevels
    {
        NORMAL = 0,
        ERROR_MED = 0
    }
}

namespace ETOLogger
{
    public static class EventLogger
    {
        public enum LOG_LEVEL
        {
            ETO_EVENT_WARNING = 3,
            ETO_EVENT_INFO = 4
        }
    }
}

/// <summary>
/// CAN driver return codes; 0 is success.
/// </summary>
public enum CAN_error
{
    NoErr = 0,
    NotCan
}

public enum NMT_SLAVE_RESPONSE
{
    NMT_Error_Control = 1
}

/// <summary>
/// Node error control as AddNode sets it: node guarding off, so guard time and life time are 0.
/// </summary>
public enum QD_NMT_Error_Control_Codes
{
    NMT_Node_Control_DISABLED = 0,
    NMT_GuardTimePeriod_ms = 0,
    NMT_NodeLifeTime_Factor = 0
}

/// <summary>
/// SDO data type codes passed to QdCan.SendSDO/GetSDO.
/// </summary>
public enum QD_SDO_Data_Type_Codes
{
    SDO_Data_Type_WORD = 1,
    SDO_Data_Type_SHORT = 4
}

namespace ElectricalTransport
{
    /// <summary>
    /// Whether a dV/dI step waits before or after taking its data.
    /// </summary>
    public enum WaitMode
    {
        BeforeTakeData,
        AfterTakeData
    }

    /// <summary>
    /// Holdoff state sent to the host; Off (0) tells it the step is done.
    /// </summary>
    public enum ETOHoldoffState
    {
        Off = 0
    }
}

namespace vc.cppcli.runtime
{
    /// <summary>
    /// Failure while loading or unloading the module.
    /// </summary>
    [System.Serializable]
    internal class ModuleLoadException : System.Exception
    {
        protected ModuleLoadException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
        {
        }

        public ModuleLoadException(string message, System.Exception innerException) : base(message, innerException)
        {
        }
    }
}
