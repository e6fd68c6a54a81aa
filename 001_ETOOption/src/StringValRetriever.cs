/// <summary>
/// Adds a string setter delegate that subclasses call after each read.
/// </summary>
internal class StringValRetriever : DataRetriever
{
        protected DelegateSetString setMethod;

        public DelegateSetString Setter {
            set {
                setMethod = value;
            }
        }
}
