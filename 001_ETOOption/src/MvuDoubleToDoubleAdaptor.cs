/*
 * Wraps a DelegateGetMVuDouble getter as a call that writes a double through a pointer and reports
 * a zero status from the getter as true.
 */
using System;

internal class MvuDoubleToDoubleAdaptor : IDisposable
{
        protected DelegateGetMVuDouble getMethod;

        public MvuDoubleToDoubleAdaptor( DelegateGetMVuDouble getter ) {
            getMethod = getter;
        }

        /// <summary>
        /// Any nonzero status gives false. After Dispose the delegate is null, so a call throws
        /// NullReferenceException.
        /// </summary>
        public unsafe bool op_FunctionCall( double* dVal ) {
            return ( getMethod(dVal) == 0 );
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
