/// <summary>
/// Adds a long setter delegate that subclasses call after each read.
/// </summary>
internal class LongValRetriever : DataRetriever
{
        protected DelegateSetLong setMethod;

        public DelegateSetLong Setter {
            set {
                setMethod = value;
            }
        }
}
