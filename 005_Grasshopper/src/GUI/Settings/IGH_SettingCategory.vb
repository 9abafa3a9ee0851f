Namespace Grasshopper.GUI
  ''' <summary>
  ''' A named group of settings pages, found in loaded libraries by the component server.
  ''' </summary>
  Public Interface IGH_SettingCategory
    ReadOnly Property Name As String
    ReadOnly Property Description As String
    ReadOnly Property Icon As Drawing.Bitmap
  End Interface
End Namespace
