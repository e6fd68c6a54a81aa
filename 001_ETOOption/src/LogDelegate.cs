/// <summary>
/// Callback type taking an unsigned severity value and a message string.
/// </summary>
public delegate void LogDelegate(uint severity, string message);
