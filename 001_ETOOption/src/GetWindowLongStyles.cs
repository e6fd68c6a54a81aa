/// <summary>
/// Index offsets for the Win32 GetWindowLong call, negative numbers that select which window value
/// is read.
/// </summary>
internal abstract class GetWindowLongStyles
{
    public const int GWL_WNDPROC = -4;

    public const int GWL_HINSTANCE = -6;

    public const int GWL_HWNDPARENT = -8;

    public const int GWL_STYLE = -16;

    public const int GWL_EXSTYLE = -20;

    public const int GWL_USERDATA = -21;

    public const int GWL_ID = -12;
}
