/*
 * Reads a string from a getter that takes no channel and forwards it, with the slot index and
 * success flag, to the setter, unless the retriever is not operational.
 */
using System.Runtime.ExceptionServices;

internal class UnindexedStringRetriever : StringValRetriever
{
        protected DelegateGetUnindexedString getMethod;

        public DelegateGetUnindexedString Getter {
            set {
                getMethod = value;
            }
        }


        public override bool TransferData() {
            bool retVal;
            string par = "";

            if ( !Operational ) {
                return (false);
            }

            if ( TurnedOff ) {
                return (false);
            }

            retVal = getMethod( ref par );              // note can't use ref on a property
            // True resets the failure count behind TurnedOff, and the first false latches it.
            // Either way the setter still gets the value and the flag.
            TurnedOff = retVal;
            if (setMethod != null) {
                setMethod( index, par, retVal );            // so this is used instead
            }
            return ( retVal );
        }
}
