/*
 * Reads a string for its channel through the getter and passes it, with the slot index and success
 * flag, to the setter, unless the retriever is not operational.
 */
using System.Runtime.ExceptionServices;

internal class IndexedStringRetriever : StringValRetriever
{
        protected DelegateGetIndexedString getMethod;
        protected int channel;

        public DelegateGetIndexedString Getter {
            set {
                getMethod = value;
            }
        }


        public override bool TransferData() {
            bool retVal;
            string p = "";

            if ( !Operational ) {
                return (false);
            }

            if (TurnedOff) {
                return (false);
            }

            // TurnedOff is reset by a true result and latched by the first false one. The setter
            // receives the string even when the read failed.
            retVal = getMethod( channel, ref p );           // can't use ref on properties
            TurnedOff = retVal;
            if (setMethod != null) {
                setMethod( index, p, retVal );           
            }
            return ( retVal );
        }

}
