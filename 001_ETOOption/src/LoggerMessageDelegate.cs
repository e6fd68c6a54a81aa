/// <summary>
/// Internal callback type taking an unsigned severity value and a message.
/// </summary>
internal delegate void LoggerMessageDelegate(uint severity, string message);
