Namespace Grasshopper.GUI
  ''' <summary>
  ''' A settings page: its category, its name, search keywords and the control that edits it.
  ''' </summary>
  Public Interface IGH_SettingFrontend
    ReadOnly Property Category As String
    ReadOnly Property Name As String
    ReadOnly Property Keywords As IEnumerable(Of String)
    Function SettingsUI() As Windows.Forms.Control
  End Interface
End Namespace
