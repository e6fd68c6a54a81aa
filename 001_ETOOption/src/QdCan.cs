/*
 * Drives a CAN board through Module1 driver calls: one shared instance adds nodes, switches them
 * between operational and pre-operational, creates and configures PDOs by SDO writes, and controls
 * sync. A thread-pool callback loops over a static PDO queue and hands each COB-ID to the delegate
 * registered for it, while another fires every ten seconds to flush queued emergencies. Both
 * static queues are only touched under Monitor locks on the queue itself, and the PDO loop ends
 * through a flag handshake with StopPdoNotifierThread. FinalizeMe tears down in order: notifier,
 * emergency callback, driver callbacks, added nodes, board, then the singleton.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Collections;
using System.Collections.Generic;
using System.IO;

/// <summary>
/// One received PDO as queued for the notifier: a payload buffer sized by the constructor's length,
/// the COB-ID that selects the handler in pdoEvents, and a timestamp.
/// </summary>
public class TxPDO_Type
{
  public Byte[] pdo_data;
  public UInt16 COB_Id;
  public double Timestamp;
  public TxPDO_Type(Byte length) {
    pdo_data = new byte[length];
  }
}

public partial class QdCan : IDisposable
{
    public event LoggingDelegate LogMessageItem;

    public int m_bCanSim;
    /// <summary>
    /// Set to 1 while the board is running; FinalizeMe returns NotCan unless it is 1, and sets it
    /// back to 0 so a second call does nothing.
    /// </summary>
    private int m_iCanRunning;
    private bool m_bCanDLL;
    private readonly SortedDictionary<ushort,EmergencyString> emergencyDictionary = new SortedDictionary<ushort,EmergencyString>();
    /// <summary>
    /// Handlers keyed by COB-ID; a key registered twice holds a multicast delegate that calls every
    /// handler added for it.
    /// </summary>
    private readonly SortedDictionary<int, PdoEventNotificationDelegate> pdoEvents = new SortedDictionary<int, PdoEventNotificationDelegate>();
    /// <summary>
    /// Static, so shared by every instance and thread; each access in this class takes Monitor on
    /// the queue object itself.
    /// </summary>
    private static readonly Queue<EmergMsgType> emergencyQueue = new Queue<EmergMsgType>();
    private static readonly Queue<TxPDO_Type> pdoQueue = new Queue<TxPDO_Type>();
    private static bool m_bRetrievePdos = true;
    private static bool m_bRetrieveEmergencies = true;
    /// <summary>
    /// Zero means no board; every driver call gets it cast to ushort, and FinalizeMe only deletes
    /// nodes and releases the board when it is non-zero.
    /// </summary>
    private static int m_BoardHandle = 0;
    private static QdCan _instance;
    /// <summary>
    /// Builds the instance on the first call; FinalizeMe and ClearEmergenciesAndPdos set _instance
    /// to null, so the next call creates a fresh one.
    /// </summary>
    public static QdCan Instance()
    {
        if (_instance == null)
            _instance = new QdCan();
        return _instance;
    }
    bool m_RecoveryThreadRunning;
    private int m_RecoveryPeriod;
    /// <summary>
    /// Per-node flag indexed by node number: 1 once AddNode has added and found the node, and
    /// cleared for indices 0 to 63 by FinalizeMe.
    /// </summary>
    private int[] nodeAdded;
    private int[] nodeSimMode;
    public bool EmergLoggingAllowed;

    #region Emergency Support
    /// <summary>
    /// Setting this event makes the registered emergency callback run with timedOut false, which
    /// unregisters it.
    /// </summary>
    private AutoResetEvent terminateEmergencyThreadEvent;
    private AutoResetEvent terminatePdoThreadEvent;
    /// <summary>
    /// Handshake pair: StopPdoNotifierThread sets pdoThreadTerminate, and the notifier callback
    /// sets pdoThreadTerminated once it has left its loop and unregistered.
    /// </summary>
    private bool pdoThreadTerminate;
    private bool pdoThreadTerminated;
    // Keep references to these, in order to unregister them, otherwise strange memory heap corruption errors at runtime
    QD_EventDelegate pdoHandler;
    QD_EventDelegate emergencyHandler;
    QD_EventDelegate networkHandler;

    /// <summary>
    /// Protected so that instances come from Instance(); starts with no board, the CAN marked not
    /// running and all 64 simulation-mode entries at 0.
    /// </summary>
    protected QdCan()
    {
        // Constructor for qdcan
        pdoThreadTerminated = false;
        pdoThreadTerminate = false;
        m_BoardHandle = 0;
        m_bCanDLL = false;
        m_iCanRunning = 0;		// Is the Can already running
        EmergLoggingAllowed = false;
        nodeSimMode = new int[64];
        for(int i=0;i<64;i++)
            nodeSimMode[i]=0;
    }
    class EmergencyType
    {
      public byte nodeId;
      public ushort errCode;
      public byte subindex;
      public byte[] bX;
      public byte severity;
      public string msg;

      public EmergencyType() {
        bX = new byte[4];
      }
    }

    /// <summary>
    /// Value type of emergencyDictionary, which keys message text and severity by a ushort code.
    /// </summary>
    class EmergencyString
    {
        public string msg;
        public byte severity;
    }

    /// <summary>
    /// One queued emergency: node, message type, subindex, four data bytes, text and severity.
    /// </summary>
    class EmergMsgType
    {
        public byte nodeID;
        public UInt16 messageType;
        public byte subIndex;
        public byte[] data;
        public string message;
        public byte severity;
        public EmergMsgType() {
          data = new byte[4];
        }
    }
        
    // Callback functions for PDO thread
    static void LogEmergencyMessagesProc(object state, [MarshalAs(UnmanagedType.U1)] bool timedOut)
    {
        // The emergency wait is registered with a 10000 ms timeout and not once only, so while the
        // event stays unset this runs every ten seconds with timedOut true and flushes the
        // emergency queue. After StopEmergencyThread sets the event, the next run takes the other
        // branch and unregisters the wait, ending the ticks.
        if (timedOut)
        {
            ((QdCanEmergencyTaskInfo)state).parent.FlushEmergQueue(19, true);
        }
        else
        {
            // handle is stored only after RegisterWaitForSingleObject returns, so a run that
            // starts before that assignment sees null and cannot unregister.
            RegisteredWaitHandle cancelHandle = ((QdCanEmergencyTaskInfo)state).handle;
            if (cancelHandle != null)
                cancelHandle.Unregister(null);
        }
    }

    // Callback functions for PDO thread
    static void PdoNotificationProc(object state, [MarshalAs(UnmanagedType.U1)] bool timedOut)
    {
        // Items are moved here under the lock so that handlers run without holding pdoQueue; the
        // local queue also keeps whatever one pass did not forward for the next pass.
        Queue<TxPDO_Type> localQueue = new Queue<TxPDO_Type>();
        // Registered with a 0 ms timeout and once only, this normally runs at once with timedOut
        // true and then keeps its pool thread in the loop below until pdoThreadTerminate is set.
        if (timedOut)
        {
            ((QdCanPdoTaskInfo)state).parent.ClearPdoQueue();
            // Anything queued before the notifier started is dropped by the clear above; the loop
            // is skipped entirely when termination was already requested.
            if (!((QdCanPdoTaskInfo)state).parent.pdoThreadTerminate)
                do
                {
                    Monitor.Enter(pdoQueue);
                    if (pdoQueue.Count > 0)
                        while(pdoQueue.Count > 0)
                            localQueue.Enqueue(pdoQueue.Dequeue());
                    Monitor.Exit(pdoQueue);
                    // Example: the local queue holds COB-IDs 0x181, 0x181, 0x281, 0x181. One pass
                    // takes 0x181, drops the second 0x181, takes 0x281 and stops at two; the last
                    // 0x181 stays for the next pass. The thread sleeps 100 ms only when nothing is
                    // left locally.
                    if (localQueue.Count > 0)
                    {
                        // below collects at most two PDOs per pass and drops those with an already collected PDO ID, so that amplification of PDO frequency is lessened
                        List<TxPDO_Type> pdoReceived = new List<TxPDO_Type>();
                        
                        while(pdoReceived.Count != 2 && localQueue.Count > 0) {
                          TxPDO_Type localPdo = localQueue.Dequeue(); // take PDO from list of received
                          bool duplicate = false;
                          
                          for(int pdoIterate = 0; pdoIterate < pdoReceived.Count; pdoIterate++) // see if it's a duplicate ID PDO
                            if (localPdo.COB_Id == pdoReceived[pdoIterate].COB_Id)
                            {
                              duplicate = true;
                              break;
                            }
                            
                          if (!duplicate)
                            pdoReceived.Add(localPdo);
                        }
                        
                        // COB-IDs with no registered handler are dropped here. The handler gets a
                        // reference to a local copy, so replacing the object inside the handler
                        // does not change pdoReceived.
                        for (int pdoCount = 0; pdoCount < pdoReceived.Count; pdoCount++) // forward collected PDO list
                        if (((QdCanPdoTaskInfo)state).parent.pdoEvents.ContainsKey((int)pdoReceived[pdoCount].COB_Id)) // If COB_ID
                        {
                          TxPDO_Type localPdo = pdoReceived[pdoCount];
                          ((QdCanPdoTaskInfo)state).parent.pdoEvents[(int)pdoReceived[pdoCount].COB_Id](ref localPdo);
                          }
                        pdoReceived.Clear();
                    }
                    else
                      Thread.Sleep(100);

                }
                while (!((QdCanPdoTaskInfo)state).parent.pdoThreadTerminate);
            // Unregistering and then setting pdoThreadTerminated releases the polling loop in
            // StopPdoNotifierThread.
            RegisteredWaitHandle cancelHandle = ((QdCanPdoTaskInfo)state).handle;
            if (cancelHandle != null)
              cancelHandle.Unregister(null);
            ((QdCanPdoTaskInfo)state).parent.pdoThreadTerminated = true;
        }
        else
        {
            // Reached when terminatePdoThreadEvent was already set when the wait was checked; it
            // still unregisters and reports termination so that StopPdoNotifierThread can return.
            Module1.mk = false;

            RegisteredWaitHandle cancelHandle = ((QdCanPdoTaskInfo)state).handle;
            if (cancelHandle != null)
              cancelHandle.Unregister(null);
            
            ((QdCanPdoTaskInfo)state).parent.pdoThreadTerminated = true;
        }
    }


    /// <summary>
    /// Registers LogEmergencyMessagesProc on a new unset event with a repeating 10000 ms timeout;
    /// always returns true.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    bool StartEmergencyThread()
    {
        terminateEmergencyThreadEvent = new AutoResetEvent(false);
        QdCanEmergencyTaskInfo info = new QdCanEmergencyTaskInfo();
        info.parent = this;
        info.otherInfo = "QDCAN Emergency Logging Task";
        info.handle = ThreadPool.RegisterWaitForSingleObject(terminateEmergencyThreadEvent, LogEmergencyMessagesProc, info, 10000, false);
        return true;
    }

    /// <summary>
    /// Only signals the event and returns at once; the callback unregisters itself on its next run.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    bool StopEmergencyThread()
    {
        terminateEmergencyThreadEvent.Set();
        return true;
    }

    /// <summary>
    /// Registers PdoNotificationProc once with a 0 ms timeout, so the loop starts on a pool thread
    /// right away. The loop runs only while pdoThreadTerminate is false, and only the constructor
    /// sets it false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    private bool StartPdoNotifierThread()
    {
        terminatePdoThreadEvent = new AutoResetEvent(false);
        QdCanPdoTaskInfo info = new QdCanPdoTaskInfo();
        info.parent = this;
        info.otherInfo = "QDCAN PdoNotifier Task";
        info.handle = ThreadPool.RegisterWaitForSingleObject(terminatePdoThreadEvent, PdoNotificationProc, info, 0, true);
        return true;
    }

    /// <summary>
    /// Blocks the caller, checking every 100 ms, until pdoThreadTerminated is set. Only the
    /// notifier callback sets it, so this is meant to follow StartPdoNotifierThread, and a handler
    /// that never returns keeps this waiting.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    private bool StopPdoNotifierThread()
    {
        pdoThreadTerminate = true;
        if (pdoThreadTerminated == false)
            do
            {
                Thread.Sleep(100);
            }
            while (pdoThreadTerminated == false);
        return true;
    }
    #endregion

    [return: MarshalAs(UnmanagedType.U1)]
    private bool StartRecoveryThread()
    {
        return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    private bool StopRecoveryThread()
    {
        return true;
    }

    /// <summary>
    /// Only checks that a file exists at the path; success sets m_bCanDLL to true, and failure
    /// leaves it as it was.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public bool Verify(string CanLibrary)
    {
        if (File.Exists(CanLibrary)){
            m_bCanDLL = true;
            return true;
        }
        else{
            return false;
        }
    }


    /// <summary>
    /// Returns NotCan unless the CAN is running, otherwise 1. The notifier is stopped before the
    /// driver callbacks are removed, and the delegate fields are nulled only after the driver has
    /// been given nulls.
    /// </summary>
    public int FinalizeMe()
    {
        // Are we already running?
        if (m_iCanRunning != 1) {
            return (int)CAN_error.NotCan;
        }
        m_iCanRunning = 0;
        m_bRetrievePdos = false;
        StopPdoNotifierThread();
        StopEmergencyThread();

        // Unregister the callbacks
        Module1.QD_DefineCallbacks((ushort)m_BoardHandle, null, null, null, null);
        pdoHandler = null;
        emergencyHandler = null;
        networkHandler = null;
        if (m_BoardHandle != 0) {
            // Remove the nodes we have added to the network
            int i=0;
            // Walks node numbers 0 to 63, deleting only the nodes AddNode flagged and clearing
            // every flag.
            do {
                if (nodeAdded[i] != 0) {
                    Module1.QD_DeleteNode((ushort)m_BoardHandle, (byte)i);
                }
                nodeAdded[i] = 0;
                ++i;
            } while (i < 64);

            Module1.QD_ReleaseBoard((ushort)m_BoardHandle);
        }
        _instance = null;
        // GC.KeepAlive keeps this object reachable until the native calls above have returned; the
        // other driver wrappers end the same way.
        GC.KeepAlive(this);
        return 1;
    }

    /// <summary>
    /// Empties both static queues under their locks, drops nodeSimMode and clears the singleton;
    /// because the queues are static, this empties them for every instance.
    /// </summary>
    void ClearEmergenciesAndPdos()
    {
        Monitor.Enter(emergencyQueue);
        emergencyQueue.Clear();
        Monitor.Exit(emergencyQueue);
        Monitor.Enter(pdoQueue);
        pdoQueue.Clear();
        Monitor.Exit(pdoQueue);
        nodeSimMode = null;
        _instance = null;
    }

    /// <summary>
    /// Requires Initialize to return NoErr, otherwise returns NotCan. With no board handle the
    /// result stays NotCan. A node that is already flagged returns NoErr without a driver call.
    /// Otherwise the node is added with node control disabled and then searched; it is flagged only
    /// when both return NoErr, and the failing code is returned. NodeNo indexes nodeAdded directly,
    /// while the driver gets it cast to byte.
    /// </summary>
    public int AddNode(int NodeNo)
    {
        int ret;
        byte node = (byte)NodeNo;
        ret = (int)CAN_error.NotCan;

        int status = Initialize();
        if (status != (int)CAN_error.NoErr) {
            return (int)CAN_error.NotCan;
        }
        if (m_BoardHandle != 0) {
            // add an unused node to the network
            ret = (int)CAN_error.NoErr;
            if (nodeAdded[NodeNo] == 0)
            {
                ret = Module1.QD_AddNode((ushort)m_BoardHandle, node, (ushort)NMT_SLAVE_RESPONSE.NMT_Error_Control,
                        (ushort)QD_NMT_Error_Control_Codes.NMT_Node_Control_DISABLED, 
                        (ushort)QD_NMT_Error_Control_Codes.NMT_GuardTimePeriod_ms,
                        (ushort)QD_NMT_Error_Control_Codes.NMT_NodeLifeTime_Factor);
                if (ret == (int)CAN_error.NoErr) {
                    ret = Module1.QD_SearchNode((ushort)m_BoardHandle, node);
                    if (ret == (int)CAN_error.NoErr) {
                        nodeAdded[NodeNo] = 1;
                    }
                }
            }
        }
        GC.KeepAlive(this);
        return ret;
    }

    /// <summary>
    /// Tries up to five times and stops at the first NoErr; it returns 1 or 0, not the driver code.
    /// Example: two failures followed by a success make three calls and return 1.
    /// </summary>
    public int SetOperational(int NodeNo)
    {
        bool bRetVal = false;
        int attempt = 0;
        do {
            // try to set the modules request state into operational
            if (Module1.QD_SetOperational((ushort)m_BoardHandle, (byte)NodeNo) == (int)CAN_error.NoErr)
                bRetVal = true;
            ++attempt;
        }
        while ((bRetVal != true) && (attempt <5));
        if (bRetVal == false) 
        {
            GC.KeepAlive(this);
            return 0;
        }
        GC.KeepAlive(this);
        return 1;
    }

    /// <summary>
    /// Same five-attempt loop as SetOperational, for the pre-operational request.
    /// </summary>
    public int SetPreOperational(int NodeNo)
    {
        bool bRetVal = false;
        int attempt = 0;
        do {
            // try to set the modules request state into pre-operational
            if (Module1.QD_SetPreOperational((ushort)m_BoardHandle, (byte)NodeNo) == (int)CAN_error.NoErr)
                bRetVal = true;
            ++attempt;
        }
        while ((bRetVal != true) && (attempt <5));

        if (bRetVal == false) 
        {
            GC.KeepAlive(this);
            return 0;
        }
        GC.KeepAlive(this);
        return 1;
    }

    /// <summary>
    /// The COB-ID sent is NodeNo plus COB_id cast to ushort; for example, node 5 with COB_id 0x180
    /// gives 0x185. Returns 1 on NoErr, else 0.
    /// </summary>
    public int CreatePDO(int NodeNo, int PdoNum, int Type, int Mode,int Length,
                     int Priority, int COB_id, int InhibitTime)
    {
        bool bRetVal = false;
        if (Module1.QD_CreatePDO((ushort)m_BoardHandle,
                 (byte)NodeNo,
                 (byte)PdoNum,
                 (ushort)Type,
                 (ushort)Mode,
                 (ushort)Length,
                 (ushort)Priority,
                 (ushort)(NodeNo + COB_id),
                 (ushort)InhibitTime)
                == (int)CAN_error.NoErr)
               bRetVal = true;
        GC.KeepAlive(this);
        return bRetVal ? 1 : 0;
    }
    
    /// <summary>
    /// PDO_No 1 to 12 selects object 0x1800 plus PDO_No minus 1, and a value of a per-PDO base plus
    /// NodeNo; any other number returns false with nothing sent. Example: PDO_No 2 with node 5
    /// gives object 0x1801 and value 0x285. Subindex 1 gets that value and subindex 2 the mode, and
    /// the first failing write returns false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public bool ConfigurePDO(int NodeNo, int PDO_No, byte Mode, ushort SyncPeriod) // PDO_No = 1-12
    {
      int objId;
      int dataToSet;

    switch (PDO_No - 1) 
    {
        case 0:
        {
            dataToSet = 0x180 + NodeNo;
            objId = 0x1800; 
            break;
        }
        case 1:
        {
            dataToSet = 0x280 + NodeNo;
            objId = 0x1801; 
            break;
        }
        case 2:
        {
            dataToSet = 0x380 + NodeNo;
            objId = 0x1802; 
            break;
        }
        case 3:
        {
            dataToSet = 0x480 + NodeNo;
            objId = 0x1803; 
            break;
        }
        case 4:
        {
            dataToSet = 0x580 + NodeNo;
            objId = 0x1804; 
            break;
        }
        case 5:
        {
            dataToSet = 0x680 + NodeNo;
            objId = 0x1805; 
            break;
        }
        case 6:
        {
            dataToSet = 0x780 + NodeNo;
            objId = 0x1806; 
            break;
        }
        case 7:
        {
            dataToSet = 0x980 + NodeNo;
            objId = 0x1807; 
            break;
        }
        case 8:
        {
            dataToSet = 0xA80 + NodeNo;
            objId = 0x1808; 
            break;
        }
        case 9:
        {
            dataToSet = 0xB80 + NodeNo;
            objId = 0x1809; 
            break;
        }
        case 10:
        {
            dataToSet = 0xC80 + NodeNo;
            objId = 0x180A; 
            break;
        }
        case 11:
        {
            dataToSet = 0xD80 + NodeNo;
            objId = 0x180B; 
            break;
        }
        default:
        {
            return false;
        }
    }
    
    if (SendSDO(objId, 1, (int)QD_SDO_Data_Type_Codes.SDO_Data_Type_WORD, NodeNo, dataToSet) != (int)CAN_error.NoErr) // 00h if PDO enabled; 80000000| -otherwise
        return false;
      
    if (SendSDO(objId, 2, (int)QD_SDO_Data_Type_Codes.SDO_Data_Type_SHORT, NodeNo, Mode) != (int)CAN_error.NoErr)
      return false; 
      
    // Only modes 0x01 to 0xFD also set up the sync object, with SyncPeriod used as both period and
    // window; mode 0 and modes 0xFE to 0xFF skip it.
    if (Mode >= 0x01 && Mode <= 0xfd)
    {
        if (Module1.QD_DefSyncObj((ushort)m_BoardHandle, SyncPeriod, SyncPeriod) != (int)CAN_error.NoErr)	// Let others know that this driver will act as the CAN network sync heartbeat generator by calling QD_DefSyncObj
        {
            GC.KeepAlive(this);
            return false;
        }
    }
     
      return true;
    }
   
    unsafe public int ReadPDO(int *NodeNo, int *PdoNo, int *PdoLen, byte *RxData)
    {
      return 0;
    }

    /// <summary>
    /// Passes the driver timestamp through unchanged; it takes no board handle.
    /// </summary>
    public double GetTimeStamp()
    {
        double ret = Module1.QD_TimeStamp();
        GC.KeepAlive(this);
        return ret;
    }

    /// <summary>
    /// Dequeues one item per lock until the queue is empty and discards each one; it returns true
    /// whether or not anything was queued.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public bool GetEmergencyMessages()
    {
        bool bEmergenciesInQueue = true;
        Monitor.Enter(emergencyQueue);
        if (emergencyQueue.Count > 0)
            bEmergenciesInQueue = true;
        else
            bEmergenciesInQueue = false;
        Monitor.Exit(emergencyQueue);

        if (bEmergenciesInQueue == true)
            do
            {
                Monitor.Enter(emergencyQueue);
                EmergMsgType localEmerg = emergencyQueue.Dequeue();
                if (emergencyQueue.Count > 0)
                    bEmergenciesInQueue = true;
                else
                    bEmergenciesInQueue = false;
                Monitor.Exit(emergencyQueue);
                localEmerg.messageType = 0xFF00;
            }
            while (bEmergenciesInQueue == true);
        return true;
    }

    unsafe public int GetModuleState(int NodeId, int *iState)
    {
        int ret = 0;
        return ret;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    public bool GetSimMode(int NodeId)
    {
        return false;
    }

    /// <summary>
    /// Also called by the notifier at startup; takes the same lock as every other pdoQueue access.
    /// </summary>
    public void ClearPdoQueue()
    {
      Monitor.Enter(pdoQueue);
      pdoQueue.Clear();
      Monitor.Exit(pdoQueue);
    }

    /// <summary>
    /// Both values are cast to ushort, so 70000 becomes 4464; the driver's return code is passed
    /// back unchanged.
    /// </summary>
    public int DefineSyncObj(int Period, int Window)
    {
      int returnVal = Module1.QD_DefSyncObj((ushort)m_BoardHandle, (ushort)Period, (ushort)Window);
      GC.KeepAlive(this);
      return returnVal;
    }

    public int EnableSync(int count)
    {
      int returnVal = Module1.QD_EnableSync((ushort)m_BoardHandle, (ushort)count);
      GC.KeepAlive(this);
      return returnVal;
    }

    public int DisableSync()
    {
      int returnVal = Module1.QD_DisableSync((ushort)m_BoardHandle);
      GC.KeepAlive(this);
      return returnVal;
    }

    unsafe public int ReadEmergency(int *NodeNo, int *ErrValue, int* ErrRegister, int* ErrData)
    {
      int ret = 0;
      return ret;
    }

    /// <summary>
    /// Ignores both arguments and only turns on EmergLoggingAllowed; nothing in this class turns it
    /// off again.
    /// </summary>
    public void EmergencyHandler(byte QueNum, byte CanLine)
    {
        // Start logging emergency messages
        EmergLoggingAllowed = true;
    }

    /// <summary>
    /// The notifier looks handlers up by each PDO's COB_Id, so pdoNo must be that COB-ID. A second
    /// handler for the same key is combined with +=, and both then run in registration order.
    /// Always returns 1.
    /// </summary>
    public int RegisterEventForPdo(int pdoNo, PdoEventNotificationDelegate handler)
    {
        if (!pdoEvents.ContainsKey(pdoNo))
            pdoEvents.Add(pdoNo, handler);
        else
            pdoEvents[pdoNo] += handler;
        return 1;
    }
    
    /// <summary>
    /// With no handlers, the notifier drops every PDO until new handlers are registered.
    /// </summary>
    public void ClearPdoEvents()
    {
        pdoEvents.Clear();
    }

    /// <summary>
    /// Both branches do the same work: clear the static queues, nodeSimMode and the singleton.
    /// Stopping the notifier and releasing the board are left to FinalizeMe.
    /// </summary>
    [HandleProcessCorruptedStateExceptions]
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
        if (disposing)
        {
            ClearEmergenciesAndPdos();
        }
        else
        {
            ClearEmergenciesAndPdos();
        }
    }

    /// <summary>
    /// Runs the managed cleanup and suppresses finalization.
    /// </summary>
    public void Dispose()
    {
        this.Dispose(true);
        GC.SuppressFinalize(this);
    }
}
// Defines an object for glueing information together and passing to PDO notification task
class QdCanPdoTaskInfo
{
  // This record is used to keep information about notification tasks.
	public RegisteredWaitHandle handle;
	/// <summary>
	/// parent gives the callback the instance whose flags, queues and handlers it uses; handle is
	/// filled in after registration so that the callback can unregister itself.
	/// </summary>
	public QdCan parent;
	public string otherInfo;

	public QdCanPdoTaskInfo() 
	{
		// initialise with some default values
		handle = null;
		parent = null;
		otherInfo = "default";
	}
}

// Defines an object for glueing information together and passing to emergency notification task
class QdCanEmergencyTaskInfo
{
  // This record is used to keep information about notification tasks.
	public RegisteredWaitHandle handle;
	/// <summary>
	/// Same layout for the emergency callback, which uses parent to flush the queue and handle to
	/// unregister.
	/// </summary>
	public QdCan parent;
	public string otherInfo;

	public QdCanEmergencyTaskInfo() 
	{
		// initialise with some default values
		handle = null;
		parent = null;
		otherInfo = "default";
	}
}
