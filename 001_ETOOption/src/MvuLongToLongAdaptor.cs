/*
 * Wraps a DelegateGetMVuLong getter as a call that writes an int through a pointer and reports a
 * zero status from the getter as true.
 */
using System;

internal class MvuLongToLongAdaptor : IDisposable
{
        protected DelegateGetMVuLong getMethod;

        public MvuLongToLongAdaptor(DelegateGetMVuLong getter) {
            getMethod = getter;
        }

        /// <summary>
        /// Any nonzero status gives false. After Dispose the delegate is null, so a call throws
        /// NullReferenceException.
        /// </summary>
        public unsafe bool op_FunctionCall(int* lVal) {
            return ( getMethod(lVal) == 0 );
        }


        #region IDisposable Members

        protected virtual void Dispose( bool disposing ) {
            if (disposing) {                    // dispose call (not finalizer)
                getMethod = null;
            } else {   // finalizer call
                getMethod = null;
            }
        }


        public void Dispose() {
            Dispose( true );
            GC.SuppressFinalize( this );
        }

        #endregion
}
