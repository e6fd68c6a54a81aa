/*
 * Holds the state shared by the typed retrievers: an Index slot handed to setters, an Operational
 * switch tested before each read, and a failure latch driven through TurnedOff. The base
 * TransferData just returns false, and subclasses that read a value override it.
 */
using System;

public class DataRetriever
{
        protected int index;
        protected bool operational;
        protected int opCount;
        protected int offCount;
        protected int badCount;
        protected bool turnedOff;

        public DataRetriever() {
            offCount = 0;
            badCount = 0;
            opCount = 0;
            operational = false;
            index = -1;
        }

        public virtual bool TransferData() {
            return ( false );
        }


        public bool Operational {
            set {
                operational = value;
            }
            get {
                return ( operational );
            }
        }

        public int Index {
            set {
                index = value;
            }
            get {
                return ( index );
            }
        }

        /// <summary>
        /// Assigned the success flag of each read. True clears badCount and the latch. False sets
        /// offCount to 100 and latches on the first failure, and later failures change nothing
        /// until a success. The getter always returns false, so code that tests TurnedOff never
        /// sees the latch.
        /// </summary>
        public bool TurnedOff {
            set {
                if (!value) {
                    if (!turnedOff) {
                        if (++badCount == 1) {
                            offCount = 100;
                            turnedOff = true;
                        }
                    }
                } else {
                    badCount = 0;
                    turnedOff = false;
                }
            }
            get {
                return ( false );
            }
        }
}
