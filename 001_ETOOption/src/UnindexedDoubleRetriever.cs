/*
 * Reads a double from a getter that takes no channel and forwards it, with the slot index and
 * success flag, to the setter, unless the retriever is not operational.
 */
using System.Runtime.ExceptionServices;

internal partial class UnindexedDoubleRetriever : DoubleValRetriever
{
        protected DelegateGetUnindexedDouble getMethod;

        public DelegateGetUnindexedDouble Getter {
            set {
                getMethod = value;
            }
        }

        /// <summary>
        /// Reads the value through the getter into the grabber's slot, as UnindexedStringRetriever
        /// does for strings.
        /// </summary>
        public override unsafe bool TransferData() {
            bool retVal;
            double par = 0;

            if ( !Operational ) {
                return (false);
            }

            if ( TurnedOff ) {
                return (false);
            }

            // The getter writes into the local through its address. par starts at 0, so a getter
            // that leaves it unwritten hands 0 to the setter.
            retVal = getMethod( &par );
            TurnedOff = retVal;
            if (setMethod != null) {
                setMethod( index, par, retVal );
            }
            return ( retVal );
        }
}
