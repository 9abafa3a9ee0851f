Namespace Grasshopper.GUI
  ''' <summary>A panel of the editor window reserved for showing a running process.</summary>
  Public Class GH_AnimatedProcessPanel
    Inherits Panel
  End Class
End Namespace
