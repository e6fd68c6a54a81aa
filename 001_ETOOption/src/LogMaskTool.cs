/*
 * Keeps a growable bit mask, one bit per item index, packed 32 to a uint. GetLogMask returns the
 * live list, not a copy.
 */
using System;
using System.Collections.Generic;
using System.Linq;


internal class LogMaskTool
{
        private List<uint> logMaskList;

        public LogMaskTool() {
            logMaskList = new List<uint>();
        }


        /// <summary>
        /// Index 37 lands in element 1 (37 &gt;&gt; 5). C# masks a uint shift count to its low five
        /// bits, so the bit is 1u &lt;&lt; 5. Missing elements are added as zero before the bit is
        /// set or cleared.
        /// </summary>
        public void SetLog(uint itemIndex, bool logging) {
            int element =  (int)(itemIndex >> 5);
            uint bit  = 1u << (int)itemIndex;

            if (element >= logMaskList.Count) {
                do {
                   logMaskList.Add(0);
                }
                while ( element >= logMaskList.Count );
            }

            if (logging) {
                logMaskList[element] |=  bit;
            } else {
                logMaskList[element] &= ~bit;
            }
        }

        public List<uint> GetLogMask() {
            return ( logMaskList );
        }

}
