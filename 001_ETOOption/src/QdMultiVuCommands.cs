using System;
using System.Reflection;
using System.Runtime.InteropServices;

public partial class QdMultiVu
{
    /// <summary>
    /// Adds menuStr ("Menu\Item") to the host's menus; returns the message id the host passes to
    /// CommandMessage when the item is chosen.
    /// </summary>
    public int AddMenuItem(string menuStr)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, menuStr };

            ret = (int)objTypeVersaLab.InvokeMember("AddMenuItem", BindingFlags.InvokeMethod, null, objVersaLab, args);
        }
        catch (COMException)
        {
            ret = 1;
        }
        catch (SEHException)
        {
            ret = 1;
        }
        return ret;
    }

    /// <summary>
    /// Sends a text command to the PPMS controller; the reply and any error text come back in
    /// reply and error. Returns the host's result, or 1 when the call fails.
    /// </summary>
    public int SendPpmsCommand(string command, ref string reply, ref string error, int select, double timeout)
    {
        int ret = 0;

        try
        {
            Object[] args = { command, reply, error, select, timeout };

            ret = (int)objTypeVersaLab.InvokeMember("SendPpmsCommand", BindingFlags.InvokeMethod, null, objVersaLab, args);
            reply = (string)args[1];
            error = (string)args[2];
        }
        catch (COMException)
        {
            ret = 1;
        }
        catch (SEHException)
        {
            ret = 1;
        }
        return ret;
    }
}
