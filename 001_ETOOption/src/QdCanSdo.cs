using System;

/// <summary>
/// Board start-up, SDO transfers and emergency logging over the CAN board driver.
/// </summary>
public partial class QdCan
{
    public int Initialize()
    {
        throw new NotImplementedException();
    }

    public int GetSDO(int index, int subIndex, int type, int nodeId, ref string data)
    {
        throw new NotImplementedException();
    }

    public unsafe int GetSDO(int index, int subIndex, int type, int nodeId, float* data)
    {
        throw new NotImplementedException();
    }

    public unsafe int GetSDO(int index, int subIndex, int type, int nodeId, int* data)
    {
        throw new NotImplementedException();
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, int data)
    {
        throw new NotImplementedException();
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, double data)
    {
        throw new NotImplementedException();
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, string data)
    {
        throw new NotImplementedException();
    }

    public int SendSDO(int index, int subIndex, int type, int nodeId, int length, byte[] data)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// Logs the queued emergency messages of nodeId.
    /// </summary>
    public void FlushEmergQueue(int nodeId, bool logMessages)
    {
        throw new NotImplementedException();
    }
}
