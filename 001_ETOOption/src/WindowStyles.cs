/// <summary>
/// Win32 window style (WS_) and extended style (WS_EX_) bit flags as unsigned values, combined with
/// bitwise OR. Several names are aliases with equal values, such as WS_TILED for WS_OVERLAPPED,
/// WS_ICONIC for WS_MINIMIZE, WS_SIZEBOX for WS_THICKFRAME and WS_CHILDWINDOW for WS_CHILD, and the
/// zero-valued flags add nothing when ORed in.
/// </summary>
internal abstract class WindowStyles
{
    public const uint WS_OVERLAPPED = 0u;

    public const uint WS_POPUP = 2147483648u;

    public const uint WS_CHILD = 1073741824u;

    public const uint WS_MINIMIZE = 536870912u;

    public const uint WS_VISIBLE = 268435456u;

    public const uint WS_DISABLED = 134217728u;

    public const uint WS_CLIPSIBLINGS = 67108864u;

    public const uint WS_CLIPCHILDREN = 33554432u;

    public const uint WS_MAXIMIZE = 16777216u;

    /// <summary>
    /// Equals WS_BORDER | WS_DLGFRAME: 8388608 + 4194304 = 12582912.
    /// </summary>
    public const uint WS_CAPTION = 12582912u;

    public const uint WS_BORDER = 8388608u;

    public const uint WS_DLGFRAME = 4194304u;

    public const uint WS_VSCROLL = 2097152u;

    public const uint WS_HSCROLL = 1048576u;

    public const uint WS_SYSMENU = 524288u;

    public const uint WS_THICKFRAME = 262144u;

    public const uint WS_GROUP = 131072u;

    public const uint WS_TABSTOP = 65536u;

    /// <summary>
    /// Same value as WS_GROUP, just as WS_MAXIMIZEBOX equals WS_TABSTOP, so these pairs cannot be
    /// told apart once combined.
    /// </summary>
    public const uint WS_MINIMIZEBOX = 131072u;

    public const uint WS_MAXIMIZEBOX = 65536u;

    public const uint WS_TILED = 0u;

    public const uint WS_ICONIC = 536870912u;

    public const uint WS_SIZEBOX = 262144u;

    /// <summary>
    /// OVERLAPPED | CAPTION | SYSMENU | THICKFRAME | MINIMIZEBOX | MAXIMIZEBOX: 12582912 + 524288 +
    /// 262144 + 131072 + 65536 = 13565952.
    /// </summary>
    public const uint WS_OVERLAPPEDWINDOW = 13565952u;

    public const uint WS_TILEDWINDOW = 13565952u;

    /// <summary>
    /// WS_POPUP | WS_BORDER | WS_SYSMENU: 2147483648 + 8388608 + 524288 = 2156396544.
    /// </summary>
    public const uint WS_POPUPWINDOW = 2156396544u;

    public const uint WS_CHILDWINDOW = 1073741824u;

    public const uint WS_EX_DLGMODALFRAME = 1u;

    public const uint WS_EX_NOPARENTNOTIFY = 4u;

    public const uint WS_EX_TOPMOST = 8u;

    public const uint WS_EX_ACCEPTFILES = 16u;

    public const uint WS_EX_TRANSPARENT = 32u;

    public const uint WS_EX_MDICHILD = 64u;

    public const uint WS_EX_TOOLWINDOW = 128u;

    public const uint WS_EX_WINDOWEDGE = 256u;

    public const uint WS_EX_CLIENTEDGE = 512u;

    public const uint WS_EX_CONTEXTHELP = 1024u;

    public const uint WS_EX_RIGHT = 4096u;

    public const uint WS_EX_LEFT = 0u;

    public const uint WS_EX_RTLREADING = 8192u;

    public const uint WS_EX_LTRREADING = 0u;

    public const uint WS_EX_LEFTSCROLLBAR = 16384u;

    public const uint WS_EX_RIGHTSCROLLBAR = 0u;

    public const uint WS_EX_CONTROLPARENT = 65536u;

    public const uint WS_EX_STATICEDGE = 131072u;

    public const uint WS_EX_APPWINDOW = 262144u;

    /// <summary>
    /// WS_EX_WINDOWEDGE | WS_EX_CLIENTEDGE = 256 + 512; WS_EX_PALETTEWINDOW below adds
    /// WS_EX_TOOLWINDOW and WS_EX_TOPMOST, 256 + 128 + 8 = 392.
    /// </summary>
    public const uint WS_EX_OVERLAPPEDWINDOW = 768u;

    public const uint WS_EX_PALETTEWINDOW = 392u;

    public const uint WS_EX_LAYERED = 524288u;

    public const uint WS_EX_NOINHERITLAYOUT = 1048576u;

    public const uint WS_EX_LAYOUTRTL = 4194304u;

    public const uint WS_EX_COMPOSITED = 33554432u;

    public const uint WS_EX_NOACTIVATE = 134217728u;
}
