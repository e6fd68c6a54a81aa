/*
 * Holds SROM programming values per node and SROM number as tables of named entries, and answers
 * typed lookups against them. Each public query builds the composite index nodeId*10+sromNo
 * through GetSromItems, upper-cases the key, and checks the entry's stored type code before
 * copying a value out. A query succeeds only when the table, key and type code all match.
 * Otherwise it returns false and leaves the output untouched.
 */
using System;
using System.Collections.Generic;
using static VELDADEX_Core.HWControl.NodeVars9RCMWrapper;

/// <summary>
/// Store SROM programming values for future reporting for ICD, FCD, etc.
/// </summary>
class SromManager
{
    private QdCan pCan;

    /// <summary>
    /// The outer key is the composite index nodeId*10+sromNo, and the inner key is the entry name.
    /// </summary>
    readonly SortedDictionary<int, SortedDictionary<string, SromDatum>> sromData = new SortedDictionary<int, SortedDictionary<string, SromDatum>>();

    public SromManager()
    {
        pCan = QdCan.Instance();
    }

    public bool SromLoaded(int nodeId, int sromNo)
    {
        bool sromDone = false;

        // Uses the same index as GetSromItems, so node 3 with SROM 2 gives 32.
        if (sromData.ContainsKey((nodeId * 10) + sromNo))
        {
            sromDone = true;
        }
        return sromDone;
    }

    public bool GetKeyValue(int nodeId, int sromNo, string key, ref string keyVal)
    {
        SortedDictionary<string, SromDatum> sromItems = null;
        bool success = false;

        // The key is upper-cased before lookup, so a mixed-case key matches an upper-case entry; a
        // null key throws here.
        key = key.ToUpper();
        sromItems = null;
        if (GetSromItems(nodeId, sromNo, ref sromItems))
        {
            if (sromItems.ContainsKey(key))
            {
                // An entry of any other type yields false, and keyVal keeps the caller's value.
                if (sromItems[key].type == (int)ENodeSromDatumType.NSDT_STRING)
                {
                    keyVal = sromItems[key].strVal;
                    success = true;
                }
            }
        }
        return success;
    }

    public unsafe bool GetKeyValue(int nodeId, int sromNo, string key, float* keyVal)
    {
        SortedDictionary<string, SromDatum> sromItems = null;
        bool success = false;
        int type = 0;

        key = key.ToUpper();
        sromItems = null;
        if (GetSromItems(nodeId, sromNo, ref sromItems))
        {
            if (sromItems.ContainsKey(key))
            {
                type = sromItems[key].type;
                // Both float and double entries are accepted, and the double is narrowed to float,
                // so precision beyond float is lost.
                if ((type == (int)ENodeSromDatumType.NSDT_FLOAT) || (type == (int)ENodeSromDatumType.NSDT_DOUBLE))
                {
                    *keyVal = (float)(sromItems[key].fVal);
                    success = true;
                }
            }
        }
        return success;
    }

    public unsafe bool GetKeyValue(int nodeId, int sromNo, string key, uint* keyVal)
    {
        SortedDictionary<string, SromDatum> sromItems = null;
        bool success = false;

        key = key.ToUpper();
        sromItems = null;
        if (GetSromItems(nodeId, sromNo, ref sromItems))
        {
            if (sromItems.ContainsKey(key))
            {
                // Only UINT entries qualify, and their value is read from ulVal.
                if (sromItems[key].type == (int)ENodeSromDatumType.NSDT_UINT)
                {
                    *keyVal = (uint)(sromItems[key].ulVal);
                    success = true;
                }
            }
        }
        return success;
    }

    public unsafe bool GetKeyValue(int nodeId, int sromNo, string key, int* keyVal)
    {
        SortedDictionary<string, SromDatum> sromItems = null;
        bool success = false;
        int type = 0;

        key = key.ToUpper();
        sromItems = null;
        if (GetSromItems(nodeId, sromNo, ref sromItems))
        {
            if (sromItems.ContainsKey(key))
            {
                type = sromItems[key].type;
                // Every signed integer-like type, including CHAR and BOOL, is read from lVal as an
                // int.
                if ((type == (int)ENodeSromDatumType.NSDT_INT) ||
                     (type == (int)ENodeSromDatumType.NSDT_LONG) ||
                     (type == (int)ENodeSromDatumType.NSDT_SHORT) ||
                     (type == (int)ENodeSromDatumType.NSDT_CHAR) ||
                     (type == (int)ENodeSromDatumType.NSDT_BOOL))
                {

                    *keyVal = sromItems[key].lVal;
                    success = true;
                }
            }
        }
        return success;
    }

    public unsafe bool GetKeyType(int nodeId, int sromNo, string key, int* type)
    {
        SortedDictionary<string, SromDatum> sromItems = null;
        bool success = false;

        key = key.ToUpper();
        sromItems = null;
        if (GetSromItems(nodeId, sromNo, ref sromItems))
        {
            // Reports the raw type code without checking it, so callers can choose the matching
            // GetKeyValue overload.
            if (sromItems.ContainsKey(key))
            {
                *type = sromItems[key].type;
                success = true;
            }
        }
        return success;
    }

    public bool KeyExists(int nodeId, int sromNo, string key)
    {
        bool exists = false;

        key = key.ToUpper();
        // This empty instance is replaced when the table exists, and it is only read otherwise.
        SortedDictionary<string, SromDatum> sromItems = new SortedDictionary<string, SromDatum>();
        if (GetSromItems(nodeId, sromNo, ref sromItems))
        {
            if (sromItems.ContainsKey(key))
            {
                exists = true;
            }
        }

        return exists;
    }


    private bool GetSromItems(int nodeId, int sromNo, ref SortedDictionary<string, SromDatum> sromItems)
    {
        bool success = false;
        int sromIdx;

        // Keys stay distinct only while sromNo is 0 to 9, since node 1 with SROM 12 and node 2
        // with SROM 2 both give 22.
        sromIdx = (nodeId * 10) + sromNo;
        if (sromData.ContainsKey(sromIdx))
        {
            sromItems = sromData[sromIdx];
            success = true;
        }
        return success;
    }


    /// <summary>
    /// One typed entry, where type holds an ENodeSromDatumType code that selects which value field
    /// the GetKeyValue overloads read.
    /// </summary>
    private class SromDatum
    {
        public Int32 type = 0;
        public UInt32 ulVal = 0;
        public Int32 lVal = 0;
        public Double fVal = 0.0;
        public string strVal;

    }
}
