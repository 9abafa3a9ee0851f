' Hosts any WinForms control as an item of a drop-down menu, with "Commit changes" and "Cancel
' changes" items inserted directly below it. The constructor adds the host, then creates both
' items disabled; when focus locking is off they are also hidden. When locking is on and the
' control gets focus, every ancestor drop-down is disabled and both items are enabled. Key presses
' in the control and clicks on the two items all leave through the one KeyDown event: a commit
' sends Enter and a cancel sends Escape, then the whole menu chain is hidden and closed.
Option Explicit On 'Obviously...
Option Strict On 'Avoid implicit type conversions

Namespace Grasshopper.GUI
  Public Class EH_MenuCustomControlCollection

#Region " Fields and Properties "

    Protected m_CustomItem As Control  'The actual user-modifiable section
    Protected m_CommitItem As ToolStripMenuItem 'Commit changes
    Protected m_CancelItem As ToolStripMenuItem 'Cancel changes

    Protected m_DropDown As ToolStripDropDown 'Reference to the drop-down
    Protected m_ItemIndex As Integer   'Assigned drop-down item index

    Protected m_LockFocus As Boolean  'Disable focus while user edits the control

#End Region

#Region " Events "

    Public Event KeyDown(ByVal sender As EH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)

#End Region

#Region " Constructor "

    ''' <summary>
    ''' A bWidth of zero or less leaves the host auto-sized. A positive width fixes the host and the
    ''' control to that width and docks the control to fill the host.
    ''' </summary>
    Public Sub New(ByVal nDropDown As ToolStripDropDown, ByVal nControl As Control, ByVal bLockFocus As Boolean, ByVal bWidth As Int32)

      m_DropDown = nDropDown
      m_CustomItem = nControl

      'Wrap custom control in a ToolStripControlHost
      Dim ch As New ToolStripControlHost(nControl)

      If bWidth > 0 Then
        ch.AutoSize = False
        ch.Width = bWidth

        nControl.Width = bWidth
        nControl.Dock = DockStyle.Fill
      End If

      AddHandler m_CustomItem.GotFocus, AddressOf ItemGotFocus
      AddHandler m_CustomItem.KeyDown, AddressOf TextKeyDown

      ' This must be set before CreateCommitCancelItems runs, because that method hides the new
      ' items when locking is off.
      m_LockFocus = bLockFocus

      'Add to the collection
      m_ItemIndex = nDropDown.Items.Add(ch)

      'Prepare the commit/cancel mini-menu
      CreateCommitCancelItems(False)

    End Sub

#End Region

#Region " Custom Properties "

    Public ReadOnly Property Control() As Control
      Get
        Return m_CustomItem
      End Get
    End Property

    Public ReadOnly Property CommitItem() As ToolStripMenuItem
      Get
        Return m_CommitItem
      End Get
    End Property

    Public ReadOnly Property CancelItem() As ToolStripMenuItem
      Get
        Return m_CancelItem
      End Get
    End Property

#End Region

#Region " Selection methods "

    ''' <summary>
    ''' Walks up the OwnerItem chain from the item that opened m_DropDown and collects each owner
    ''' that is itself a drop-down. A top-level menu strip is not a ToolStripDropDown, so it is left
    ''' out. The list is empty when m_DropDown was not opened from an item.
    ''' </summary>
    Protected Function CascadingDropDowns() As List(Of ToolStripDropDown)
      Dim result As New List(Of ToolStripDropDown)

      Dim tsi As ToolStripItem = m_DropDown.OwnerItem
      If tsi Is Nothing Then Return result

      Do
        If TypeOf (tsi.Owner) Is ToolStripDropDown Then result.Add(CType(tsi.Owner, ToolStripDropDown))
        tsi = tsi.OwnerItem
      Loop Until tsi Is Nothing

      Return result
    End Function

#End Region

#Region " Commit & Cancel "

    ''' <summary>
    ''' Each item is created at most once, so later calls only reuse them. They are inserted at
    ''' m_ItemIndex + 1 and + 2, which puts them right under the host only while that index still
    ''' points at it.
    ''' </summary>
    Private Sub CreateCommitCancelItems(ByVal bEnabled As Boolean)

      'Prepare new items for the commit and cancel actions
      If m_CommitItem Is Nothing Then
        m_CommitItem = New ToolStripMenuItem("Commit changes", My.Resources.OK_16x16, AddressOf CommitItemClick)
        m_CommitItem.Enabled = bEnabled
        AddHandler m_CommitItem.MouseEnter, AddressOf CommitMouseEnter

        m_DropDown.Items.Insert(m_ItemIndex + 1, m_CommitItem)
      End If

      If m_CancelItem Is Nothing Then
        m_CancelItem = New ToolStripMenuItem("Cancel changes", My.Resources.Error_16x16, AddressOf CancelItemClick)
        m_CancelItem.Enabled = bEnabled
        AddHandler m_CancelItem.MouseEnter, AddressOf CancelMouseEnter

        m_DropDown.Items.Insert(m_ItemIndex + 2, m_CancelItem)
      End If

      If Not m_LockFocus Then
        m_CommitItem.Visible = False
        m_CancelItem.Visible = False
      End If

    End Sub

    ''' <summary>
    ''' Disabling the ancestor drop-downs keeps the user inside this drop-down until they commit or
    ''' cancel.
    ''' </summary>
    Private Sub ItemGotFocus(ByVal sender As Object, ByVal e As EventArgs)

      'If the user does not want to lock this item, leave the drop-downs enabled
      If Not m_LockFocus Then Return

      Dim ls As List(Of ToolStripDropDown) = CascadingDropDowns()
      For Each tsdd As ToolStripDropDown In ls
        tsdd.Enabled = False
      Next

      ' Both items already exist from the constructor, so their Enabled flags are set explicitly
      ' just below.
      CreateCommitCancelItems(True)

      If m_CommitItem IsNot Nothing Then m_CommitItem.Enabled = True
      If m_CancelItem IsNot Nothing Then m_CancelItem.Enabled = True

    End Sub

    ''' <summary>
    ''' Re-raises the key press with this collection as the sender, so listeners get the wrapper
    ''' rather than the raw control.
    ''' </summary>
    Private Sub TextKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
      RaiseEvent KeyDown(Me, e)
    End Sub


    Private Sub CommitMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
      m_CommitItem.Select()
    End Sub

    Private Sub CancelMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
      m_CancelItem.Select()
    End Sub


    ''' <summary>
    ''' PrepareForCommit runs before the Enter event, so an IEH_Embeddable control can finish its
    ''' value before handlers read it.
    ''' </summary>
    Private Sub CommitItemClick(ByVal sender As Object, ByVal e As EventArgs)

      If TypeOf Me.Control Is IEH_Embeddable Then
        Dim ctl As IEH_Embeddable = CType(Me.Control, IEH_Embeddable)
        ctl.PrepareForCommit()
      End If

      'Raise the OnKeyDown event, using the RETURN key
      TextKeyDown(m_CustomItem, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Enter))

      CloseEntireMenuStructure()

    End Sub

    Private Sub CancelItemClick(ByVal sender As Object, ByVal e As EventArgs)

      If TypeOf Me.Control Is IEH_Embeddable Then
        Dim ctl As IEH_Embeddable = CType(Me.Control, IEH_Embeddable)
        ctl.PrepareForCancel()
      End If

      'Raise the OnKeyDown event, using the ESCAPE key
      TextKeyDown(m_CustomItem, New System.Windows.Forms.KeyEventArgs(Keys.Escape))

      CloseEntireMenuStructure()

    End Sub

    ''' <summary>
    ''' Hides this drop-down and then each ancestor from CascadingDropDowns. Close is then called
    ''' with the AppClicked reason.
    ''' </summary>
    Public Sub CloseEntireMenuStructure()

      m_DropDown.Hide()

      Dim ls As List(Of ToolStripDropDown) = CascadingDropDowns()

      For Each tsdd As ToolStripDropDown In ls
        tsdd.Hide()
      Next

      m_DropDown.Close(ToolStripDropDownCloseReason.AppClicked)

    End Sub

#End Region

  End Class

End Namespace
