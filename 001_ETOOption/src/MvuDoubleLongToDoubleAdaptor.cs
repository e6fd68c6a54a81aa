/*
 * Holds a DelegateGetMVuDoubleLong getter given at construction and drops the reference on
 * disposal; it has no call method of its own.
 */
using System;

internal class MvuDoubleLongToDoubleAdaptor : IDisposable
{
        protected DelegateGetMVuDoubleLong getMethod;

        public MvuDoubleLongToDoubleAdaptor( DelegateGetMVuDoubleLong getter ) {
            getMethod = getter;
        }

        /// <summary>
        /// The dispose and finalizer paths do the same thing: they clear the delegate reference.
        /// </summary>
        protected virtual void Dispose( bool disposing ) {
            if (disposing) {                    // dispose call (not finalizer)
                getMethod = null;
            } else {   // finalizer call
                getMethod = null;
            }
        }


        #region IDisposable Members

        public void Dispose() {
            Dispose( true );
            GC.SuppressFinalize( this );
        }

        #endregion

}
