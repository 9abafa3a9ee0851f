' Describes a settings page for the default preview material colours through IGH_SettingFrontend.
' Its category, name and keywords identify the page, and SettingsUI builds the control that edits
' the values.
Imports Grasshopper.GUI.SettingsControls
Imports System.Windows.Forms

Namespace Grasshopper.GUI
  Public Class GH_PreviewSettingsUI
    Implements IGH_SettingFrontend

#Region " IGH_SettingFrontend Members "

    Public ReadOnly Property Category() As String Implements IGH_SettingFrontend.Category
      Get
        Return "Viewport"
      End Get
    End Property

    Public ReadOnly Property Keywords() As System.Collections.Generic.IEnumerable(Of String) Implements IGH_SettingFrontend.Keywords
      Get
        ' Both spellings of colour are listed, so either form matches.
        Return New String() {"Preview", "Colour", "Color", "Geometry", "Viewport", "Shade"}
      End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGH_SettingFrontend.Name
      Get
        Return "Default Materials"
      End Get
    End Property

    Public Function SettingsUI() As System.Windows.Forms.Control Implements IGH_SettingFrontend.SettingsUI
      ' A new control is created on each call rather than cached.
      Return New GH_DocumentPreviewColourSettingsFrontEnd
    End Function

#End Region
  End Class
End Namespace
