' The component libraries built with this program that use its Friend members.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("IOComponents")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CurveComponents")>
