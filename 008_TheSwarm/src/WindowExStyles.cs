using System;

namespace TheSwarm
{
    /// <summary>
    /// Extended window styles (the Win32 WS_EX_ values) for CreateParams.ExStyle.
    /// </summary>
    [Flags]
    enum WindowExStyles
    {
        WS_EX_TOOLWINDOW = 0x00000080,
        WS_EX_NOACTIVATE = 0x08000000
    }
}
