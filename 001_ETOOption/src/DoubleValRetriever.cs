/// <summary>
/// Adds a double setter delegate that subclasses call after each read.
/// </summary>
internal class DoubleValRetriever : DataRetriever
{
        protected DelegateSetDouble setMethod;

        public DelegateSetDouble Setter {
            set {
                setMethod = value;
            }
        }
}
