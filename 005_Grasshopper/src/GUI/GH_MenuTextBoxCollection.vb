' Puts an editable ToolStripTextBox into a drop-down and remembers the text it started with. Text
' changes and key presses are re-raised as events carrying this wrapper. When focus locking is on,
' "Commit changes" and "Cancel changes" items are inserted below the box and enabled when it gets
' focus, and focus also disables all ancestor menus. Commit sends a synthetic Enter. Cancel first
' restores the original text and then also sends Enter, so listeners read the final value from
' Text in their KeyDown handler.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing

Namespace Grasshopper.GUI
  Public Class GH_MenuTextBox

#Region "Members"
    Public Event TextChanged(sender As GH_MenuTextBox, nText As String)
    Public Event KeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)

    Protected m_OriginalText As String
    ''' <summary>
    ''' Remains -1 until the constructor adds the text box, after which it is the box's index in the
    ''' drop-down.
    ''' </summary>
    Protected m_ItemIndex As Integer = -1

    Protected m_TextItem As ToolStripTextBox
    Protected m_CommitItem As ToolStripMenuItem
    Protected m_CancelItem As ToolStripMenuItem
    Protected m_DropDown As ToolStripDropDown
    Protected m_LockFocus As Boolean
#End Region

#Region "Constructors"
    Public Sub New(ByVal nDropDown As ToolStripDropDown, ByVal nText As String, ByVal bLockFocus As Boolean)
      m_OriginalText = nText
      m_DropDown = nDropDown
      m_TextItem = New ToolStripTextBox()
      m_TextItem.Text = nText
      m_TextItem.BorderStyle = BorderStyle.FixedSingle
      AddHandler m_TextItem.GotFocus, AddressOf Me.TextItemGotFocus
      AddHandler m_TextItem.TextChanged, AddressOf Me.TextItemTextChanged
      AddHandler m_TextItem.KeyDown, AddressOf Me.TextKeyDown
      m_LockFocus = bLockFocus
      ' Commit and cancel are placed at this index plus one and plus two, directly below the box.
      m_ItemIndex = nDropDown.Items.Add(m_TextItem)
      Me.CreateCommitCancelItems(False)
    End Sub
#End Region

#Region "Properties"
    Public Property Width As Integer
      Get
        ' Reads and writes the inner TextBox width. The setter ignores zero and negative values.
        Return m_TextItem.TextBox.Width
      End Get
      Set(value As Integer)
        If value > 0 Then m_TextItem.TextBox.Width = value
      End Set
    End Property
    Public Property OriginalText As String
      Get
        Return m_OriginalText
      End Get
      Set(value As String)
        m_OriginalText = value
      End Set
    End Property
    Public Property Text As String
      Get
        ' Falls back to the remembered original text when there is no text item, and the setter
        ' then does nothing.
        If (m_TextItem Is Nothing) Then Return m_OriginalText
        Return m_TextItem.Text
      End Get
      Set(value As String)
        If (m_TextItem Is Nothing) Then Return
        m_TextItem.Text = value
      End Set
    End Property
    Public ReadOnly Property TextBoxItem As ToolStripTextBox
      Get
        Return m_TextItem
      End Get
    End Property
#End Region

#Region "Private Helper Methods"
    Protected Function CascadingDropDowns() As List(Of ToolStripDropDown)
      Dim drops As New List(Of ToolStripDropDown)

      Dim item As ToolStripItem = m_DropDown.OwnerItem
      If item Is Nothing Then Return drops

      Do
        If TypeOf (item.Owner) Is ToolStripDropDown Then drops.Add(DirectCast(item.Owner, ToolStripDropDown))
        item = item.OwnerItem
        If item Is Nothing Then
          Exit Do
        End If
      Loop

      Return drops
    End Function

    Private Sub CreateCommitCancelItems(ByVal bEnabled As Boolean)
      ' An unlocked box never gets commit or cancel items, so those fields stay Nothing, and the
      ' focus handler checks for that before enabling them.
      If Not m_LockFocus Then Return
      If (m_CommitItem Is Nothing) Then
        m_CommitItem = New ToolStripMenuItem("Commit changes", My.Resources.Res_SignalIcons.OK_16x16, New EventHandler(AddressOf Me.CommitItemClick))
        m_CommitItem.Enabled = bEnabled
        AddHandler m_CommitItem.MouseEnter, AddressOf Me.CommitMouseEnter
        m_DropDown.Items.Insert((m_ItemIndex + 1), m_CommitItem)
      End If
      If (m_CancelItem Is Nothing) Then
        m_CancelItem = New ToolStripMenuItem("Cancel changes", My.Resources.Res_SignalIcons.Error_16x16, New EventHandler(AddressOf Me.CancelItemClick))
        m_CancelItem.Enabled = bEnabled
        AddHandler m_CancelItem.MouseEnter, AddressOf Me.CancelMouseEnter
        m_DropDown.Items.Insert((m_ItemIndex + 2), m_CancelItem)
      End If
    End Sub
#End Region

#Region "Private Event Members"
    ''' <summary>
    ''' There is no once-only guard here, so every focus disables the parents again.
    ''' CreateCommitCancelItems only creates items that are still missing.
    ''' </summary>
    Private Sub TextItemGotFocus(sender As Object, e As EventArgs)
      If Not m_LockFocus Then Return

      ' Disabling each ancestor drop-down stops the surrounding menus from being used while the
      ' text is being edited.
      For Each dropdown As ToolStripDropDown In Me.CascadingDropDowns()
        dropdown.Enabled = False
      Next

      ' The items come in disabled and are enabled on the next two lines, so they exist and are
      ' usable whenever locked focus is active.
      Me.CreateCommitCancelItems(False)
      If Not m_CommitItem Is Nothing Then m_CommitItem.Enabled = True
      If Not m_CancelItem Is Nothing Then m_CancelItem.Enabled = True
    End Sub
    Private Sub TextItemTextChanged(sender As Object, e As EventArgs)
      ' The event carries the box's current text, so listeners need not read it back.
      RaiseEvent TextChanged(Me, m_TextItem.Text)
    End Sub
    Private Sub TextKeyDown(sender As Object, e As KeyEventArgs)
      RaiseEvent KeyDown(Me, e)
    End Sub
    Private Sub CommitMouseEnter(sender As Object, e As EventArgs)
      m_CommitItem.Select()
    End Sub
    Private Sub CancelMouseEnter(sender As Object, e As EventArgs)
      m_CancelItem.Select()
    End Sub
    Private Sub CommitItemClick(sender As Object, e As EventArgs)
      ' Commit is reported as a plain Enter press, so KeyDown listeners treat it the same as the
      ' user pressing Enter.
      Me.TextKeyDown(m_TextItem, New KeyEventArgs(Keys.Enter))
      Me.CloseEntireMenuStructure()
    End Sub
    Private Sub CancelItemClick(sender As Object, e As EventArgs)
      ' Restoring first raises TextChanged with the original text. The Enter that follows then
      ' reports that original as the final value.
      m_TextItem.Text = m_OriginalText
      Me.TextKeyDown(m_TextItem, New KeyEventArgs(Keys.Enter))
      Me.CloseEntireMenuStructure()
    End Sub
#End Region

    ''' <summary>
    ''' Hides this drop-down and each ancestor from CascadingDropDowns.
    ''' </summary>
    Public Sub CloseEntireMenuStructure()
      m_DropDown.Hide()
      For Each drop As ToolStripDropDown In Me.CascadingDropDowns()
        drop.Hide()
      Next
    End Sub

  End Class

  ''' <summary>The earlier name of GH_MenuTextBox.</summary>
  Public Class GH_MenuTextBoxCollection
    Inherits GH_MenuTextBox
    Public Sub New(ByVal nDropDown As ToolStripDropDown, ByVal nText As String, ByVal bLockFocus As Boolean)
      MyBase.New(nDropDown, nText, bLockFocus)
    End Sub
  End Class
End Namespace
