using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using ETOOption;

/// <summary>
/// The module's global functions: the hardware factory, ini file reading and the CAN board
/// driver's entry points.
/// </summary>
internal static class Module1
{
    public static bool mk;

    /// <summary>
    /// The simulated module when the host installed the option as simulating, else the CAN module.
    /// </summary>
    public static ACT_HWBase CreateACT_HW()
    {
        if (ACTApplication.Instance().Simulating != 0)
        {
            return new ACT_SimHW();
        }
        return new ACT_HW();
    }

    public static int _isnan(double x)
    {
        return double.IsNaN(x) ? 1 : 0;
    }

    #region Ini file

    /// <summary>
    /// The integer at the start of the key's value; 0 when the value has no digits, and the
    /// default when the file, section or key is missing.
    /// </summary>
    public static int GetPrivateProfileInt(string section, string key, int defaultValue, string fileName)
    {
        string value = ReadProfileValue(section, key, fileName);
        if (value == null)
        {
            return defaultValue;
        }
        int end = (value.StartsWith("-") || value.StartsWith("+")) ? 1 : 0;
        while (end < value.Length && char.IsDigit(value[end]))
        {
            end++;
        }
        int result;
        return int.TryParse(value.Substring(0, end), out result) ? result : 0;
    }

    /// <summary>
    /// Copies the key's value, or the default when it is missing, into buffer as ASCII with a
    /// terminating zero, cut to size - 1 characters; returns the number of characters copied.
    /// </summary>
    public static int GetPrivateProfileString(string section, string key, string defaultValue, byte[] buffer, int size, string fileName)
    {
        string value = ReadProfileValue(section, key, fileName) ?? (defaultValue ?? "").TrimEnd();
        int count = Math.Max(0, Math.Min(value.Length, Math.Min(size, buffer.Length) - 1));
        Encoding.ASCII.GetBytes(value, 0, count, buffer, 0);
        if (count < buffer.Length)
        {
            buffer[count] = 0;
        }
        return count;
    }

    /// <summary>
    /// The trimmed value of key in [section], without surrounding quotes; names match in any
    /// case. Null when the file, section or key is missing.
    /// </summary>
    private static string ReadProfileValue(string section, string key, string fileName)
    {
        if (!File.Exists(fileName))
        {
            return null;
        }
        bool inSection = false;
        foreach (string rawLine in File.ReadAllLines(fileName))
        {
            string line = rawLine.Trim();
            if (line.StartsWith("[") && line.EndsWith("]"))
            {
                inSection = string.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase);
                continue;
            }
            int equals = line.IndexOf('=');
            if (!inSection || line.StartsWith(";") || equals < 0)
            {
                continue;
            }
            if (string.Equals(line.Substring(0, equals).Trim(), key, StringComparison.OrdinalIgnoreCase))
            {
                string value = line.Substring(equals + 1).Trim();
                if (value.Length >= 2 && (value[0] == '"' || value[0] == '\'') && value[value.Length - 1] == value[0])
                {
                    value = value.Substring(1, value.Length - 2);
                }
                return value;
            }
        }
        return null;
    }

    #endregion

    #region CAN board driver (cancomm.dll)

    [DllImport("cancomm.dll", EntryPoint = "QD_DefineCallbacks", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_DefineCallbacks(ushort boardhdl, QD_EventDelegate RxPDOCallback, QD_EventDelegate EmergencyCallback,
        QD_EventDelegate NetEventCallback, QD_EventDelegate SynchCallback);

    [DllImport("cancomm.dll", EntryPoint = "QD_ReleaseBoard", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern void QD_ReleaseBoard(ushort boardhdl);

    [DllImport("cancomm.dll", EntryPoint = "QD_AddNode", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_AddNode(ushort boardhdl, byte node_no, ushort profil, ushort dev_type, ushort guardtime, ushort lifetime);

    [DllImport("cancomm.dll", EntryPoint = "QD_SearchNode", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_SearchNode(ushort boardhdl, byte node_no);

    [DllImport("cancomm.dll", EntryPoint = "QD_DeleteNode", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_DeleteNode(ushort boardhdl, byte node_no);

    [DllImport("cancomm.dll", EntryPoint = "QD_SetOperational", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_SetOperational(ushort boardhdl, byte node_no);

    [DllImport("cancomm.dll", EntryPoint = "QD_SetPreOperational", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_SetPreOperational(ushort boardhdl, byte node_no);

    [DllImport("cancomm.dll", EntryPoint = "QD_CreatePDO", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_CreatePDO(ushort boardhdl, byte node_no, byte pdo_no, ushort pdo_type, ushort mode, ushort length,
        ushort prio, ushort cop_id, ushort inhibittime);

    [DllImport("cancomm.dll", EntryPoint = "QD_TimeStamp", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern double QD_TimeStamp();

    /// <summary>
    /// Makes the board the network's sync generator: period and window in ms.
    /// </summary>
    [DllImport("cancomm.dll", EntryPoint = "QD_DefSyncObj", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_DefSyncObj(ushort boardhdl, ushort period, ushort window);

    [DllImport("cancomm.dll", EntryPoint = "QD_EnableSync", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_EnableSync(ushort boardhdl, ushort count);

    [DllImport("cancomm.dll", EntryPoint = "QD_DisableSync", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_DisableSync(ushort boardhdl);

    [DllImport("cancomm.dll", EntryPoint = "QD_InitBoard", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_InitBoard(ref ushort boardhdl, ushort board_type, ushort base_address, byte irq_num, byte o_download);

    [DllImport("cancomm.dll", EntryPoint = "QD_InitInterface", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_InitInterface(ushort boardhdl, byte baudtable, byte baudrate);

    /// <summary>
    /// p_cnfdata (4 bytes) receives the device's SDO abort code when the transfer is aborted.
    /// </summary>
    [DllImport("cancomm.dll", EntryPoint = "QD_WriteSDO", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_WriteSDO(ushort boardhdl, int node_no, byte sdo_no, ushort idx, ushort subidx, ushort txlen,
        [MarshalAs(UnmanagedType.LPArray)] byte[] p_txdata, [MarshalAs(UnmanagedType.LPArray)] byte[] p_cnfdata);

    [DllImport("cancomm.dll", EntryPoint = "QD_ReadSDO", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_ReadSDO(ushort boardhdl, byte node_no, byte sdo_no, ushort idx, ushort subidx, ref ushort p_rxlen,
        [MarshalAs(UnmanagedType.LPArray)] byte[] p_rxdat, [MarshalAs(UnmanagedType.LPArray)] byte[] p_cnfdata);

    /// <summary>
    /// Takes the oldest received PDO off the driver's queue; nonzero when the queue is empty.
    /// </summary>
    [DllImport("cancomm.dll", EntryPoint = "QD_ReadPDOEx", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_ReadPDOEx(ushort boardhdl, ref byte node_no, ref byte pdo_no, ref byte rxlen,
        [MarshalAs(UnmanagedType.LPArray)] byte[] p_rxdat, ref double timestamp);

    [DllImport("cancomm.dll", EntryPoint = "QD_GetEmergencyObj", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern short QD_GetEmergencyObj(ushort boardhdl, ref byte node_no, ref ushort err_value, ref byte err_register,
        [MarshalAs(UnmanagedType.LPArray)] byte[] p_err_data);

    #endregion
}
