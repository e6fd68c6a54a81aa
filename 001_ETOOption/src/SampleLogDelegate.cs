/// <summary>
/// Callback type taking an unsigned severity value and a message string.
/// </summary>
public delegate void SampleLogDelegate(uint severity, string message);
