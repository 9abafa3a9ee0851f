' Loads the hi-res export zoom, target path and background colour from persisted settings when the
' form opens, keeps the OK button enabled only while the path is usable, and exposes the current
' choices through read-only properties. StorePersistentSettings writes the same three settings
' keys back.
Namespace Grasshopper.GUI
Public Class GH_HiResExportForm

  Private Sub GH_HiResExportForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

    ZoomSlider.Value = System.Convert.ToDecimal(Instances.Settings.GetValue("Canvas:HiResZoom", 2.0R))
    pthFile.Path = Instances.Settings.GetValue("Canvas:HiResPath", String.Empty)
    ' The default is fully transparent white (alpha 0).
    ColourPicker.Colour = Instances.Settings.GetValue("Canvas:HiResColor", Color.FromArgb(0, 255, 255, 255))

    ' Runs the path check once so OK reflects the loaded path; an empty stored path leaves OK
    ' disabled.
    pthFile_PathChanged(pthFile, pthFile.Path)
  End Sub

  Public Sub StorePersistentSettings()

    Instances.Settings.SetValue("Canvas:HiResColor", ColourPicker.Colour)
    ' Rounded to one decimal like ZoomFactor, so 2.34 is stored as 2.3.
    Instances.Settings.SetValue("Canvas:HiResZoom", System.Convert.ToDouble(Math.Round(ZoomSlider.Value, 1)))
    Instances.Settings.SetValue("Canvas:HiResPath", pthFile.Path)

  End Sub

  Private Sub pthFile_PathChanged(ByVal sender As GH_FolderPathBrowser, ByVal nPath As String) Handles pthFile.PathChanged
    ' A null, empty or invalid path disables OK, and each check returns early.
    If (nPath Is Nothing) Then btnOK.Enabled = False : Return
    If (nPath.Length = 0) Then btnOK.Enabled = False : Return
    If Not GH_FolderPathBrowser.IsValidPath(nPath) Then btnOK.Enabled = False : Return

    btnOK.Enabled = True
  End Sub

  Public ReadOnly Property ZoomFactor As Single
    Get
      Return System.Convert.ToSingle(Math.Round(ZoomSlider.Value, 1))
    End Get
  End Property

  Public ReadOnly Property FilePath As String
    Get
      Return pthFile.Path
    End Get
  End Property

  Public ReadOnly Property CanvasColor As Color
    Get
      Return ColourPicker.Colour
    End Get
  End Property

End Class
End Namespace
