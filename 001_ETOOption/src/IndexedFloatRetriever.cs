/*
 * Float retriever whose getter takes a channel number; it inherits the base TransferData, which
 * returns false.
 */
using System.Runtime.ExceptionServices;

internal class IndexedFloatRetriever : FloatValRetriever
{
        protected DelegateGetIndexedFloat getMethod;
        protected int channel;

        public DelegateGetIndexedFloat Getter {
            set {
                getMethod = value;
            }
        }

}
