/// <summary>
/// Callback taking a TxPDO_Type by reference, so changes reach the caller.
/// </summary>
public delegate void PdoEventNotificationDelegate(ref TxPDO_Type data);
