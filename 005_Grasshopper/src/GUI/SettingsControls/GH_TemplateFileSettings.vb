' Keeps the path browser and the central template file setting in step both ways: loading shows
' the stored path and listens for changes, browser edits write back, and handle destruction stops
' listening.
Option Strict Off
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports System.Drawing

Imports Grasshopper
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_TemplateFileSettings
#Region " SETTINGS INTERFACE "

  Private Sub GH_TemplateFileSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    ' Shows the current setting first, so the browser is filled even if the setting never changes.
    TemplateFileChanged()
    AddHandler CentralSettings.TemplateFileChanged, AddressOf TemplateFileChanged
  End Sub
  Private Sub GH_TemplateFileSettings_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed
    ' Stops the central settings event from calling into this control once its window is gone.
    RemoveHandler CentralSettings.TemplateFileChanged, AddressOf TemplateFileChanged
  End Sub

  Private Sub TemplateFileChanged()
    PathBrowser.Path = CentralSettings.TemplateFile
  End Sub

#End Region

#Region " INTERFACE "

  Private Sub PathBrowser_PathChanged(sender As GH_FolderPathBrowser, nPath As String) Handles PathBrowser.PathChanged
    CentralSettings.TemplateFile = nPath
  End Sub

#End Region


End Class
End Namespace
