/*
 * Builds a fixed list of five command objects and hands out parameter objects bound to them by
 * position. The constructor reads MeasurementHandler.Instance and discards the result, so its
 * getter runs before any command is created. It then fills commandItems in the order that
 * GetPrototype's switch depends on: each case 0 through 4 wraps the command at the same list
 * position. Disposing the factory disposes every non-null command in the list.
 */
using System;
using System.Collections.Generic;

internal class CommandFactory : IDisposable
{
		/// <summary>
		/// The reference is readonly but the list itself is public and mutable, and inserting or
		/// removing entries would shift the positions GetPrototype indexes into.
		/// </summary>
		public readonly List<CommandBase> commandItems = new System.Collections.Generic.List<CommandBase>();

        public CommandFactory() {
            _ = MeasurementHandler.Instance;
            commandItems.Add( new DatafileCommand() );
            commandItems.Add( new ResistanceMeasure() );
            commandItems.Add( new DVDIMeasure() );
            commandItems.Add( new IVMeasure() );
            commandItems.Add( new LogCommentCommand() );
        }

        /// <summary>
        /// Returns null for any index outside 0 to 4. CommandRepository counts prototypes by asking
        /// for 0, 1, 2 and so on until it gets null, so a new command needs both a list entry and a
        /// case here, with no gap in the numbering.
        /// </summary>
        public CommandParamsBase GetPrototype(int prototypeIndex) {
            CommandParamsBase cb = null;

            switch (prototypeIndex) {
                case 0:     // create Datafilename command entry 
                    cb = new DatafileParams( commandItems[0] );
                    break;
                case 1:     // create Resistance Measurement command entry 
                    cb = new ResistanceParams( commandItems[1] );
                    break;
                case 2:     // create DVDI Measurement command entry
                    cb = new DVDIParams( commandItems[2] );
                    break;
                case 3:     // create IV Measurement command entry
                    cb = new IVParams( commandItems[3] );
                    break;
                case 4:     // create comment command entry
                    cb = new LogCommentParams( commandItems[4] );
                    break;
                default:    // unknown count is end
                    break;
            }
            
            return ( cb );
        }


        #region IDisposable Members

        protected virtual void Dispose( bool disposing ) {
            if (disposing) {                    // dispose call (not finalizer)
                foreach (CommandBase c in commandItems) {
                    if (c != null) {
                        c.Dispose();
                    }
                }
            } else {   // finalizer call
                foreach (CommandBase c in commandItems) {
                    if (c != null) {
                        c.Dispose();
                    }
                }
            }
        }


        public void Dispose() {
            Dispose( true );
            GC.SuppressFinalize( this );
        }

        #endregion
}
