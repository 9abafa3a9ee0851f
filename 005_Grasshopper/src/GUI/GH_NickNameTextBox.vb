' Lets the user edit a nickname and an icon display mode. Setting OldNickName or OldIconMode
' stores the starting value and also resets the matching pending value. Typing in the text box and
' clicking the icon panel change only the pending values, and each change raises a change event.
' Enter raises the accept event and Escape raises the cancel event, so the host then either reads
' NewNickName and NewIconMode or discards them. Set the Old properties before editing begins,
' because their setters overwrite any pending edits.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Namespace Grasshopper.GUI
''' <summary>
''' Defines a light weight nickname text box.
''' </summary>
Public Class GH_NickNameTextBox
    Inherits UserControl

#Region " Control Implementation "

    ''' <summary>
    ''' Create a new NickNameTextBox.
    ''' </summary>
    Public Sub New()
      InitializeComponent()
      ' At this point the icon mode field still holds its default value, so the panel shows that
      ' mode's image until OldIconMode is set. The tooltip is only assigned later, by the
      ' OldIconMode setter or a panel click.
      UpdateIconModeLabel()
    End Sub

    Public Event NickNameChanged(ByVal sender As Object, ByVal new_name As String)
    Public Event IconModeChanged(ByVal sender As Object, ByVal new_mode As Kernel.GH_IconDisplayMode)

    Public Event NickNameChangeAccepted(ByVal sender As GH_NickNameTextBox)
    Public Event NickNameChangeCancelled(ByVal sender As GH_NickNameTextBox)

    Private m_old_nickname As String
    Private m_old_iconmode As Kernel.GH_IconDisplayMode

    Private m_new_nickname As String
    Private m_new_iconmode As Kernel.GH_IconDisplayMode


#End Region

#Region " Implementation "

    Public Property OldNickName() As String
      Get
        Return m_old_nickname
      End Get
      Set(value As String)
        m_old_nickname = value
        ' Resetting the pending name here throws away any earlier edits, so the old and new names
        ' match until the user types.
        m_new_nickname = value

        ' If the text differs, assigning it fires TextChanged, which raises NickNameChanged with
        ' this same value.
        txtName.Text = value
      End Set
    End Property
    Public Property OldIconMode() As Kernel.GH_IconDisplayMode
      Get
        Return m_old_iconmode
      End Get
      Set(value As Kernel.GH_IconDisplayMode)
        m_old_iconmode = value
        m_new_iconmode = value
        UpdateIconModeLabel()
        FixTooltip()
      End Set
    End Property

    Public ReadOnly Property NewNickName() As String
      Get
        Return m_new_nickname
      End Get
    End Property
    Public ReadOnly Property NewIconMode() As Kernel.GH_IconDisplayMode
      Get
        Return m_new_iconmode
      End Get
    End Property

#End Region


    Private Sub txtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
      m_new_nickname = txtName.Text
      RaiseEvent NickNameChanged(Me, m_new_nickname)
    End Sub

    Private Sub txtName_KeyDown(sender As Object, e As KeyEventArgs) Handles txtName.KeyDown
      Select Case e.KeyCode
        Case Keys.Enter
          RaiseEvent NickNameChangeAccepted(Me)
        ' Keys.Cancel and Escape both cancel, and every other key is ignored here.
        Case Keys.Cancel, Keys.Escape
          RaiseEvent NickNameChangeCancelled(Me)
      End Select
    End Sub

    Private Sub FixTooltip()
      Select Case m_new_iconmode
        Case GH_IconDisplayMode.application
          ttip.SetToolTip(pnlIcon, "Use application setting")
        Case GH_IconDisplayMode.icon
          ttip.SetToolTip(pnlIcon, "Always draw icon")
        Case GH_IconDisplayMode.name
          ttip.SetToolTip(pnlIcon, "Always draw name")
      End Select
    End Sub
    Private Sub pnlIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles pnlIcon.MouseClick
      ' When true, the mode cycles forward: application, name, icon, then back to application. A
      ' right click flips the direction, and so does Ctrl. So a right click while holding Ctrl
      ' cycles forward again.
      Dim flag As Boolean = True
      If e.Button = Windows.Forms.MouseButtons.Right Then flag = Not flag
      ' This test needs Ctrl alone. With Ctrl+Shift, ModifierKeys differs from Keys.Control, so
      ' the direction is not flipped.
      If Control.ModifierKeys = Keys.Control Then flag = Not flag

      If flag Then
        Select Case m_new_iconmode
          Case GH_IconDisplayMode.application
            m_new_iconmode = GH_IconDisplayMode.name
          Case GH_IconDisplayMode.name
            m_new_iconmode = GH_IconDisplayMode.icon
          Case GH_IconDisplayMode.icon
            m_new_iconmode = GH_IconDisplayMode.application
        End Select
      Else
        ' Reverse cycle: application, icon, name, then back to application.
        Select Case m_new_iconmode
          Case GH_IconDisplayMode.application
            m_new_iconmode = GH_IconDisplayMode.icon
          Case GH_IconDisplayMode.name
            m_new_iconmode = GH_IconDisplayMode.application
          Case GH_IconDisplayMode.icon
            m_new_iconmode = GH_IconDisplayMode.name
        End Select
      End If

      UpdateIconModeLabel()
      FixTooltip()

      ' Only the pending mode changes here. OldIconMode keeps its value, so the host can still
      ' discard the change.
      RaiseEvent IconModeChanged(Me, m_new_iconmode)
    End Sub

    Private Sub UpdateIconModeLabel()
      Select Case m_new_iconmode
        Case GH_IconDisplayMode.application
          pnlIcon.Image = My.Resources.Res_ContextMenu.Component_Display_Default
        Case GH_IconDisplayMode.icon
          pnlIcon.Image = My.Resources.Res_ContextMenu.Component_Display_Icon
        Case GH_IconDisplayMode.name
          pnlIcon.Image = My.Resources.Res_ContextMenu.Component_Display_Name
      End Select

      ' Forces the panel to repaint with the new image.
      pnlIcon.Invalidate()
    End Sub
  End Class
End Namespace
