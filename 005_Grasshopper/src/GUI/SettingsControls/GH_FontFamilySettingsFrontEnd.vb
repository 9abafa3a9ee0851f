' Lets the user pick one of three font families held by the font server, chosen by calling one
' Represents method before the control loads. Load adds a Reset button, subscribes to the matching
' family-changed event and shows the current family at preview size. Picker changes write the
' family back and expire the layout of the active document. Server changes flow back into the
' picker. If no Represents call is made, the kind stays None and every handler does nothing.
Namespace Grasshopper.GUI.SettingsControls
Public Class GH_FontFamilySettingsFrontEnd

#Region " PRIVATE MEMBERS"

  ''' <summary>
  ''' None means unassigned, and each Select Case skips it.
  ''' </summary>
  Private Enum FontKind
    None = 0
    Standard
    Script
    Console
  End Enum
  ''' <summary>
  ''' The first Represents call wins, because each one assigns only while the value is still None.
  ''' </summary>
  Private m_kind As FontKind = FontKind.None
  ''' <summary>
  ''' This is only the preview size in points; only the family is written back to the server.
  ''' </summary>
  Private Const PreviewSize As Single = 18.0F

#End Region

#Region " EVENT HANDLERS "

  '------------------------------------------------------------------------------------
  Private Sub GH_FontFamilySettingsFrontEnd_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Dim btn As New Button
    AddHandler btn.Click, AddressOf ResetClicked
    btn.Text = "Reset"
    btn.Dock = DockStyle.Right
    FontPicker.FontLabel.Controls.Add(btn)
    ' The width is scaled through UiAdjust after the button is docked into the picker's label.
    btn.Width = UiAdjust(40)

    ' The subscription depends on m_kind, so a Represents call made after Load never hooks an
    ' event.
    Select Case m_kind
      Case FontKind.Standard
        AddHandler Grasshopper.Kernel.GH_FontServer.StandardFamilyChanged, AddressOf FontFamilyChanged
      Case FontKind.Script
        AddHandler Grasshopper.Kernel.GH_FontServer.ScriptFamilyChanged, AddressOf FontFamilyChanged
      Case FontKind.Console
        AddHandler Grasshopper.Kernel.GH_FontServer.ConsoleFamilyChanged, AddressOf FontFamilyChanged
    End Select
    ' This initial sync runs after subscribing so that the picker shows the server's current
    ' family.
    FontFamilyChanged()
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub
  Private Sub GH_FontFamilySettingsFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
    ' All three handlers are removed whatever the kind, because RemoveHandler ignores a delegate
    ' that was never added.
    RemoveHandler Grasshopper.Kernel.GH_FontServer.StandardFamilyChanged, AddressOf FontFamilyChanged
    RemoveHandler Grasshopper.Kernel.GH_FontServer.ScriptFamilyChanged, AddressOf FontFamilyChanged
    RemoveHandler Grasshopper.Kernel.GH_FontServer.ConsoleFamilyChanged, AddressOf FontFamilyChanged
  End Sub

#End Region

#Region " PUBLIC METHODS "

  '------------------------------------------------------------------------------------
  Public Sub RepresentsStandardFamily()
    If m_kind = FontKind.None Then m_kind = FontKind.Standard
  End Sub
  '------------------------------------------------------------------------------------
  Public Sub RepresentsScriptFamily()
    If m_kind = FontKind.None Then m_kind = FontKind.Script
  End Sub
  '------------------------------------------------------------------------------------
  Public Sub RepresentsConsoleFamily()
    If m_kind = FontKind.None Then m_kind = FontKind.Console
  End Sub
#End Region

#Region " PRIVATE METHODS "

  '------------------------------------------------------------------------------------
  Private Sub ResetClicked(sender As Object, e As EventArgs)
    ' Reset restores standard to the system caption family, script to generic sans serif and
    ' console to generic monospace.
    Select Case m_kind
      Case FontKind.Standard
        Grasshopper.Kernel.GH_FontServer.FamilyStandard = SystemFonts.CaptionFont.FontFamily
      Case FontKind.Script
        Grasshopper.Kernel.GH_FontServer.FamilyScript = FontFamily.GenericSansSerif
      Case FontKind.Console
        Grasshopper.Kernel.GH_FontServer.FamilyConsole = FontFamily.GenericMonospace
    End Select
    ' Focus returns to the scroller after the button takes it on click.
    FontPicker.FontScroller.Select()
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub FontFamilyChanged()
    Select Case m_kind
      Case FontKind.Standard
        ' The font is rebuilt only when the name or the size differs, which ends the loop with
        ' FontPicker_FontChanged. For example, if the server switches to family X while the picker
        ' shows Y, the picker becomes X at 18 points, FontChanged fires, the names now match, and
        ' nothing is written back.
        If FontPicker.Font.FontFamily.Name <> Grasshopper.Kernel.GH_FontServer.FamilyStandard.Name OrElse FontPicker.Font.SizeInPoints <> PreviewSize Then
          FontPicker.Font = Grasshopper.Kernel.GH_FontServer.NewFont(Grasshopper.Kernel.GH_FontServer.FamilyStandard, PreviewSize)
        End If
      Case FontKind.Script
        If FontPicker.Font.FontFamily.Name <> Grasshopper.Kernel.GH_FontServer.FamilyScript.Name OrElse FontPicker.Font.SizeInPoints <> PreviewSize Then
          FontPicker.Font = Grasshopper.Kernel.GH_FontServer.NewFont(Grasshopper.Kernel.GH_FontServer.FamilyScript, PreviewSize)
        End If
      Case FontKind.Console
        If FontPicker.Font.FontFamily.Name <> Grasshopper.Kernel.GH_FontServer.FamilyConsole.Name OrElse FontPicker.Font.SizeInPoints <> PreviewSize Then
          FontPicker.Font = Grasshopper.Kernel.GH_FontServer.NewFont(Grasshopper.Kernel.GH_FontServer.FamilyConsole, PreviewSize)
        End If
    End Select
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub FontPicker_FontChanged(sender As Object, e As EventArgs) Handles FontPicker.FontChanged
    Select Case m_kind
      Case FontKind.Standard
        ' Names are compared rather than FontFamily objects, so layouts are expired only when the
        ' family really changes.
        If Grasshopper.Kernel.GH_FontServer.FamilyStandard.Name <> FontPicker.Font.FontFamily.Name Then
          Grasshopper.Kernel.GH_FontServer.FamilyStandard = FontPicker.Font.FontFamily
          ExpireUIElements()
        End If
      Case FontKind.Script
        If Grasshopper.Kernel.GH_FontServer.FamilyScript.Name <> FontPicker.Font.FontFamily.Name Then
          Grasshopper.Kernel.GH_FontServer.FamilyScript = FontPicker.Font.FontFamily
          ExpireUIElements()
        End If
      Case FontKind.Console
        If Grasshopper.Kernel.GH_FontServer.FamilyConsole.Name <> FontPicker.Font.FontFamily.Name Then
          Grasshopper.Kernel.GH_FontServer.FamilyConsole = FontPicker.Font.FontFamily
          ExpireUIElements()
        End If
    End Select
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub ExpireUIElements()
    ' Does nothing when there is no active canvas or the canvas holds no document.
    If Instances.ActiveCanvas IsNot Nothing AndAlso Instances.ActiveCanvas.IsDocument Then
      For Each a As Grasshopper.Kernel.IGH_Attributes In Instances.ActiveCanvas.Document.Attributes
        ' Each attribute's layout is expired so that it is recomputed with the new font before the
        ' repaint below.
        a.ExpireLayout()
      Next
      Instances.ActiveCanvas.Invalidate()
    End If
  End Sub
#End Region

End Class
End Namespace
