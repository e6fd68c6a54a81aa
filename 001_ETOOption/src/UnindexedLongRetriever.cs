/*
 * Long retriever whose getter takes no channel; it inherits the base TransferData, which returns
 * false.
 */
using System.Runtime.ExceptionServices;

internal class UnindexedLongRetriever : LongValRetriever
{
        protected DelegateGetUnindexedLong getMethod;

        public DelegateGetUnindexedLong Getter {
            set {
                getMethod = value;
            }
        }

}
