/// <summary>
/// Callback type that takes no arguments and returns nothing.
/// </summary>
delegate void MeasureRequestDelegate();
