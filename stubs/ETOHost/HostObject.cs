// Stand-in for the host object of the instrument host program that loads the Electrical Transport
// option: the option's QdMultiVu obtains it by its ProgId and calls these members late-bound by name,
// with the argument lists QdMultiVu passes. Each instance answers through the one running host window.
using System.Globalization;
using System.Runtime.InteropServices;

namespace ETOHost
{
    [ComVisible(true)]
    [ProgId("QD.MULTIVU.DYNACOOL.1")]
    public class HostObject
    {
        private static HostForm Host { get { return HostForm.Current; } }

        public int RegisterMeasurement(int hOption, string measureName, string progID, int id)
        {
            return Host.RegisterMeasurement(measureName);
        }

        public int AddMenuItem(int hOption, string menuStr)
        {
            return Host.AddMenuItem(menuStr);
        }

        public void CheckMenuItem(int hOption, int msgId, int setCheck)
        {
            Host.OnUi(() => Host.OptionMenuItem(msgId).Checked = setCheck != 0);
        }

        public void EnableMenuItem(int hOption, int msgId, int enbl)
        {
            Host.OnUi(() => Host.OptionMenuItem(msgId).Enabled = enbl != 0);
        }

        /// <summary>The option calls SetHoldoffState(0) when a sequence step is done.</summary>
        public void SetHoldoffState(int state)
        {
            Host.Holdoff = state != 0;
        }

        public int GetMacroState()
        {
            return Host.SequenceRunning ? 1 : 0;
        }

        /// <summary>
        /// The PPMS commands the option sends: "USERTEMP?" answers the data item number of the
        /// user temperature (1), "GETDAT? mask" answers "mask,seconds,value" for mask 2 (2^1, the
        /// temperature). Each reply ends in a terminator that the option drops. Returns 0, or 1
        /// for a command the host does not serve.
        /// </summary>
        public int SendPpmsCommand(string command, ref string reply, ref string error, int select, double timeout)
        {
            error = "";
            if (command == "USERTEMP?")
                reply = "1;";
            else if (command == "GETDAT? 2")
                reply = string.Format(CultureInfo.InvariantCulture, "2,{0:F3},{1:F4};", Host.Uptime.TotalSeconds, Host.Temperature);
            else
            {
                reply = "";
                error = "Unknown command: " + command;
                return 1;
            }
            return 0;
        }
    }
}
