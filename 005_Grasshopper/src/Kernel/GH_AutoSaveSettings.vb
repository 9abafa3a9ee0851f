Namespace Grasshopper.Kernel
  ''' <summary>
  ''' The auto-save choices kept in the settings: whether documents save an automatic copy at all,
  ''' and for which kinds of change ("AutoSave_Enabled", "AutoSave_" and the trigger name).
  ''' </summary>
  Public NotInheritable Class GH_AutoSaveSettings
    Private Sub New()
    End Sub

    ''' <summary>
    ''' True when auto-save is on and the trigger is one of the changes that save a copy.
    ''' </summary>
    Public Shared Function AutosaveFilter(ByVal trigger As GH_AutoSaveTrigger) As Boolean
      If Not Instances.Settings.GetValue("AutoSave_Enabled", True) Then Return False
      Return Instances.Settings.GetValue("AutoSave_" & trigger.ToString(), True)
    End Function
  End Class
End Namespace
