using System.Runtime.InteropServices;

/// <summary>
/// Receives a log entry as an unsigned severity and the message text; the other
/// severity-and-message delegates share this shape.
/// </summary>
public delegate void LoggerLogDelegate(uint severity, string message);

/// <summary>
/// The data-retrieved notice that carries a fragment number; DataRetrievedHandler below is the
/// variant without one.
/// </summary>
public delegate void TypedDataRetrievedHandler(uint a_fragmentNo);
public delegate void DataRetrievedHandler();

// declare set float function signature
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateSetFloat(int idx, float fVal, [MarshalAs(UnmanagedType.U1)] bool result);

// declare get indexed float function signature
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateGetIndexedFloat(int channel, float* fVal);

// declare set double function signature
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateSetDouble(int idx, double dVal, [MarshalAs(UnmanagedType.U1)] bool result);

// declare set long function signature
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateSetLong(int idx, int lVal, [MarshalAs(UnmanagedType.U1)] bool result);

// declare get indexed long function signature
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateGetIndexedLong(int channel, int* lVal);

// declare set string function signature
[return: MarshalAs(UnmanagedType.U1)]
delegate bool DelegateSetString(int idx, string sVal, [MarshalAs(UnmanagedType.U1)] bool result);

// declare get indexed string function signature
[return: MarshalAs(UnmanagedType.U1)]
delegate bool DelegateGetIndexedString(int channel, ref string Val);

// declare unindexed get function signatures
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateGetUnindexedLong(int* lVal);
/// <summary>
/// U1 marshals the bool return as one byte, matching a one-byte native bool rather than the
/// four-byte Win32 BOOL default.
/// </summary>
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateGetUnindexedDouble(double* dVal);
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateGetUnindexedFloat(float* fVal);
/// <summary>
/// The string is passed by ref, so the callee can replace it and the caller sees the new value on
/// return.
/// </summary>
[return: MarshalAs(UnmanagedType.U1)]
delegate bool DelegateGetUnindexedString(ref string sVal);

// declare get indexed bool function signature
[return: MarshalAs(UnmanagedType.U1)]
unsafe delegate bool DelegateGetIndexedBool(int channel, bool* bVal);

// declare get latest measurement viewroot doubles, long
unsafe delegate int DelegateGetMVuDoubleLong(double* dVal, int* lVal);

// declare get latest measurement viewroot doubles
unsafe delegate int DelegateGetMVuDouble(double* dVal);

// declare get latest measurement viewroot long
unsafe delegate int DelegateGetMVuLong(int* lVal);
