Imports Grasshopper.GUI
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Script

  ''' <summary>
  ''' Represents the GH_CodeEditorButton which, when clicked, shows a
  ''' font selection dialog which allows the user to select a new
  ''' font for the code editor to use thus allowing the look of the
  ''' code editor to be customized by the user.
  ''' </summary>
  Public Class GH_FontPickButton
    Inherits GH_ScriptEditorButton

#Region " Private Members "

    Private m_icon As Bitmap

#End Region

#Region " ScriptEditorButton Overrides "

    ''' <summary>
    ''' Applies the saved font as the window is created. A blank setting, or one that does not
    ''' parse, leaves the editor's current font.
    ''' </summary>
    Public Overrides Sub FormHandleCreated(window As GH_ScriptEditor)
      m_icon = My.Resources.Res_ContextMenu.Font_Trebuchet_16x16
      Dim fontString = Instances.Settings.GetValue("ScriptEditor:Font", String.Empty)
      If String.IsNullOrWhiteSpace(fontString) = False Then
        Dim font = GH_FontServer.StringToFont(fontString)
        If font IsNot Nothing Then window.EditorFont = font
      End If
    End Sub

    ''' <summary>
    ''' Icon returns Nothing after this and before FormHandleCreated.
    ''' </summary>
    Public Overrides Sub FormHandleDestroyed(window As GH_ScriptEditor)
      If m_icon IsNot Nothing Then
        m_icon.Dispose()
        m_icon = Nothing
      End If
    End Sub

    Public Overrides Sub RespondToMouseDown(window As GH_ScriptEditor, e As System.Windows.Forms.MouseEventArgs)
      ' Nothing means the dialog was cancelled, so nothing changes.
      Dim font = GH_FontPicker.ShowFontPickerWindow(window.EditorFont)
      If font IsNot Nothing Then
        Dim prev = GH_FontServer.FontToString(window.EditorFont)
        Dim curr = GH_FontServer.FontToString(font)
        ' Serialized forms are compared so the setting is written only when the font really
        ' changed.
        If prev.Equals(curr, StringComparison.Ordinal) = False Then
          Instances.Settings.SetValue("ScriptEditor:Font", curr)
          window.EditorFont = font
        End If
      End If
    End Sub

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return m_icon
      End Get
    End Property

    Public Overrides Sub PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs)
      e.Title = "Editor Font"
      e.Text = "Set editor font"
      e.Icon = Me.Icon
    End Sub

#End Region

  End Class

End Namespace
