/// <summary>
/// Callback type taking an unsigned severity value and a message string.
/// </summary>
public delegate void LoggingDelegate(uint severity, string message);
