Option Explicit On 'Obviously...
Option Strict On 'Avoid implicit type conversions

Namespace Grasshopper.GUI

  ''' <summary>
  ''' Puts an editable text box into a drop-down. When focus locking is on, Commit and Cancel items
  ''' sit directly below it and the parent menus are locked while the text has focus.
  ''' </summary>
  Public Class EH_MenuTextBoxCollection

#Region " Fields and Properties "

    Protected m_OriginalText As String 'In case the user presses ESC in the main input area, restore the old value
    Protected m_ItemIndex As Integer = -1 'To remember where the cut needs to happen

    Protected m_TextItem As ToolStripTextBox 'The actual user-modifiable text section
    Protected m_CommitItem As ToolStripMenuItem 'Commit changes to string
    Protected m_CancelItem As ToolStripMenuItem 'Cancel changes to string

    Protected m_DropDown As ToolStripDropDown 'Reference to the drop-down
    Protected m_LockFocus As Boolean 'Disable focus while user edits the string

#End Region

#Region " Events "

    Public Event TextChanged(ByVal sender As EH_MenuTextBoxCollection, ByVal nText As String)
    Public Event KeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)

#End Region

#Region " Constructor "

    Public Sub New(ByVal nDropDown As ToolStripDropDown, ByVal nText As String, ByVal bLockFocus As Boolean)

      'Keep record of the initial text
      m_OriginalText = nText
      m_DropDown = nDropDown

      m_TextItem = New ToolStripTextBox()
      m_TextItem.Text = nText
      m_TextItem.BorderStyle = BorderStyle.FixedSingle

      AddHandler m_TextItem.GotFocus, AddressOf TextItemGotFocus
      AddHandler m_TextItem.TextChanged, AddressOf TextItemTextChanged
      AddHandler m_TextItem.KeyDown, AddressOf TextKeyDown

      m_LockFocus = bLockFocus

      'Add to the collection
      m_ItemIndex = nDropDown.Items.Add(m_TextItem)

      'Prepare the commit/cancel mini-menu
      CreateCommitCancelItems(False)

    End Sub

#End Region

#Region " Custom Properties "

    Public Property Width() As Integer
      Get
        Return m_TextItem.TextBox.Width
      End Get
      Set(ByVal value As Integer)
        ' Zero or negative widths are ignored.
        If value > 0 Then m_TextItem.TextBox.Width = value
      End Set
    End Property

    Public Property OriginalText() As String
      Get
        Return m_OriginalText
      End Get
      Set(ByVal value As String)
        m_OriginalText = value
      End Set
    End Property

    Public Property Text() As String
      Get
        If m_TextItem Is Nothing Then Return m_OriginalText
        Return m_TextItem.Text
      End Get
      Set(ByVal value As String)
        If m_TextItem Is Nothing Then Return
        m_TextItem.Text = value
      End Set
    End Property

    Public ReadOnly Property TextBoxItem() As ToolStripTextBox
      Get
        Return m_TextItem
      End Get
    End Property

#End Region

#Region " Selection methods "

    ''' <summary>
    ''' Walks up the owner chain and returns every ancestor drop-down. It excludes this drop-down
    ''' and any top-level strip that is not a drop-down. The list is empty when the drop-down has no
    ''' owner item.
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

    Private Sub CreateCommitCancelItems(ByVal bEnabled As Boolean)

      'If the user does not want to lock this item, don't create the toolstrip items
      If Not m_LockFocus Then Return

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

    End Sub

    Private Sub TextItemGotFocus(ByVal sender As Object, ByVal e As EventArgs)

      'If the user does not want to lock this item, don't create the toolstrip items
      If Not m_LockFocus Then Return

      Dim ls As List(Of ToolStripDropDown) = CascadingDropDowns()
      For Each tsdd As ToolStripDropDown In ls
        ' Disabled ancestors do not react to the mouse while the text is being edited.
        tsdd.Enabled = False
      Next

      ' Does nothing if the items already exist; only their Enabled state changes below.
      CreateCommitCancelItems(False)

      If m_CommitItem IsNot Nothing Then m_CommitItem.Enabled = True
      If m_CancelItem IsNot Nothing Then m_CancelItem.Enabled = True

    End Sub

    Private Sub TextItemTextChanged(ByVal sender As Object, ByVal e As EventArgs)
      RaiseEvent TextChanged(Me, m_TextItem.Text)
    End Sub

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
    ''' Commit is reported as an Enter key press, so listeners handle it exactly like pressing Enter
    ''' in the box.
    ''' </summary>
    Private Sub CommitItemClick(ByVal sender As Object, ByVal e As EventArgs)

      'Raise the OnKeyDown event, using the RETURN key
      TextKeyDown(m_TextItem, New KeyEventArgs(Keys.Enter))

      CloseEntireMenuStructure()

    End Sub

    ''' <summary>
    ''' The original text is restored before Enter is raised. Listeners first get TextChanged with
    ''' the old value (if it differed), then the same Enter as Commit.
    ''' </summary>
    Private Sub CancelItemClick(ByVal sender As Object, ByVal e As EventArgs)

      'Restore the original text, then raise the OnKeyDown event, using the RETURN key
      m_TextItem.Text = m_OriginalText
      TextKeyDown(m_TextItem, New KeyEventArgs(Keys.Enter))

      CloseEntireMenuStructure()

    End Sub

    ''' <summary>
    ''' Hides this drop-down first, then every ancestor drop-down, nearest first.
    ''' </summary>
    Public Sub CloseEntireMenuStructure()

      m_DropDown.Hide()

      Dim ls As List(Of ToolStripDropDown) = CascadingDropDowns()

      For Each tsdd As ToolStripDropDown In ls
        tsdd.Hide()
      Next

    End Sub

#End Region

  End Class

End Namespace
