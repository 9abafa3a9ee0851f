Namespace Grasshopper.GUI
  ''' <summary>
  ''' The kind of item a marker points at.
  ''' </summary>
  Public Enum GH_MarkerType
    DocumentObject
    RibbonTab
    RibbonIcon
  End Enum
End Namespace
