using System;

namespace ETOOption
{
    public partial class ACTApplication
    {
        /// <summary>
        /// Creates the data grabber and the data file logger. The fixed items, time stamp and
        /// temperature, come first; LastLoggerIndex is the last of them, and the 16 slots after it
        /// are kept for the items of a measurement's map file.
        /// </summary>
        public unsafe void InitGrabber()
        {
            grabber = new DataGrabber();
            logger = new ACTLogFile();

            grabber.AddNamedItem("Time Stamp", "sec", new UnindexedDoubleRetriever(false, new DelegateGetUnindexedDouble(actHW.GetTimeStamp)));
            MvuDoubleToDoubleAdaptor temperature = new MvuDoubleToDoubleAdaptor(new DelegateGetMVuDouble(pMultiVu.GetPpmsUsertemp));
            lastFixedLoggerIndex = grabber.AddNamedItem("Temperature", "K", new UnindexedDoubleRetriever(false, new DelegateGetUnindexedDouble(temperature.op_FunctionCall)));

            DelegateGetUnindexedDouble noValue = new DelegateGetUnindexedDouble(new NullToDoubleAdaptor().op_FunctionCall);
            for (int ch = 1; ch <= 16; ch++)
            {
                grabber.AddNamedItem(String.Format("ETO Channel {0:D}", ch), "", new UnindexedDoubleRetriever(true, noValue));
            }
        }
    }
}
