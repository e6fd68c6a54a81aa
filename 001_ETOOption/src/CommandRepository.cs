/*
 * Owns the parameter prototypes made by CommandFactory and maps integer handles from its caller
 * onto them. AddMeasureHandle ties a measure handle to a prototype index. GetClassItem then clones
 * either that prototype or an existing sequence item into a new sequence item whose handle counts
 * up from 1023, and the string, parse and destroy calls find items by that handle. Toolbar handles
 * are recorded per measure handle in a map and an ordered list. Unknown handles generally give 1,
 * -1, null or "**ERROR**" instead of throwing.
 */
using System;
using System.Collections.Generic;


public class CommandRepository : IDisposable
{
        private CommandFactory factory;
        /// <summary>
        /// Measure handle to index into prototypeItem; filled only by AddMeasureHandle.
        /// </summary>
        SortedDictionary<int, int> measureHandleIndex = new System.Collections.Generic.SortedDictionary<int, int>();
        SortedDictionary<int,CommandParamsBase> seqMeasureItem = new System.Collections.Generic.SortedDictionary<int, CommandParamsBase>();
        /// <summary>
        /// Set by the constructor to the number of prototypes the factory supplied, which is 5 with
        /// the factory's current switch.
        /// </summary>
        int prototypeCount = 0;
        SortedDictionary<int, int> toolbarMap = new System.Collections.Generic.SortedDictionary<int, int>();
        /// <summary>
        /// Used before being incremented, so the first item made by GetClassItem gets 1023, the
        /// next 1024, and so on.
        /// </summary>
        int itemHandleCounter = 1023;
        /// <summary>
        /// Prototype index of the last RunSequenceMeasure call that returned 0, or -1 if none has;
        /// MeasureShutdown aborts this one.
        /// </summary>
        int lastCommandRun = -1;
        /// <summary>
        /// Measure handles in the order RecordToolbarHandle received them, read by position in
        /// GetMeasureHandleFromList.
        /// </summary>
        List<int> measureHandleList = new System.Collections.Generic.List<int>();
        List<CommandParamsBase> prototypeItem = new List<CommandParamsBase>();
        List<CommandBase> commandItems = new List<CommandBase>();

        /// <summary>
        /// Requests prototype 0, 1, 2 and onward until the factory returns null. The post-increment
        /// leaves prototypeCount equal to the number collected; with five cases the loop stops at
        /// 5.
        /// </summary>
        public CommandRepository() {
            factory = new CommandFactory();
            CommandParamsBase p = factory.GetPrototype(prototypeCount);
            if (p != null) {
                do {
                    prototypeItem.Add(p);     // note it is the prototype measure params, not the base command params
                    p = factory.GetPrototype(++prototypeCount);
                }
                while(p != null);
            }
        }


        /// <summary>
        /// Returns an empty string for an index at or past prototypeCount.
        /// </summary>
        public string GetMnemonic(int prototypeIndex) {
            string mnemonic = "";
            if (prototypeIndex < prototypeCount) {
                mnemonic = prototypeItem[prototypeIndex].GetMnemonic();
            }
            return ( mnemonic );
        }

        /// <summary>
        /// Returns -1 for a handle never registered through AddMeasureHandle.
        /// </summary>
        public int GetPrototypeIndexFromHandle(int measureHandle) {
            int index = -1;
            if ( measureHandleIndex.ContainsKey(measureHandle) ) {
                index = measureHandleIndex[measureHandle];
            }
            return index;
        }

        public CommandParamsBase GetPrototypeFromHandle(int measureHandle) {
            CommandParamsBase p = null;
            if ( measureHandleIndex.ContainsKey( measureHandle ) ) {
                int index = measureHandleIndex[measureHandle];
                p = prototypeItem[ index ];
            }
            return ( p );
        }

        /// <summary>
        /// Registering the same handle again overwrites its prototype index instead of failing.
        /// </summary>
        public void AddMeasureHandle(int prototypeIndex, int measureHandle) {
                measureHandleIndex[measureHandle] = prototypeIndex;
        }

        /// <summary>
        /// Makes a new sequence item and returns its handle. The source is the existing item for
        /// hSeqMeasure if that handle is known, otherwise the prototype for measureHandle. A new
        /// item is made only when measureHandle is registered; if it is not, the result is
        /// hSeqMeasure when that item exists, else 1. Example: measureHandle 7 maps to prototype 2
        /// and hSeqMeasure 0 is unknown, so prototype 2 is cloned, stored under 1023, and 1023 is
        /// returned.
        /// </summary>
        public int GetClassItem(int measureHandle, int hSeqMeasure) {
            int handle = 1;            // error
            CommandParamsBase p;
            if ( seqMeasureItem.ContainsKey( hSeqMeasure ) ) {
                handle = hSeqMeasure;
                p = seqMeasureItem[hSeqMeasure];
            } else {
                p = GetPrototypeFromHandle( measureHandle );
            }
            if ( measureHandleIndex.ContainsKey( measureHandle ) ) {
                CommandParamsBase newItem = null;
                if (p != null) {
                    newItem = p.Clone();
                }
                seqMeasureItem[ itemHandleCounter ] = newItem;
                handle = itemHandleCounter++;
            }
            return ( handle );
        }

        public CommandParamsBase GetSeqMeasureFromHandle(int hSeqMeasure) {
            CommandParamsBase p = null;
            if ( seqMeasureItem.ContainsKey(hSeqMeasure) ) {
                p = seqMeasureItem[hSeqMeasure];
            }
            return ( p );
        }

        public string GetToolbarString(int measureHandle) {
            string name = "**ERROR**";
            int prototypeIndex = GetPrototypeIndexFromHandle(measureHandle);
            if (prototypeIndex >= 0) {
                name = prototypeItem[prototypeIndex].GetToolbarString();
            }
            return (name);
        }

        public string GetFileString(int hSeqMeasure) {
            string name = "**ERROR**";
            if ( seqMeasureItem.ContainsKey(hSeqMeasure) ) {
                name = seqMeasureItem[hSeqMeasure].GetFileString();
            }
            return (name);
        }


        public string GetEditorString(int hSeqMeasure) {
            string name = "**ERROR**";
            if ( seqMeasureItem.ContainsKey(hSeqMeasure) ) {
                name = seqMeasureItem[hSeqMeasure].GetEditorString();
            }
            return (name);
        }


        /// <summary>
        /// Drops everything up to and including the first space and passes the rest to the item, so
        /// "X 5" sends "5". With no space, IndexOf gives -1 and Substring(0) passes the whole
        /// string. The split is done before the handle check; an unknown handle returns 1.
        /// </summary>
        public int ParseCommandString(int hSeqCmd, string cmdStr) {
            int retVal = 1;
            int cmdEnd = cmdStr.IndexOf(' ');
            string valStr = cmdStr.Substring( cmdEnd + 1 );

            if ( seqMeasureItem.ContainsKey( hSeqCmd ) ) {
                retVal = seqMeasureItem[hSeqCmd].ParseCommandString( valStr );
            }

            return ( retVal );
        }


        /// <summary>
        /// Runs the prototype for the measure handle, not a sequence item, and passes it the full
        /// command string. A result of 0 marks that prototype as the one MeasureShutdown will
        /// abort.
        /// </summary>
        public int RunSequenceMeasure(int measureHandle, string cmdStr) {
            int prototypeIndex;
            int retVal = 1;

            prototypeIndex = GetPrototypeIndexFromHandle(measureHandle);
            if (prototypeIndex >= 0) {
                retVal = prototypeItem[prototypeIndex].RunSeqCommand( cmdStr );
                if (retVal == 0) {
                    lastCommandRun = prototypeIndex;
                }
            }
            return ( retVal );
        }


        /// <summary>
        /// Clears the measurement queue first, even when the handle turns out to be unknown and 1
        /// is returned.
        /// </summary>
        public int AbortMeasure(int measureHandle, int bQuery) {
            int retVal = 1;
            MeasurementHandler.Instance.ClearMeasureQueue();
            int prototypeIndex = GetPrototypeIndexFromHandle(measureHandle);
            if (prototypeIndex >= 0) {
                retVal = prototypeItem[prototypeIndex].AbortMeasure(bQuery);
            }
            return ( retVal );
        }

        /// <summary>
        /// Returns 0 once the item is removed from the map and 1 for an unknown handle; the params
        /// object is only dropped from the map here, not disposed.
        /// </summary>
        public int DestroySeqCmd(int hSegCmd) {
            int retVal = 1;
            if ( seqMeasureItem.ContainsKey(hSegCmd) ) {
                retVal = ( seqMeasureItem.Remove( hSegCmd ) ? 0 : 1 );
            }
            return ( retVal );
        }

        /// <summary>
        /// The index is bounded by the number of distinct keys in toolbarMap, but measureHandleList
        /// is read by position. These counts agree only while each measure handle is recorded once,
        /// because a repeat adds to the list but not to the map.
        /// </summary>
        public unsafe bool GetMeasureHandleFromList(int idx, int* measureHandle)
        {
            bool retVal = false;
            if ( idx < toolbarMap.Keys.Count ) {
                *measureHandle = measureHandleList[idx];
                retVal = true;
            }
            return ( retVal );
        }

        /// <summary>
        /// A repeated measure handle is appended to the list again and overwrites its toolbar
        /// handle in the map.
        /// </summary>
        public void RecordToolbarHandle(int measureHandle, int toolbarHandle) {
            measureHandleList.Add( measureHandle );
            toolbarMap[measureHandle] = toolbarHandle;
        }

        /// <summary>
        /// Writes through the pointer only when the handle is found; otherwise the target is left
        /// unchanged and false is returned.
        /// </summary>
        public unsafe bool GetToolbarHandle(int measureHandle, int* toolbarHandle)
        {
            bool retVal = false;
            if ( toolbarMap.ContainsKey( measureHandle ) ) {
                *toolbarHandle = toolbarMap[measureHandle];
                retVal = true;
            }
            return ( retVal );
        }


        #region stub code
        public int DeleteSeqMeasure(int hSeqMeasure) {
            return ( 1 );
        }

        public int CreateFile(string filename) {
            return ( 1 );
        }

        public int ValidateFile(string filename) {
            return ( 1 );
        }
        #endregion


        public int PrototypeCount {
            get {
                return ( prototypeCount );
            }
        }


        /// <summary>
        /// Clears the queue, aborts the last successfully run prototype with bQuery 0, and then
        /// calls MeasurementHandler.Destroy. lastCommandRun is not reset, so a second call aborts
        /// the same prototype again.
        /// </summary>
        public void MeasureShutdown() {
            MeasurementHandler.Instance.ClearMeasureQueue();
            int prototypeIndex = lastCommandRun;
            if (prototypeIndex != -1) {
                prototypeItem[ prototypeIndex ].AbortMeasure( 0 );
            }
            MeasurementHandler.Destroy();
        }

        /// <summary>
        /// Both paths drop the factory reference without disposing the factory, clear the sequence
        /// map without disposing its items, and dispose each prototype and each entry in this
        /// class's own commandItems.
        /// </summary>
        protected virtual void Dispose( bool disposing ) {
            if (disposing) {                    // dispose call (not finalizer)
                factory = null;
                seqMeasureItem.Clear();
                foreach (CommandParamsBase c in prototypeItem) {
                    if (c != null) {
                        c.Dispose();
                    }
                }
                foreach (CommandBase c in commandItems) {
                    if (c != null) {
                        c.Dispose();
                    }
                }
            } else {   // finalizer call
                factory = null;
                seqMeasureItem.Clear();
                foreach (CommandParamsBase c in prototypeItem) {
                    if (c != null) {
                        c.Dispose();
                    }
                }
                foreach (CommandBase c in commandItems) {
                    if (c != null) {
                        c.Dispose();
                    }
                }
            }
        }


        #region IDisposable Members

        public void Dispose() {
            Dispose( true );
            GC.SuppressFinalize( this );
        }

        #endregion
}
