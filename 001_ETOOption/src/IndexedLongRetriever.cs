/*
 * Long retriever whose getter takes a channel number; it inherits the base TransferData, which
 * returns false.
 */
using System.Runtime.ExceptionServices;

internal class IndexedLongRetriever : LongValRetriever
{
        protected DelegateGetIndexedLong getMethod;
        protected int channel;

        public DelegateGetIndexedLong Getter {
            set {
                getMethod = value;
            }
        }
}
