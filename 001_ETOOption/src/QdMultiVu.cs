/*
 * Wraps a late-bound COM automation object chosen once at construction from ETOOptionInterface
 * flags. Each public call packs its arguments, mostly starting with hOption, into an object array
 * and invokes the method of the same name through Type.InvokeMember. COMException and SEHException
 * are caught and turned into a status of 1, a 0 or a silent return. When ETOOptionInterface.IsPpms
 * is set, some calls instead send text commands through SendPpmsCommand and parse the reply.
 * Callers should check isValid first, since the calls dereference objTypeVersaLab, and Dispose
 * drops the COM references.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System.Reflection;
using Microsoft.VisualBasic;
using ETOOption;

public partial class QdMultiVu : IDisposable
{
    /// <summary>
    /// Null when creation failed or after disposal; isValid reports exactly this.
    /// </summary>
    private object objVersaLab = null;
    private Type objTypeVersaLab;
    /// <summary>
    /// Passed as the first argument to most calls into the COM object.
    /// </summary>
    private int hOption;
    /// <summary>
    /// Backing field for readCachedValues; nothing else here reads it.
    /// </summary>
    private bool readCached;

    /// <summary>
    /// Picks the host's COM ProgID from the ETOOptionInterface flags, checked in this order; when
    /// none of the first three is set, the last ProgID is used. If the ProgID is not registered or
    /// creation throws, objVersaLab stays null and isValid returns false.
    /// </summary>
    public QdMultiVu(int hOpt)
    {
        hOption = hOpt;
        objVersaLab = null;
        try
        {
          if (ETOOptionInterface.IsPpms)
          {
            objVersaLab = Interaction.CreateObject("QD.MULTIVU.PPMS.1");
          }
          else if (ETOOptionInterface.IsVersaLab)
          {
            objVersaLab = Interaction.CreateObject("QD.MULTIVU.VERSALAB.1");
          }
          else if (ETOOptionInterface.IsMpms3)
          {
            objVersaLab = Interaction.CreateObject("QD.MULTIVU.MPMS3.1");
          }
          else
          {
            objVersaLab = Interaction.CreateObject("QD.MULTIVU.DYNACOOL.1");
          }

          // InvokeMember on this runtime type dispatches by method name through the object's
          // automation interface.
          objTypeVersaLab = objVersaLab.GetType();
        }
        catch (Exception)
        {
            objVersaLab = null;
        }
    }
 
    /// <summary>
    /// ReleaseComObject returns the remaining reference count, so the loop calls it until that
    /// count reaches 0, for example twice for a count of 2. A non-COM object is left alone.
    /// ReleaseUnmanaged does the same.
    /// </summary>
    void ReleaseManaged()
    {
      while (objVersaLab != null && Marshal.IsComObject(objVersaLab) && Marshal.ReleaseComObject(objVersaLab) != 0);
      objVersaLab = null;
      objTypeVersaLab = null;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    public bool isValid()
    {
      return objVersaLab != null;
    }
    void ReleaseUnmanaged()
    {
      while (objVersaLab != null && Marshal.IsComObject(objVersaLab) && Marshal.ReleaseComObject(objVersaLab) != 0);
      objVersaLab = null;
      objTypeVersaLab = null;
    }

    /// <summary>
    /// Returns the COM method's result cast to int, or 1 on a COM or SEH exception, so a real
    /// result of 1 looks the same as a failure; other exceptions propagate.
    /// </summary>
    public int DisplayGraph(string path)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, path };

            ret = (int)objTypeVersaLab.InvokeMember("DisplayGraph", BindingFlags.InvokeMethod, null, objVersaLab, args);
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
    /// Errors are swallowed, so the caller cannot tell whether the setpoint was accepted.
    /// </summary>
    public void SetTemperature(double temp, double rate, int mode)
    {
        try
        {
            Object[] args = { temp, rate, mode };
                    objTypeVersaLab.InvokeMember("SetTemperature", BindingFlags.InvokeMethod, null, objVersaLab, args);
        }
        catch (COMException)
        {
            return;
        }
        catch (SEHException)
        {
            return;
        }
    }

    public void SetChamber(int code)
    {
        try
        {
            Object[] args = { code };

            objTypeVersaLab.InvokeMember("SetChamber", BindingFlags.InvokeMethod, null, objVersaLab, args);
        }
        catch (COMException)
        {
            return;
        }
        catch (SEHException)
        {
            return;
        }
    }

    public void SetHoldoffState(int state)
    {
        try
        {
            // With IsPpms set, only state 0 does anything, sending HOLDOFF -1, and other states
            // are ignored. Otherwise the state is passed to the COM method unchanged.
            if (ETOOptionInterface.IsPpms)
            {
                string sendcmd = null;
                string receivecmd = null;
                if (state == 0)
                    SendPpmsCommand("HOLDOFF -1", ref sendcmd, ref receivecmd, 0, 0);
            }
            else
            {
                Object[] args = { state };

                objTypeVersaLab.InvokeMember("SetHoldoffState", BindingFlags.InvokeMethod, null, objVersaLab, args);
            }
        }
        catch (COMException)
        {
            return;
        }
        catch (SEHException)
        {
            return;
        }
    }

    /// <summary>
    /// Returns 1 or the COM method's result; a COM or SEH exception gives 0.
    /// </summary>
    public int GetMacroState()
    {
        int ret = 0;

        string sendmsg = null;
        string recvmsg = null;

        try
        {
            if (ETOOptionInterface.IsPpms)
            {
                recvmsg = sendmsg = "";
                SendPpmsCommand("SEQSTAT?", ref recvmsg, ref sendmsg, 0, 0.0);
                // The reply counts as active when it begins with any character other than 0. For
                // example, "1,..." gives 1, while "0,..." or an empty reply gives 0.
                if ((recvmsg != "") && (recvmsg.Substring(0, 1) != "0"))
                    ret = 1;
            }
            else
            {
                Object[] args = { };

                // Passes null arguments, so the COM method is called with none; its result is cast
                // to int.
                ret = (int)objTypeVersaLab.InvokeMember("GetMacroState", BindingFlags.InvokeMethod, null, objVersaLab, null);
            }
        }
        catch (COMException)
        {
            ret = 0;
        }
        catch (SEHException)
        {
            ret = 0;
        }
        return ret;
    }

    /// <summary>
    /// The COM result is ignored: 0 means the call returned, and 1 means a COM or SEH exception.
    /// DeleteMenuItem, SetSeqCmdItem, ClrSeqCmdItem and EnableMenuItem follow the same rule.
    /// </summary>
    public int CheckMenuItem(int msgId, int setCheck)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, msgId, setCheck };

            objTypeVersaLab.InvokeMember("CheckMenuItem", BindingFlags.InvokeMethod, null, objVersaLab, args);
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
     /// Returns the COM method's result, or 1 on a COM or SEH exception; UnRegisterMeasurement does
     /// the same with the measurement handle.
     /// </summary>
     public int RegisterMeasurement(string measureName, string progID, int id)
     {
        int ret = 0;

        try
        {
            Object[] args = { hOption, measureName, progID, id };

            ret = (int)objTypeVersaLab.InvokeMember("RegisterMeasurement", BindingFlags.InvokeMethod, null, objVersaLab, args);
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

    public int UnRegisterMeasurement(int measHandle)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, measHandle };

            ret = (int)objTypeVersaLab.InvokeMember("UnRegisterMeasurement", BindingFlags.InvokeMethod, null, objVersaLab, args);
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

    public int DeleteMenuItem(string menuStr, int msgId)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, menuStr, msgId };

            objTypeVersaLab.InvokeMember("DeleteMenuItem", BindingFlags.InvokeMethod, null, objVersaLab, args);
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

    public int SetSeqCmdItem(int measHandle, int seqHandle)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, measHandle, seqHandle };

            objTypeVersaLab.InvokeMember("SetSeqCmdItem", BindingFlags.InvokeMethod, null, objVersaLab, args);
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

    public int ClrSeqCmdItem(int measHandle, int seqCmdHandle)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, measHandle, seqCmdHandle };

            objTypeVersaLab.InvokeMember("ClrSeqCmdItem", BindingFlags.InvokeMethod, null, objVersaLab, args);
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

    public int EnableMenuItem(int msgId, int enbl)
    {
        int ret = 0;

        try
        {
            Object[] args = { hOption, msgId, enbl };

            objTypeVersaLab.InvokeMember("EnableMenuItem", BindingFlags.InvokeMethod, null, objVersaLab, args);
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
    /// Makes two requests: USERTEMP? gives an index n as its first field, then GETDAT? with mask 2
    /// to the power n fetches the value. Each reply loses its last character before being split on
    /// spaces and commas. The third field of the second reply is written to *temperature and 0 is
    /// returned; an empty reply, index 0 or fewer than three fields return 1.
    /// </summary>
    unsafe public int GetPpmsUsertemp(double *temperature)
	    {
	      string readMsg = "";
	      string writeMsg = "" ;
        char[] delimitChars = { ' ', ',' };
	      int retval = 1;
	      double[] result;
        uint mask;
		
		SendPpmsCommand("USERTEMP?", ref readMsg , ref writeMsg , 0, 0.0);
		
		if (readMsg == "")
			return 1;
		// Delimiting by comma and space
	      // Then convert string to double.
		string[] remtempParse = readMsg.Substring(0,readMsg.Length - 1).Split(delimitChars); 
		if (remtempParse.Length < 1)
			return 1;
		// int.Parse throws on a first field that is not an integer, and nothing here catches it.
		int itemNumber = int.Parse(remtempParse[0]);
		if (itemNumber == 0)
			return 1;
		// Example: a reply starting "3," gives mask 8, the same request GetPpmsPosition
		// sends. An index of 0 returns 1 without a second request.
		mask = (uint)(Math.Pow(2.0, 1.0 * itemNumber));
		
		//Send GETDAT WITH VALUE
		SendPpmsCommand("GETDAT? " + mask.ToString(), ref readMsg, ref writeMsg , 0, 0.0);
		
		if (readMsg == "")
			return 1;
		// parse out results, delimiting by comma and space
		 remtempParse = readMsg.Substring(0,readMsg.Length - 1).Split(delimitChars); 
		Converter<string, double> convertToDoubleagain = Double.Parse;
		// Every field must parse as a double; an empty field, such as one from a comma followed by
		// a space, makes Double.Parse throw.
		result = Array.ConvertAll(remtempParse, convertToDoubleagain);

		
	      if (result.Length >= 3) {
	        *temperature = result[2];
	        retval = 0;
	      }
	      
	      return retval;
	    }

    // Sets read variables saved in memory and allowed for future reads (use for sample chamber or verify functionality)
    public bool readCachedValues
    { set { readCached = value;} 
      [return: MarshalAs(UnmanagedType.U1)]get { return readCached;} }

	/// <summary>
	/// Sends the single fixed request GETDAT? 8 and parses it like GetPpmsUsertemp's second reply;
	/// returns 0 with the third field in *position, else 1.
	/// </summary>
	unsafe int GetPpmsPosition(double *position)
	    {
	      string readMsg = "";
	      string writeMsg = "" ;
        char[] delimitChars = { ' ', ',' };
	      int retval = 1;
	      double[] result;
		SendPpmsCommand("GETDAT? 8", ref readMsg, ref writeMsg , 0, 0.0);
		
		if (readMsg == "")
			return 1;

        // Delimiting by comma and space
	      // Then change string to double.
        string[] tempParse = readMsg.Substring(0,readMsg.Length - 1).Split(delimitChars);
        Converter<string, double> convertToDouble = Double.Parse;
        result = Array.ConvertAll(tempParse, convertToDouble);
	      if (result.Length >= 3) {
	        *position = result[2];
	        retval = 0;
	      }
	      return retval;
	    }

    /// <summary>
    /// Same parse as GetPpmsPosition with a different fixed mask; the third field goes to
    /// *pressure.
    /// </summary>
    unsafe int GetPpmsPressure(double *pressure)
	    {
	      string readMsg = "";
	      string writeMsg = "" ;
        char[] delimitChars = { ' ', ',' };
	      int retval = 1;
	      double[] result;
		SendPpmsCommand("GETDAT? 524288", ref readMsg, ref writeMsg, 0, 0.0);
		
		if (readMsg == "")
			return 1;

        // Delimiting by comma and space
	      // Then change string to double.
        string[] tempParse = readMsg.Substring(0,readMsg.Length - 1).Split(delimitChars);
        Converter<string, double> convertToDouble = Double.Parse;
        result = Array.ConvertAll(tempParse, convertToDouble);
	      if (result.Length >= 3) {
	        *pressure = result[2];
	        retval = 0;
	      }
	      return retval;
	    }
		
		
    /// <summary>
    /// Both branches release the COM object the same way, so disposing and finalizing behave alike.
    /// </summary>
    [HandleProcessCorruptedStateExceptions]
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
	    {
	        if (disposing)
	        {
	            ReleaseManaged();
	        }
	        else
	        {
	            ReleaseUnmanaged();
	        }
	    }

    /// <summary>
    /// Releases the COM object and suppresses finalization; isValid returns false afterwards.
    /// </summary>
    public void Dispose()
    {
        this.Dispose(true);
        GC.SuppressFinalize(this);
    }
}
