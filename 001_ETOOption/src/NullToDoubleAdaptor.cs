internal class NullToDoubleAdaptor 
{
        public NullToDoubleAdaptor() {
        }

        /* all numeric checks on null return false - no error checking */
        public unsafe bool op_FunctionCall(double* lVal) {
            // Always false and never writes through the pointer.
            return ( false );
        }
}
