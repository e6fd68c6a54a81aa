/// <summary>
/// Adds a float setter delegate that subclasses call after each read.
/// </summary>
internal class FloatValRetriever : DataRetriever
{
        protected DelegateSetFloat setMethod;

        public DelegateSetFloat Setter {
            set {
                setMethod = value;
            }
        }
}
