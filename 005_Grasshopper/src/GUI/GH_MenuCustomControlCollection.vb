' Puts an arbitrary WinForms control into a ToolStripDropDown and adds "Commit changes" and
' "Cancel changes" items directly below it. With lockFocus off, both items exist but stay hidden.
' With it on, they show disabled until the control or any of its descendants first gets focus. At
' that point every ancestor drop-down is disabled and the two items are enabled. Commit and cancel
' are reported to callers through the same KeyDown event the control raises, as a synthetic Return
' or Escape, after which the whole menu chain is closed.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing

Namespace Grasshopper.GUI
  Public Class GH_MenuCustomControl

#Region "Members"
    ''' <summary>
    ''' Carries the control's real key presses as well as the synthetic Return or Escape from the
    ''' commit and cancel items, so one handler can react to both.
    ''' </summary>
    Public Event KeyDown(sender As GH_MenuCustomControl, e As KeyEventArgs)

    Private m_customitem As Control
    Private m_commititem As ToolStripMenuItem
    Private m_cancelitem As ToolStripMenuItem
    Private m_dropdown As ToolStripDropDown

    Private m_itemindex As Integer
    Private m_lockfocus As Boolean
    ''' <summary>
    ''' Set on the first focus of any hooked control, so the work in RespondToFocus runs at most
    ''' once per instance.
    ''' </summary>
    Private focus_handled As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New(dropdown As ToolStripDropDown, control As Control, lockFocus As Boolean, width As Integer)
      m_dropdown = dropdown
      m_customitem = control

      Dim control_host As New ToolStripControlHost(control)
      control_host.AutoSize = False

      ' A width of zero or less keeps the control's own width. Either way the control is docked to
      ' fill its host.
      If width <= 0 Then
        control_host.Width = control.Width
        control.Dock = DockStyle.Fill
      Else
        control_host.Width = width
        control.Width = width
        control.Dock = DockStyle.Fill
      End If

      ' Focus often lands on a nested child rather than the outer control, so every descendant
      ' present now gets the GotFocus hook.
      Me.RecursiveFocusHandler(m_customitem)
      AddHandler m_customitem.KeyDown, AddressOf Me.TextKeyDown
      m_lockfocus = lockFocus

      ' The returned index positions commit and cancel: with the host at index 3, commit goes to 4
      ' and cancel to 5.
      m_itemindex = dropdown.Items.Add(control_host)
      Me.CreateCommitCancelItems(False)
    End Sub

    Private Sub RecursiveFocusHandler(ctrl As Control)
      AddHandler ctrl.GotFocus, AddressOf Me.ItemGotFocus
      For Each child In ctrl.Controls
        Me.RecursiveFocusHandler(DirectCast(child, Control))
      Next
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Control As Control
      Get
        Return m_customitem
      End Get
    End Property
    Public ReadOnly Property CommitItem As ToolStripMenuItem
      Get
        Return m_commititem
      End Get
    End Property
    Public ReadOnly Property CancelItem As ToolStripMenuItem
      Get
        Return m_cancelitem
      End Get
    End Property
#End Region

#Region "Private Helper Methods"
    ''' <summary>
    ''' Starts at this drop-down's owner item, so m_dropdown itself is never in the list. It then
    ''' climbs the OwnerItem chain, adding each owner that is a drop-down. A top-level drop-down
    ''' with no owner item gives an empty list.
    ''' </summary>
    Protected Function CascadingDropDowns() As List(Of ToolStripDropDown)
      Dim drops As New List(Of ToolStripDropDown)

      Dim item As ToolStripItem = m_dropdown.OwnerItem
      If item Is Nothing Then Return drops

      Do
        If TypeOf (item.Owner) Is ToolStripDropDown Then drops.Add(DirectCast(item.Owner, ToolStripDropDown))
        item = item.OwnerItem
        If item Is Nothing Then Exit Do
      Loop

      Return drops
    End Function

    Private Sub CreateCommitCancelItems(bEnabled As Boolean)
      If m_commititem Is Nothing Then
        m_commititem = New ToolStripMenuItem("Commit changes", My.Resources.Res_SignalIcons.OK_16x16, AddressOf CommitItemClick)
        m_commititem.Enabled = bEnabled
        AddHandler m_commititem.MouseEnter, AddressOf CommitMouseEnter
        m_dropdown.Items.Insert(m_itemindex + 1, m_commititem)
      End If
      If m_cancelitem Is Nothing Then
        m_cancelitem = New ToolStripMenuItem("Cancel changes", My.Resources.Res_SignalIcons.Error_16x16, AddressOf CancelItemClick)
        m_cancelitem.Enabled = bEnabled
        AddHandler m_cancelitem.MouseEnter, AddressOf CancelMouseEnter
        m_dropdown.Items.Insert(m_itemindex + 2, m_cancelitem)
      End If

      ' Without focus locking, the items are still created but never shown.
      If (Not m_lockfocus) Then
        m_commititem.Visible = False
        m_cancelitem.Visible = False
      End If
    End Sub
#End Region

#Region "Private Event Members"
    Private Sub ItemGotFocus(sender As Object, e As EventArgs)
      Me.RespondToFocus()
    End Sub
    Private Sub RespondToFocus()
      If Me.focus_handled Then Return

      Me.focus_handled = True
      ' The flag is set before this check, so an unlocked instance also ignores every later focus.
      If Not m_lockfocus Then Return

      ' Each parent menu is disabled so it cannot be used while the control is being edited,
      ' leaving commit or cancel as the way out.
      For Each dropdown As ToolStripDropDown In Me.CascadingDropDowns()
        dropdown.Enabled = False
      Next

      ' The items already exist from the constructor, so this only reapplies visibility. The next
      ' two lines do the enabling.
      Me.CreateCommitCancelItems(True)
      If Not m_commititem Is Nothing Then m_commititem.Enabled = True
      If Not m_cancelitem Is Nothing Then m_cancelitem.Enabled = True
    End Sub
    Private Sub TextKeyDown(sender As Object, e As KeyEventArgs)
      RaiseEvent KeyDown(Me, e)
    End Sub
    Private Sub CommitMouseEnter(sender As Object, e As EventArgs)
      m_commititem.Select()
    End Sub
    Private Sub CancelMouseEnter(sender As Object, e As EventArgs)
      m_cancelitem.Select()
    End Sub
    Private Sub CommitItemClick(sender As Object, e As EventArgs)
      ' Gives an embeddable control the chance to finish its value before listeners receive the
      ' Return.
      If TypeOf Me.Control Is IGH_Embeddable Then
        Dim embeddable As IGH_Embeddable = DirectCast(Me.Control, IGH_Embeddable)
        embeddable.PrepareForCommit()
      End If

      TextKeyDown(m_customitem, New KeyEventArgs(Keys.Return))
      Me.CloseEntireMenuStructure()
    End Sub
    Private Sub CancelItemClick(sender As Object, e As EventArgs)
      If TypeOf Me.Control Is IGH_Embeddable Then
        Dim embeddable As IGH_Embeddable = DirectCast(Me.Control, IGH_Embeddable)
        embeddable.PrepareForCancel()
      End If

      ' Cancel is signalled as Escape, so KeyDown listeners tell it apart from commit by the key
      ' code.
      TextKeyDown(m_customitem, New KeyEventArgs(Keys.Escape))
      Me.CloseEntireMenuStructure()
    End Sub
#End Region

    ''' <summary>
    ''' Hides this drop-down and every ancestor returned by CascadingDropDowns, then closes this one
    ''' with the AppClicked reason.
    ''' </summary>
    Public Sub CloseEntireMenuStructure()
      m_dropdown.Hide()
      For Each drop As ToolStripDropDown In Me.CascadingDropDowns()
        drop.Hide()
      Next
      m_dropdown.Close(ToolStripDropDownCloseReason.AppClicked)
    End Sub

  End Class

  ''' <summary>The earlier name of GH_MenuCustomControl.</summary>
  Public Class GH_MenuCustomControlCollection
    Inherits GH_MenuCustomControl
    Public Sub New(dropdown As ToolStripDropDown, control As Control, lockFocus As Boolean, width As Integer)
      MyBase.New(dropdown, control, lockFocus, width)
    End Sub
  End Class
End Namespace
