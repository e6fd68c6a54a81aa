/// <summary>
/// Callback type taking an unsigned fragment number and returning nothing.
/// </summary>
public delegate void TypedDataReadyDelegate(uint fragmentNo);
