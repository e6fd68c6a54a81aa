/// <summary>
/// Internal callback type taking two bytes, queue_num and canline, returning nothing.
/// </summary>
internal delegate void QD_EventDelegate(byte queue_num, byte canline);
