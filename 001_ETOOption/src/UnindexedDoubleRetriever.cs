using System.Runtime.ExceptionServices;

internal partial class UnindexedDoubleRetriever : DoubleValRetriever
{
        protected DelegateGetUnindexedDouble getMethod;

        /// <summary>
        /// Write-only; the getter delegate is stored for this class's reads.
        /// </summary>
        public DelegateGetUnindexedDouble Getter {
            set {
                getMethod = value;
            }
        }

}
