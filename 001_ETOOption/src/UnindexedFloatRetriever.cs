/*
 * Float retriever whose getter takes no channel; it inherits the base TransferData, which returns
 * false.
 */
using System.Runtime.ExceptionServices;

internal class UnindexedFloatRetriever : FloatValRetriever
{
        protected DelegateGetUnindexedFloat getMethod;

        public DelegateGetUnindexedFloat Getter {
            set {
                getMethod = value;
            }
        }

}
