// Stand-in for the CAD host's native interop: the developer probes (the text editor's font size, the deliberate crash).
using System;

internal static partial class UnsafeNativeMethods
{
  /// <summary>The font size of the host's annotation text editor, in points.</summary>
  internal static float TextEditFontPointSize = 12f;
  /// <summary>The text editor's font size in half-points, as rich text gives sizes.</summary>
  internal static int RHC_TextEditFontSize() { return (int)Math.Round(TextEditFontPointSize * 2); }

  /// <summary>Ends the process at once, as the host's crash probe does.</summary>
  internal static void ForObviousReasonsBeVeryCareful_Crash(int crashType, IntPtr pointer)
  {
    Environment.FailFast("Crash requested (type " + crashType + ").");
  }
}
