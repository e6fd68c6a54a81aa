/*
 * Collects values from a set of registered DataRetriever objects into a pair of NamedLogItem
 * buffers and serves them back as typed values, strings and queued rows. Each retriever is given a
 * typed SetInbuffItem setter that writes into inBuff. While the Grabbing count is above zero, a
 * thread-pool wait runs Grabem on every timeout or signal. Each pass has every retriever transfer
 * its data, copies inBuff into outBuff, optionally queues one formatted row, and then raises the
 * retrieved and channel events. Readers use outBuff only, locking on that array, while
 * registration and grab passes share lock(this); callers can force a pass and block until it ends
 * through the two waiting callbacks.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Text;

public class DataGrabber : IDisposable
{

    
    /// <summary>
    /// Cleared by the waiting callbacks just before they signal and set by WaitProc after a
    /// signalled Grabem; the callbacks poll it to learn that their pass has finished.
    /// </summary>
    public bool getComplete = false;
    /// <summary>
    /// Timeout in milliseconds for the thread-pool wait. The default -1 means no timeout, so until
    /// Period is set, passes run only when the event is signalled. The value is read once, when the
    /// wait is registered.
    /// </summary>
    int retrievalPeriod;
    bool grabbing;
    /// <summary>
    /// Counts outstanding Grabbing = true requests; the wait exists while it is above zero.
    /// </summary>
    int grabbingCount;
    bool periodic;
    /// <summary>
    /// Channel handed to raise_trecHandler after each Grabem; UInt32.MaxValue marks no channel and
    /// is never raised, because only 0 and 1 pass the check there.
    /// </summary>
    uint lastChannel;
    /// <summary>
    /// Number of transfer-and-copy passes run by each Grabem.
    /// </summary>
    int datacount;
    /// <summary>
    /// When true, CopyBuffer formats each copied snapshot into a row on dataQueue.
    /// </summary>
    bool storedata;


    /// <summary>
    /// Slots the retriever setters write into during TransferData; it has the same length as
    /// outBuff, and slot i belongs to retriever i.
    /// </summary>
    NamedLogItem[] inBuff;
    /// <summary>
    /// Snapshot the readers see, refreshed only by CopyBuffer; the array object itself is the lock
    /// shared by CopyBuffer, the GetDataItem overloads and GetDataStringLists.
    /// </summary>
    NamedLogItem[] outBuff;

    /// <summary>
    /// Position in this list is the item's index in both buffers and in nameMap and unitMap.
    /// </summary>
    List<DataRetriever> retriever = new List<DataRetriever>();
    /// <summary>
    /// Bit-mask lists chosen by maskIndex in TypedDataWaitingCallback; each uint covers 32
    /// consecutive retrievers.
    /// </summary>
    List<List<uint>> logItemsListList = new List<List<uint>>();
    /// <summary>
    /// Rows queued by CopyBuffer and drained by GetDataStringLists; it keeps growing until drained.
    /// </summary>
    Queue<List<string>> dataQueue = new Queue<List<string>>();
    /// <summary>
    /// Maps a name to its slot; a repeated name points at the most recent registration.
    /// </summary>
    SortedDictionary<string, int> indexerMap = new SortedDictionary<string, int>();
    SortedDictionary<int, string> nameMap = new SortedDictionary<int, string>();
    SortedDictionary<int, string> unitMap = new SortedDictionary<int, string>();

    DataRetrievedHandler drHandler;
    DataRetrievedHandler dtHandler;
    TypedDataRetrievedHandler tdrHandler;


    /// <summary>
    /// One flag per channel, 0 and 1, set through the RetrievingChannel indexer and tested by
    /// TypedDataWaitingCallback.
    /// </summary>
    private bool[] retrievingChannelData;
    /// <summary>
    /// Created when the Grabbing count first rises above zero and nulled when it returns to zero;
    /// the polling loops compare it with their own copy to notice the teardown.
    /// </summary>
    AutoResetEvent signalThreadEvent;


    public DataGrabber()
    {
        grabbing = false;
        grabbingCount = 0;
        periodic = false;
        retrievalPeriod = -1;
        lastChannel = UInt32.MaxValue;
        datacount = 1;
        storedata = true;
        
        retrievingChannelData = new bool[2];
        // With no buffer yet, N is 0, so both buffers start with exactly 16 empty slots.
        ResizeInoutArray(16);
    }


    /// <summary>
    /// Detaches every retriever's setter so no further TransferData writes land in the buffers,
    /// then drops all references; the retrievers themselves are not disposed on this path.
    /// </summary>
    void DisposeManaged()
    {
    foreach (DataRetriever item in retriever) 
    {
      if (item is LongValRetriever)
      {
        (item as LongValRetriever).Setter = null;
      }
      else if (item is FloatValRetriever)
      { 
        (item as FloatValRetriever).Setter = null;
      }
      else if (item is DoubleValRetriever)
      { 
        (item as DoubleValRetriever).Setter = null;
      }
      else {
        (item as StringValRetriever).Setter = null;
      };
    };
    

    retriever.Clear();
    logItemsListList.Clear();
    inBuff = null;
    outBuff = null;
    drHandler = null;
    dtHandler = null;
    tdrHandler = null;
    retrievingChannelData = null;
    signalThreadEvent = null;
    }

    /// <summary>
    /// Same teardown as DisposeManaged, reached through Dispose(false).
    /// </summary>
    void DisposeUnManaged()
    {
     foreach (DataRetriever item in retriever) 
    {     
      if (item is LongValRetriever)
      {
        (item as LongValRetriever).Setter = null;
      }
      else if (item is FloatValRetriever)
      { 
        (item as FloatValRetriever).Setter = null;
      }
      else if (item is DoubleValRetriever)
      { 
        (item as DoubleValRetriever).Setter = null;
      }
      else {
        (item as StringValRetriever).Setter = null;
      };
    
      // Unlike DisposeManaged, this path also disposes each retriever that implements IDisposable
      // after detaching its setter.
      if (item is IDisposable)
      {
        (item as IDisposable).Dispose();
      };
    };

    


    retriever.Clear();
    logItemsListList.Clear();
    inBuff = null;
    outBuff = null;
    drHandler = null;
    dtHandler = null;
    tdrHandler = null;
    retrievingChannelData = null;
    signalThreadEvent = null;
    }
    

    /// <summary>
    /// Signals the background wait and blocks the caller, polling every 100 ms, until WaitProc has
    /// finished a Grabem pass and set getComplete, or grabbing has stopped and so cleared the event.
    /// Does nothing when no wait is registered, because Grabbing has never been set above zero.
    /// </summary>
    public void DataWaitingCallback()
    {
        // MaxValue makes the raise_trecHandler call at the end of this pass a no-op, so a plain
        // wait never raises a channel event.
        lastChannel = UInt32.MaxValue;
        // Local copy, because the Grabbing setter can null the field from another thread; the loop
        // ends once the field no longer holds this same event.
        AutoResetEvent wait = signalThreadEvent;
        if (wait != null)
        {
            // Cleared before Set so that a true left over from an earlier pass cannot end this
            // wait early.
            getComplete = false;
            wait.Set();
            if (!getComplete)
            {
                do
                {
                    Thread.Sleep(100);
                } while (!getComplete && signalThreadEvent == wait);
            }
        }

    }


    /// <summary>
    /// Forces a pass for one channel, but only when that channel's flag is set and a retrieved or
    /// channel handler is subscribed. If a mask list exists at maskIndex, it first turns those
    /// masks into per-retriever Operational flags and records the channel so the pass raises
    /// trecHandler. It then signals and blocks as DataWaitingCallback does.
    /// </summary>
    public void TypedDataWaitingCallback(uint maskIndex)
    {
        lastChannel = UInt32.MaxValue;
        // The channel is the low bit of maskIndex, while the mask list is picked by the whole
        // value: maskIndex 3 selects list 3 on channel 1.
        int index = (int)maskIndex & 1;
        if (retrievingChannelData[index])
        {
            if (drHandler != null || tdrHandler != null)
            {
                // Without a list at maskIndex the pass still runs, but lastChannel stays MaxValue,
                // so no channel event is raised.
                if (logItemsListList.Count > maskIndex)
                {
                    uint mask;
                    int j;
                    lastChannel = (uint)index;
                    List<Boolean> itemsLogging = new List<bool>();

                    // Each word yields 32 flags, least significant bit first, so bit k of word w
                    // sets retriever 32*w+k; a list {5} turns on retrievers 0 and 2 and turns off
                    // 1 and 3 to 31.
                    foreach (uint item in logItemsListList[(int)maskIndex])
                    {
                        j = (int)item;
                        // Exactly 32 iterations, so each bit is read once before it shifts out,
                        // and the sign bits that the int shift brings in are never read.
                        for (mask = 32; mask > 0; mask--)
                        {
                            itemsLogging.Add((j & 1) != 0);
                            j >>= 1;
                        }
                    }
                    ItemsLogging = itemsLogging;
                }
                AutoResetEvent wait = signalThreadEvent;
                if (wait != null)
                {
                    getComplete = false;
                    wait.Set();
                    if (!getComplete)
                    {
                        do
                        {
                            Thread.Sleep(100);
                        } while (!getComplete && signalThreadEvent == wait);
                    }
                }

            }
        }
    }


    /// <summary>
    /// Appends a retriever, wires its setter to SetInbuffItem by its concrete type, grows the
    /// buffers if needed and records the name and units; it returns the new slot index. Holding
    /// lock(this) keeps the registration from interleaving with a Grabem pass.
    /// </summary>
    public int AddNamedItem(string name, string units, DataRetriever item)
    {
        int index = -1;
        lock (this)
        {

            int type = 0, idx;

            idx = retriever.Count;

            if (item is LongValRetriever)
            {
                (item as LongValRetriever).Setter = SetInbuffItem;
                type = (int)NamedLogItem.ValTypes.l_Val;
            }
            else if (item is FloatValRetriever)
            {
                (item as FloatValRetriever).Setter = SetInbuffItem;
                type = (int)NamedLogItem.ValTypes.f_Val;
            }
            else if (item is DoubleValRetriever)
            {
                (item as DoubleValRetriever).Setter = SetInbuffItem;
                type = (int)NamedLogItem.ValTypes.d_Val;
            }
            else {
                (item as StringValRetriever).Setter = SetInbuffItem;
                type = (int)NamedLogItem.ValTypes.s_Val;
            };
            retriever.Add(item);
            // Grows only when the count passes the buffer length: the 17th item on a 16-slot
            // buffer doubles it to 32.
            ResizeInoutArray(retriever.Count);

            index = retriever.Count - 1;
            // The type is stamped on inBuff only; outBuff gets it at the next CopyBuffer, so the
            // name-based GetDataItem overloads return false for this item until a pass has run.
            inBuff[index].type = (sbyte)type;
            item.Index = index;
            // Overwrites any earlier slot for the same name; the older index keeps its nameMap
            // entry.
            indexerMap[name] = index;
            nameMap[index] = name;
            unitMap[index] = units;
        }
        
        return index;
    }

	/// <summary>
	/// Replaces the retriever at an existing slot and rebinds the name to it; the index must
	/// already be in use, so no resize is needed. Units are left as they were.
	/// </summary>
	public bool AddIndexedItem(string name, DataRetriever item, int index)
    {
        bool bSuccess = false;
        lock (this)
        {
            if (index < retriever.Count)
            {
                int type = 0, idx;

                idx = retriever.Count;

                // As in AddNamedItem, anything that is not a long, float or double retriever is
                // cast to StringValRetriever.
                if (item is LongValRetriever)
                {
                    (item as LongValRetriever).Setter = SetInbuffItem;
                    type = (int)NamedLogItem.ValTypes.l_Val;
                }
                else if (item is FloatValRetriever)
                {
                    (item as FloatValRetriever).Setter = SetInbuffItem;
                    type = (int)NamedLogItem.ValTypes.f_Val;
                }
                else if (item is DoubleValRetriever)
                {
                    (item as DoubleValRetriever).Setter = SetInbuffItem;
                    type = (int)NamedLogItem.ValTypes.d_Val;
                }
                else {
                    (item as StringValRetriever).Setter = SetInbuffItem;
                    type = (int)NamedLogItem.ValTypes.s_Val;
                };

                retriever[index] = item;
                inBuff[index].type = (sbyte)type;
                item.Index = index;
                indexerMap[name] = index;
                nameMap[index] = name;
                bSuccess = true;
            }
        };
        return bSuccess;
    }


    /// <summary>
    /// Reads one retriever's Operational flag; an index at or beyond the count gives false. It is
    /// guarded by lock(retriever), which is separate from the lock(this) that Grabem holds.
    /// </summary>
    public bool get_ItemLogging(int idx)
    {
        bool bLogging = false;
        if (idx < retriever.Count)
        {
            lock (retriever)
            {
                bLogging = retriever[idx].Operational;
            }
        }
        return bLogging;
    }


    /// <summary>
    /// An index at or beyond the count is ignored.
    /// </summary>
    public void set_ItemLogging(int idx, bool logging)
    {
        if (idx < retriever.Count)
        {
            lock (retriever)
            {
                retriever[idx].Operational = logging;
            }
        }
    }


    /// <summary>
    /// Operational flags in retriever order; they decide which items the string readers fill in.
    /// </summary>
    public List<bool> ItemsLogging
    {
        get
        {
            List<bool> loggingList = new List<bool>();
            lock (retriever)
            {
                int i, j = retriever.Count;
                for (i = 0; i < j; i++)
                    loggingList.Add(retriever[i].Operational);
            }
            return loggingList;
        }
        set
        {
            lock (retriever)
            {
                // Applies only up to the shorter length: five flags on eight retrievers change
                // only retrievers 0 to 4, and the rest keep their flags.
                int i, j = retriever.Count, k = value.Count;
                for (i = 0; i < j && i < k; i++)
                    retriever[i].Operational = value[i];
            }
        }
    }

    public void AddLogItemsList(List<uint> itemsList)
    {
        // The position the list lands at is the maskIndex that TypedDataWaitingCallback uses to
        // find it; the list is kept by reference, so later changes by the caller are seen.
        logItemsListList.Add(itemsList);
    }

    public bool GetItemName(int index, ref string name)
    {
        bool bRet = false;

        // On a missing index, name is left untouched and false is returned.
        if (nameMap.ContainsKey(index))
        {
            name = nameMap[index];
            bRet = true;
        }
        return bRet;
    }

    public bool GetItemUnits(int index, ref string units)
    {
        bool bRet = false;

        if (unitMap.ContainsKey(index))
        {
            units = unitMap[index];
            bRet = true;
        }
        return bRet;
    }


    public void KillGrabbing()
    {
        // Forcing the count to 1 before decrementing drops every outstanding request at once, so a
        // count of 3 goes straight to 0, which tears the wait down.
        grabbingCount = 1;
        Grabbing = false;
    }

    /// <summary>
    /// Reference-counted switch: each true adds one, each false removes one down to zero, and the
    /// getter reports whether the count is above zero.
    /// </summary>
    public bool Grabbing
    {
        get
        {
            return grabbing;
        }
        set
        {
            int tempGrabbingCount;
            if (value)
                grabbingCount++;
            else
            {
                tempGrabbingCount = grabbingCount;
                // The count stops at zero, so a false with no outstanding request leaves it there.
                if (tempGrabbingCount > 0) grabbingCount = tempGrabbingCount - 1;
            }
            tempGrabbingCount = grabbingCount;
            grabbing = tempGrabbingCount > 0 ? true : false;
            if (tempGrabbingCount > 0)
            {
                // Only the first rise above zero registers a wait, using the retrievalPeriod
                // current at that moment.
                if (signalThreadEvent == null)
                {
                    signalThreadEvent = new AutoResetEvent(false);
                    DataGrabberTaskInfo dgti = new DataGrabberTaskInfo();
                    dgti.parent = this;
                    dgti.otherInfo = "ETO DataGrabber task";
                    // Not execute-once, so WaitProc runs on every timeout and every Set until the
                    // handle is unregistered; the handle is stored in the state object after
                    // registration returns.
                    dgti.handle = ThreadPool.RegisterWaitForSingleObject(
                        signalThreadEvent, // event wait handle
                        new WaitOrTimerCallback(DataGrabber.WaitProc), // callback method
                        dgti, // state information
                        retrievalPeriod,     // timeout interval in milliseconds
                        false               // don't execute only once
                    );
                }
            }
            else
            {
                // On reaching zero, Set wakes WaitProc one last time; seeing grabbing false, it
                // unregisters the handle. Nulling the field lets waiting callers stop polling and
                // lets the next rise register a fresh wait.
                AutoResetEvent wait = signalThreadEvent;
                if (wait != null)
                {
                    wait.Set();
                    signalThreadEvent = null;
                }
            }
        }
    }

    public bool Periodic
    {
        get
        {
            return periodic;
        }
        set
        {
            periodic = value;
        }
    }

    public int Period
    {
        set
        {
            // Clamped to at least 100 ms: 50 becomes 100, 250 stays 250. Only a wait registered
            // after this takes the new value.
            if (value > 100)
                retrievalPeriod = value;
            else
                retrievalPeriod = 100;
        }
    }

	/// <summary>
	/// Looks the name up, checks the slot type in outBuff and defers to the index overload; an
	/// unknown name or a type mismatch returns false and leaves sVal unchanged.
	/// </summary>
	public bool GetDataItem(string name, ref string sVal)
    {
        bool bRet = false;
        int type, idx;
        if (indexerMap.ContainsKey(name))
        {
            idx = indexerMap[name];
            type = 0;
            lock (outBuff)
            {
                type = outBuff[idx].type;
            };
            if (type == (sbyte)NamedLogItem.ValTypes.s_Val)
            { bRet = GetDataItem(idx, ref sVal); };
        }
        return bRet;
    }

    /// <summary>
    /// Same lookup as the string overload; the value is written through dVal only when the slot
    /// holds a d_Val, so dVal must point at writable memory.
    /// </summary>
    public unsafe bool GetDataItem(string name, double* dVal)
    {
        bool bRet = false;
        int type, idx;
        if (indexerMap.ContainsKey(name))
        {
            idx = indexerMap[name];
            type = 0;
            lock (outBuff)
            {
                type = outBuff[idx].type;
            };
            if (type == (sbyte)NamedLogItem.ValTypes.d_Val)
            { bRet = GetDataItem(idx, dVal); };
        }
        return bRet;
    }

    /// <summary>
    /// Same pattern for f_Val slots.
    /// </summary>
    public unsafe bool GetDataItem(string name, float* fVal)
    {
        bool bRet = false;
        int type, idx;
        if (indexerMap.ContainsKey(name))
        {
            idx = indexerMap[name];
            type = 0;
            lock (outBuff)
            {
                type = outBuff[idx].type;
            };
            if (type == (sbyte)NamedLogItem.ValTypes.f_Val)
            { bRet = GetDataItem(idx, fVal); };
        }
        return bRet;
    }

    /// <summary>
    /// Same pattern for l_Val slots, whose value is an int.
    /// </summary>
    public unsafe bool GetDataItem(string name, int* lVal)
    {
        bool bRet = false;
        int type, idx;
        if (indexerMap.ContainsKey(name))
        {
            idx = indexerMap[name];
            type = 0;
            lock (outBuff)
            {
                type = outBuff[idx].type;
            };
            if (type == (sbyte)NamedLogItem.ValTypes.l_Val)
            { bRet = GetDataItem(idx, lVal); };
        }
        return bRet;
    }

	/// <summary>
	/// Copies the value whenever the type matches, but returns the slot's goodValue, so false can
	/// come back with a value already written.
	/// </summary>
	public bool GetDataItem(int index, ref string sVal)
    {
        bool bRet = true;
        lock (outBuff)
        {
            NamedLogItem[] outBuffLocal = outBuff;
            if (index < outBuffLocal.Length && outBuffLocal != null)
            {
                NamedLogItem item = outBuffLocal[index];
                if (item.type == (sbyte)NamedLogItem.ValTypes.s_Val)
                {
                    sVal = item.sVal;
                    bRet = item.goodValue;
                }
                else bRet = false;
            }
            else bRet = false;
        };
        return bRet;
    }

    /// <summary>
    /// Works like the string overload, writing through dVal; the result is the good flag read from
    /// outBuff under the same lock.
    /// </summary>
    public unsafe bool GetDataItem(int index, double* dVal)
    {
        bool bRet = true;
        lock (outBuff)
        {
            NamedLogItem[] outBuffLocal = outBuff;
            if (index < outBuffLocal.Length && outBuffLocal != null)
            {
                NamedLogItem item = outBuffLocal[index];
                if (item.type == (sbyte)NamedLogItem.ValTypes.d_Val)
                {
                    *dVal = item.dVal;
                    bRet = outBuff[index].goodValue;
                }
                else bRet = false;
            }
            else bRet = false;
        };
        return bRet;
    }

    public unsafe bool GetDataItem(int index, float* fVal)
    {
        bool bRet = true;
        lock (outBuff)
        {
            NamedLogItem[] outBuffLocal = outBuff;
            if (index < outBuffLocal.Length && outBuffLocal != null)
            {
                NamedLogItem item = outBuffLocal[index];
                if (item.type == (sbyte)NamedLogItem.ValTypes.f_Val)
                {
                    *fVal = item.fVal;
                    bRet = outBuff[index].goodValue;
                }
                else bRet = false;
            }
            else bRet = false;
        }
        return bRet;
    }

    public unsafe bool GetDataItem(int index, int* lVal)
    {
        bool bRet = true;
        lock (outBuff)
        {
            NamedLogItem[] outBuffLocal = outBuff;
            if (index < outBuffLocal.Length && outBuffLocal != null)
            {
                NamedLogItem item = outBuffLocal[index];
                if (item.type == (sbyte)NamedLogItem.ValTypes.l_Val)
                {
                    *lVal = item.lVal;
                    bRet = outBuff[index].goodValue;
                }
                else bRet = false;
            }
            else bRet = false;
        }
        return bRet;
    }


    /// <summary>
    /// Appends one string per retriever to dataList in index order. The string is empty for a
    /// non-operational item, a value not marked good, or a float that Module1._isnan flags;
    /// otherwise it is the value as text in the current culture. A slot of unknown type stops the
    /// loop with false and keeps the strings already added. It takes no lock itself; CopyBuffer
    /// calls it while holding outBuff.
    /// </summary>
    public bool GetDataStringList(List<string> dataList)
    {
        bool bRet = true;
        sbyte type;
        // A null list is replaced by a local one, so the caller receives nothing in that case.
        if (dataList == null) dataList = new List<string>();
        try
        {
            int j, i = retriever.Count;
            for (j = 0; j < i; ++j)
            {
                NamedLogItem[] outBuffLocal = outBuff;
                if (j >= outBuffLocal.Length || outBuffLocal == null)
                {
                    bRet = false;
                    break;
                }
                else
                {
                    if (retriever[j].Operational)
                    {
                        NamedLogItem item = outBuff[j];
                        if (item.goodValue)
                        {
                            type = item.type;
                            if (type == (sbyte)NamedLogItem.ValTypes.l_Val)
                                dataList.Add(string.Format("{0:D}", item.lVal));
                            else if (type == (sbyte)NamedLogItem.ValTypes.f_Val)
                            {   
                                if (Module1._isnan(item.fVal) != 0) dataList.Add("");
                                else {  float f = outBuff[j].fVal; dataList.Add(f.ToString());}
                            }
                            else if (type == (sbyte)NamedLogItem.ValTypes.d_Val)
                            { double  d = item.dVal; dataList.Add(d.ToString());}
                            else if (type == (sbyte)NamedLogItem.ValTypes.s_Val)
                                dataList.Add(item.sVal);
                            else
                            {
                                bRet = false;
                                break;
                            }
                        }
                        else dataList.Add("");
                    }
                    else dataList.Add("");
                }
            }
        }
        finally
        {
        };
        GC.KeepAlive(this);
        return bRet;
    }

    /// <summary>Gets all stored data string lists. </summary>

    public bool GetDataStringLists(Queue<List<string>> dataLists)
    {
        // Locks on the same object as CopyBuffer, so a row cannot be enqueued while the queue
        // is being drained; the lock taken is the one released, even if the buffers are resized.
        NamedLogItem[] lockedBuff = outBuff;
        try
        {
            Monitor.Enter(lockedBuff);
            // Moves rows oldest first and leaves dataQueue empty; the result is true in every
            // case.
            while (dataQueue.Count > 0)
            {
                dataLists.Enqueue(dataQueue.Dequeue());
            }
        }
        finally
        {
            Monitor.Exit(lockedBuff);
        }
        return true;
    }



    /// <summary>
    /// Builds one line over all retrievers from outBuff, writing longs and floats as text: long 5,
    /// a non-operational item and float 1.5 give "5,,1.5". An operational double or string item
    /// ends the string after that field's comma and returns false. It holds lock(this), as Grabem
    /// does, so it never reads a snapshot halfway through a pass.
    /// </summary>
    public bool GetDataString(ref string data, bool includeBlanks)
    {
        bool bRet = true;
        data = "";
        lock (this)
        {
            int i, j = retriever.Count;
            sbyte type;
            for (i = 0; i < j; ++i)
            {
                NamedLogItem[] outBuffLocal = outBuff;
                if (i >= outBuffLocal.Length || outBuffLocal == null)
                {
                    bRet = false;
                    break;
                }
                else
                {
                    // Every item after the first is preceded by a comma; a non-operational item
                    // leaves its field blank.
                    if (i > 0) data = string.Format("{0:G},", data);

                    if (retriever[i].Operational)
                    {
                        NamedLogItem item = outBuff[i];
                        type = item.type;
                        if (type == (sbyte)NamedLogItem.ValTypes.l_Val)
                            data = string.Format("{0:G}{1:D}", data, item.lVal);
                        else if (type == (sbyte)NamedLogItem.ValTypes.f_Val)
                        {
                            float fVal = item.fVal;
                            data = string.Format("{0:G}{1:G}", data, fVal.ToString());
                        }
                        else
                        {
                            bRet = false;
                            break;
                        }
                    }
                }
            }
        }
        return bRet;
    }

    /// <summary>Occurs when a data item has been retrieved. </summary>
    public event DataRetrievedHandler retrievedHandler
    {
        // Each subscription raises the Grabbing count by one and each removal lowers it, so the
        // first subscriber starts the thread-pool wait and removing the last one stops it.
        add
        {
            Grabbing = true;
            drHandler = (DataRetrievedHandler)Delegate.Combine(drHandler, value);
        }
        remove
        {
            Grabbing = false;
            drHandler = (DataRetrievedHandler)Delegate.Remove(drHandler, value);
        }
    }

    /// <summary>Raises the retrievedHandler event. </summary>
	public void raise_retrievedHandler() { DataRetrievedHandler handler = drHandler; if (handler != null) handler(); }

    /// <summary>Occurs when new test data is ready for retrieval. </summary>
    public event DataRetrievedHandler transHandler
    {
        // Unlike retrievedHandler, subscribing does not change Grabbing; Grabem does not raise
        // this event, only raise_transHandler does.
        add
        {
            dtHandler = (DataRetrievedHandler)Delegate.Combine(dtHandler, value);
        }
        remove
        {
            dtHandler = (DataRetrievedHandler)Delegate.Remove(dtHandler, value);
        }
    }

    /// <summary>Raises the transHandler event. </summary>
	public void raise_transHandler() { DataRetrievedHandler handler = dtHandler; if (handler != null) handler(); }


    /// <summary>Occurs when a configured data channel contains new test data. </summary>
    public event TypedDataRetrievedHandler trecHandler
    {
        // Subscribing does not start grabbing; Grabem raises this event through raise_trecHandler
        // with lastChannel.
        add
        {
            tdrHandler = (TypedDataRetrievedHandler)Delegate.Combine(tdrHandler, value);
        }
        remove
        {
            tdrHandler = (TypedDataRetrievedHandler)Delegate.Remove(tdrHandler, value);
        }
    }

    /// <summary>Raises the trecHandler event. </summary>
    public void raise_trecHandler(uint channel)
    {
        // Copied first so that an unsubscribe on another thread cannot null it between the test
        // and the call.
        TypedDataRetrievedHandler handler = tdrHandler; 
        if (handler != null)
        {
            // Only channels 0 and 1 are raised; the MaxValue that lastChannel holds for no channel
            // is dropped here.
            if (channel == 0 || channel == 1)
            {
                handler(channel);
            }
        }
    }
    

    /// <summary>
    /// Exposed under the name RetrievingChannel to languages that use named indexers; only 0 and 1
    /// are valid, and anything else throws from the two-element array.
    /// </summary>
    [System.Runtime.CompilerServices.IndexerName("RetrievingChannel")]
    public bool this[int ch]
    {
        get { return retrievingChannelData[ch]; }
        set { retrievingChannelData[ch] = value; }
    }

    /// <summary>
    /// Passes per Grabem. With StoreData on, Datacount 3 queues three rows per wake, and 0 runs no
    /// transfer but still raises the events.
    /// </summary>
    public int Datacount
    {
        get { return datacount; }
        set { datacount = value; }
    }

    public bool StoreData
    {
        get { return storedata; }
        set { storedata = value; }
    }

    /// <summary>
    /// Thread-pool callback. A timeout grabs without touching getComplete; a signal while grabbing
    /// grabs and then sets getComplete to release the polling caller; a signal after grabbing has
    /// stopped unregisters the wait.
    /// </summary>
    static void WaitProc(object state, bool timedOut)
    {
      if (timedOut)
      {  
         ((DataGrabberTaskInfo) state).parent.Grabem(); 
      }
      else
      {
          DataGrabber parent = ((DataGrabberTaskInfo) state).parent;
          if (parent.grabbing)
          {
              parent.Grabem();
              ((DataGrabberTaskInfo)state).parent.getComplete = true;
          }
          else
          {
            RegisteredWaitHandle handle = ((DataGrabberTaskInfo) state).handle;
            // The handle is filled in only after registration returns, so the check covers a
            // callback that arrives before that.
            if (handle != null) handle.Unregister(null);
          }
      }
    }

    /// <summary>
    /// One wake of the wait: under lock(this), Datacount times, every retriever transfers its data
    /// into inBuff and the result is copied to outBuff. Events are raised after the lock is
    /// released, so subscriber code does not run while it is held.
    /// </summary>
    void Grabem()
    {   
        lock (this)
        {
            for(int i = 0; i < datacount; i++)
            {
                for (int j = 0; j < retriever.Count; j++)
                {
                    retriever[j].TransferData();
                }
                CopyBuffer();
            }
        }
        raise_retrievedHandler();
        raise_trecHandler(lastChannel);
    }

    /// <summary>
    /// Setter registered by AddNamedItem to store a string value in the input buffer.
    /// </summary>
    /// <param name="index">Index for the item.</param>
    /// <param name="sVal">Value to be stored.</param>
    /// <param name="good">true if the item has a valid value.</param>
    /// <returns>true if the item exists.</returns>
	bool SetInbuffItem(int index, string sVal, bool good)
    {
        NamedLogItem[] inBuffLocal;
        bool bRet = true;
        try
        {
            // Only the value and the good flag are written; the slot's type was stamped at
            // registration, and readers see the write only after the next CopyBuffer.
            inBuffLocal = inBuff;
            if (index < inBuffLocal.Length)
            {
                inBuffLocal[index].sVal = sVal;
                inBuff[index].goodValue = good;
            }
            else bRet = false;
        }
        finally
        {
        }
        return bRet;
    }

    /// <summary>
    /// Setter registered by AddNamedItem to store a double value in the input buffer.
    /// </summary>
    /// <param name="index">Index for the item.</param>
    /// <param name="dVal">Value to be stored.</param>
    /// <param name="good">true if the item has a valid value.</param>
    /// <returns>true if the item exists.</returns>
	bool SetInbuffItem(int index, double dVal, bool good)
    {
        NamedLogItem[] inBuffLocal;
        bool bRet = true;
        try
        {
            inBuffLocal = inBuff;
            if (index < inBuffLocal.Length)
            {
                inBuffLocal[index].dVal = dVal;
                inBuff[index].goodValue = good;
            }
            else bRet = false;
        }
        finally
        {
        }
        return bRet;
    }

    /// <summary>
    /// Setter registered by AddNamedItem to store a float value in the input buffer.
    /// </summary>
    /// <param name="index">Index for the item.</param>
    /// <param name="fVal">Value to be stored.</param>
    /// <param name="good">true if the item has a valid value.</param>
    /// <returns>true if the item exists.</returns>
	bool SetInbuffItem(int index, float fVal, bool good)
    {
        NamedLogItem[] inBuffLocal;
        bool bRet = true;
        try
        {
            inBuffLocal = inBuff;
            if (index < inBuffLocal.Length)
            {
                inBuffLocal[index].fVal = fVal;
                inBuff[index].goodValue = good;
            }
            else bRet = false;
        }
        finally
        {
        }
        return bRet;
    }

    /// <summary>
    /// Setter registered by AddNamedItem to store an integer value in the input buffer.
    /// </summary>
    /// <param name="index">Index for the item.</param>
    /// <param name="lVal">Value to be stored.</param>
    /// <param name="good">true if the item has a valid value.</param>
    /// <returns>true if the item exists.</returns>
	bool SetInbuffItem(int index, int lVal, bool good)
    {
        NamedLogItem[] inBuffLocal;
        bool bRet = true;
        try
        {
            inBuffLocal = inBuff;
            if (index < inBuffLocal.Length)
            {
                inBuffLocal[index].lVal = lVal;
                inBuff[index].goodValue = good;
            }
            else bRet = false;
        }
        finally
        {
        }
        return bRet;
    }

    /// <summary>The data grabber is copying the new data to the output buffer.</summary>
    void CopyBuffer()
    {
        try
        {
            // Locks the outBuff array itself, the same object that the typed getters and
            // GetDataStringLists lock.
            Monitor.Enter(outBuff);

            // Copies field by field into outBuff's own objects, so outBuff never shares an object
            // with inBuff, and later setter writes stay invisible until the next copy.
            for (int i = 0; i < inBuff.Length; i++)
            {
                outBuff[i].op_Assign(inBuff[i]);
            }
            // A new list for every pass, so each queued row is independent of the next.
            List<string> temp = new List<string>();
            if (storedata)
            {
                GetDataStringList(temp);
                dataQueue.Enqueue(temp);
            }
        }
        finally
        {
            Monitor.Exit(outBuff);
        }
    }

    /// <summary>
    /// Grows both buffers to the larger of twice the current length and size, only when size
    /// exceeds the current length; it never shrinks. With 16 slots, size 17 gives 32, size 40 gives
    /// 40, and size 10 changes nothing.
    /// </summary>
    void ResizeInoutArray(int size)
    {
        int idx;
        int N = 0, newN;
        if (inBuff != null) N = inBuff.GetLength(0);
        newN = N * 2;
        int nSize;
        if (size <= newN)
            nSize = newN;
        else
            nSize = size;

        newN = nSize;

        if (size > N) 
        {
            // Array.Resize keeps the existing slot objects, so types already stamped survive; only
            // the new null slots are filled below.
            Array.Resize(ref inBuff, newN);
            Array.Resize(ref outBuff, newN);
            idx = 0;
            if (0 < newN)
            {
                do
                {
                    if (inBuff[idx] == null)
                        inBuff[idx] = new NamedLogItem();
                    if (outBuff[idx] == null)
                        outBuff[idx] = new NamedLogItem();
                    ++idx;
                }
                while (idx < newN);
            };
        }
    }



    [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()]
    protected virtual void Dispose(bool disposing)
    {
        // Ends the wait first, so no later timeout grabs into the released buffers.
        KillGrabbing();
        // true comes from Dispose() and leads to DisposeManaged; false leads to DisposeUnManaged,
        // which also disposes the retrievers.
        if (disposing)
        {
            DisposeManaged();
        }
        else {
            DisposeUnManaged();
        };
    }


    public void Dispose()
    {
        // Dispose(True) is called by the client and the managed and unmanaged 
        // resources are disposed.
        Dispose(true);
        // Keep the finalizer from being called.
        GC.SuppressFinalize(this);
    }
}

/// <summary>
/// State object for a thread-pool wait whose parent is an ACT_HW; its layout matches
/// DataGrabberTaskInfo.
/// </summary>
internal class ACTModulePollingTaskInfo
{
  public RegisteredWaitHandle handle = null;
  public ACT_HW parent = null;
  public string otherInfo = "default";
}

/// <summary>
/// State passed to WaitProc: the owning grabber and the handle that WaitProc unregisters once
/// grabbing has stopped.
/// </summary>
internal class DataGrabberTaskInfo
{
  public RegisteredWaitHandle handle = null;
  public DataGrabber parent = null;
  public string otherInfo = "default";
}
/// <summary>
/// One buffer slot: type selects which of lVal, fVal, dVal or sVal holds the value, and goodValue
/// is the flag the retriever's setter supplied.
/// </summary>
internal class NamedLogItem
{
    public string name;
    public sbyte type;
    public int lVal;
    public float fVal;
    public double dVal;
    public bool goodValue;
    public string sVal;
    public bool grabbing;


    /// <summary>
    /// Copies every field from nli into this object and returns this; CopyBuffer uses it so that
    /// the two buffers keep separate objects.
    /// </summary>
    public NamedLogItem op_Assign(NamedLogItem nli)
    {
        name = nli.name;
        type = nli.type;
        lVal = nli.lVal;
        fVal = nli.fVal;
        dVal = nli.dVal;
        sVal = nli.sVal;
        goodValue = nli.goodValue;
        grabbing = nli.grabbing;
        return this;
    }


    /// <summary>
    /// No member is zero, so a fresh slot's type 0 matches none of them and every typed getter
    /// returns false for it.
    /// </summary>
    public enum ValTypes : sbyte
    {
        l_Val = 1,
        f_Val = 2,
        d_Val = 3,
        s_Val = 4
    };

}

/// <summary>
/// Reads values for a section and key through Module1's profile functions, always against the file
/// name given at construction.
/// </summary>
internal class IniFile
{
    string strFilename;
    public IniFile(string filename) { strFilename = filename; }


    public string Filename { get { return strFilename; } }


    /// <summary>
    /// The default is passed as 1 or 0, and any nonzero result reads as true.
    /// </summary>
    public bool GetValue(string section, string key, bool defaultBool)
    {
        int defaultInt;
        int retInt;
        if (defaultBool)
            defaultInt = 1;
        else
            defaultInt = 0;
        retInt = Module1.GetPrivateProfileInt(section, key, defaultInt, strFilename);
        bool retBool;
        if (retInt == 0)
            retBool = false;
        else
            retBool = true;
        GC.KeepAlive(this);
        return retBool;
    }

    public int GetValue(string section, string key, int defaultInt)
    {
        int retVal;
        retVal = Module1.GetPrivateProfileInt(section, key, defaultInt, strFilename);
        GC.KeepAlive(this);
        return retVal;
    }

    /// <summary>
    /// Reads into a 1024-byte buffer and decodes exactly the returned count as ASCII, so bytes
    /// above 127 come back as '?'.
    /// </summary>
    public string GetValue(string section, string key, string defaultStr)
{
    byte[] bufferArray = new byte[1024];
    int count;
    count = Module1.GetPrivateProfileString(section, key, defaultStr, bufferArray, 1024, strFilename);
    ASCIIEncoding ae = new ASCIIEncoding();
    string retStr = ae.GetString(bufferArray, 0, count);
    GC.KeepAlive(this);
    return retStr;
} 
    public void WriteValue(string section, string key, bool value)
    {
    }
    public void WriteValue(string section, string key, int value)
{
} 
    public void WriteValue(string section, string key, string value)
{
} 
}
