Namespace Grasshopper.GUI
  ''' <summary>The content of a tooltip, filled in by the object under the cursor.</summary>
  Public Interface IGH_Tooltip
    Property Title As String
    Property Text As String
    Property Description As String
    Property Icon As Bitmap
  End Interface
End Namespace
