using System;
using System.Text;
using System.Threading;

/// <summary>
/// Board start-up, SDO transfers and emergency logging over the CAN board driver.
/// SDO type codes (as in .qmap files): 0 U8, 1 U16, 2 U32, 3 S8, 4 S16, 5 S32, 6 float, 8 string.
/// Transfers return 0 or the driver's code; each is traced to LogMessageItem at __Debug, a failed
/// one with the device's abort code above it.
/// </summary>
public partial class QdCan
{
    private static readonly object sdoLock = new object();
    private static readonly int[] typeLength = { 1, 2, 4, 1, 2, 4, 4 };

    /// <summary>
    /// Opens the board and its interface (the driver's default CiA baud table and rate), hands the
    /// driver the PDO and emergency callbacks and starts the PDO notifier and the emergency logging.
    /// Returns NoErr at once while running; otherwise the driver's code, NotCan without a driver.
    /// </summary>
    public int Initialize()
    {
        lock (sdoLock)
        {
            if (m_iCanRunning == 1)
                return (int)CAN_error.NoErr;
            ushort handle = 0;
            int ret;
            try
            {
                ret = Module1.QD_InitBoard(ref handle, 0, 0, 0, 0);
            }
            catch (DllNotFoundException)
            {
                return (int)CAN_error.NotCan;
            }
            if (ret != (int)CAN_error.NoErr)
                return ret;
            m_BoardHandle = handle;
            Module1.QD_InitInterface(handle, 0, 0);
            nodeAdded = new int[64];
            pdoHandler = ReceivePdos;
            emergencyHandler = EmergencyHandler;
            Module1.QD_DefineCallbacks(handle, pdoHandler, emergencyHandler, networkHandler, null);
            m_bRetrievePdos = true;
            pdoThreadTerminate = false;
            pdoThreadTerminated = false;
            StartPdoNotifierThread();
            StartEmergencyThread();
            m_iCanRunning = 1;
            GC.KeepAlive(this);
            return (int)CAN_error.NoErr;
        }
    }

    public int GetSDO(int index, int subIndex, int type, int nodeId, ref string data)
    {
        byte[] value;
        int ret = ReadSDO(index, subIndex, nodeId, out value);
        if (ret == 0)
            data = Encoding.UTF8.GetString(value);
        return ret;
    }

    public unsafe int GetSDO(int index, int subIndex, int type, int nodeId, float* data)
    {
        byte[] value;
        int ret = ReadSDO(index, subIndex, nodeId, out value);
        if (ret == 0)
        {
            Array.Resize(ref value, Math.Max(value.Length, 4));
            *data = BitConverter.ToSingle(value, 0);
        }
        return ret;
    }

    /// <summary>
    /// The value is cut to the type's length; signed types carry their sign into the int.
    /// </summary>
    public unsafe int GetSDO(int index, int subIndex, int type, int nodeId, int* data)
    {
        byte[] value;
        int ret = ReadSDO(index, subIndex, nodeId, out value);
        if (ret == 0)
        {
            int shift = 32 - 8 * typeLength[type];
            Array.Resize(ref value, Math.Max(value.Length, 4));
            int raw = BitConverter.ToInt32(value, 0) << shift;
            *data = (type >= 3) ? raw >> shift : (int)((uint)raw >> shift);
        }
        return ret;
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, int data)
    {
        return SendSDO(index, subIndex, type, nodeId, typeLength[type], BitConverter.GetBytes(data));
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, double data)
    {
        return SendSDO(index, subIndex, type, nodeId, 4, BitConverter.GetBytes((float)data));
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, string data)
    {
        byte[] bytes = Encoding.UTF8.GetBytes(data);
        return SendSDO(index, subIndex, type, nodeId, bytes.Length, bytes);
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, int length, byte[] data)
    {
        byte[] abortCode = new byte[4];
        int ret = AddNode(nodeId);
        if (ret == (int)CAN_error.NoErr)
        {
            lock (sdoLock)
                ret = Module1.QD_WriteSDO((ushort)m_BoardHandle, nodeId, 1, (ushort)index, (ushort)subIndex, (ushort)length, data, abortCode);
        }
        LogTransfer("SendSDO", index, subIndex, nodeId, ret, abortCode);
        GC.KeepAlive(this);
        return ret;
    }

    private int ReadSDO(int index, int subIndex, int nodeId, out byte[] data)
    {
        byte[] received = new byte[256], abortCode = new byte[4];
        ushort length = 0;
        data = null;
        int ret = AddNode(nodeId);
        if (ret == (int)CAN_error.NoErr)
        {
            lock (sdoLock)
                ret = Module1.QD_ReadSDO((ushort)m_BoardHandle, (byte)nodeId, 1, (ushort)index, (ushort)subIndex, ref length, received, abortCode);
        }
        LogTransfer("GetSDO", index, subIndex, nodeId, ret, abortCode);
        if (ret == 0)
        {
            data = new byte[length];
            Array.Copy(received, data, length);
        }
        GC.KeepAlive(this);
        return ret;
    }

    private void LogTransfer(string name, int index, int subIndex, int nodeId, int ret, byte[] abortCode)
    {
        LoggingDelegate log = LogMessageItem;
        if (log == null)
            return;
        string message = string.Format("{0} node {1:D} object 0x{2:X4} sub {3:D}", name, nodeId, index, subIndex);
        if (ret == 0)
            log((uint)LoggingSeverity.__Debug, message);
        else
            log((uint)LoggingSeverity.__Debug + 1, string.Format("{0} failed, code {1:D}, abort code 0x{2:X8}", message, ret, BitConverter.ToUInt32(abortCode, 0)));
    }

    /// <summary>
    /// The driver's receive callback: moves every received PDO into pdoQueue, keyed by the COB-ID
    /// of its transmit PDO (as ConfigurePDO numbers them), for the notifier to hand to the handler
    /// registered for that COB-ID.
    /// </summary>
    private void ReceivePdos(byte queueNum, byte canLine)
    {
        byte node = 0, pdoNo = 0, length = 0;
        byte[] received = new byte[256];
        double timestamp = 0;
        while (Module1.QD_ReadPDOEx((ushort)m_BoardHandle, ref node, ref pdoNo, ref length, received, ref timestamp) == (int)CAN_error.NoErr)
        {
            TxPDO_Type pdo = new TxPDO_Type(length);
            Array.Copy(received, pdo.pdo_data, length);
            pdo.COB_Id = (ushort)(0x80 + 0x100 * pdoNo + (pdoNo > 7 ? 0x100 : 0) + node);
            pdo.Timestamp = timestamp;
            if (m_bRetrievePdos)
            {
                Monitor.Enter(pdoQueue);
                pdoQueue.Enqueue(pdo);
                Monitor.Exit(pdoQueue);
            }
        }
    }

    /// <summary>
    /// Once the driver has reported an emergency, takes the emergencies it holds into the queue and
    /// empties the queue, logging those of nodeId when logMessages is set.
    /// </summary>
    public void FlushEmergQueue(int nodeId, bool logMessages)
    {
        if (m_iCanRunning != 1 || !EmergLoggingAllowed)
            return;
        ushort code = 0;
        byte node = 0, errorRegister = 0;
        byte[] errorData = new byte[8];
        while (Module1.QD_GetEmergencyObj((ushort)m_BoardHandle, ref node, ref code, ref errorRegister, errorData) == (int)CAN_error.NoErr)
        {
            EmergMsgType emergency = new EmergMsgType();
            EmergencyString text;
            emergency.nodeID = node;
            emergency.messageType = code;
            emergency.subIndex = errorData[0];
            Array.Copy(errorData, 1, emergency.data, 0, 4);
            emergency.severity = (byte)LoggingSeverity.Severe;
            emergency.message = string.Format("Emergency from node {0:D}: error code 0x{1:X4}, error register 0x{2:X2}, data {3}",
                node, code, errorRegister, BitConverter.ToString(errorData, 0, 5));
            if (emergencyDictionary.TryGetValue(code, out text))
            {
                emergency.message = text.msg;
                emergency.severity = text.severity;
            }
            lock (emergencyQueue)
                emergencyQueue.Enqueue(emergency);
        }
        LoggingDelegate log = LogMessageItem;
        lock (emergencyQueue)
        {
            while (emergencyQueue.Count > 0)
            {
                EmergMsgType queued = emergencyQueue.Dequeue();
                if (logMessages && queued.nodeID == nodeId && log != null)
                    log(queued.severity, queued.message);
            }
        }
        GC.KeepAlive(this);
    }
}
