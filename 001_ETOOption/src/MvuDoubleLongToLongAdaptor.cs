/*
 * Holds a DelegateGetMVuDoubleLong getter given at construction and drops the reference on
 * disposal; it has no call method of its own.
 */
using System;

internal class MvuDoubleLongToLongAdaptor : IDisposable
{
        protected DelegateGetMVuDoubleLong getMethod;

        public MvuDoubleLongToLongAdaptor( DelegateGetMVuDoubleLong getter ) {
            getMethod = getter;
        }

        /// <summary>
        /// Either path only clears the delegate reference; nothing else is released.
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
