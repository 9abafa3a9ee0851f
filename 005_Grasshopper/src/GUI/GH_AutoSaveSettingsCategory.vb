' Registers the AutoSave page of the settings dialog with its title and 48-pixel icon, and gives a
' one-line description.
Namespace Grasshopper.GUI
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
  Public Class GH_AutoSaveSettingsCategory
    Inherits GH_SettingsCategory

    Public Sub New()
      MyBase.New("AutoSave", My.Resources.Res_Settings.AutoSave_48x48)
    End Sub

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Settings for the Grasshopper auto-save behaviour"
      End Get
    End Property
  End Class
End Namespace
