' Lets the user name a new state and choose which state-aware objects of a document it covers.
' AddAllDocumentObjects stores the document and adds one GH_StateObjectFrontEnd row per
' IGH_StateAwareObject, and the toolbar buttons rewrite each row's Include flag through StateList.
' OK validates the name against the document's state server and sets DialogResult for the caller.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_CreateStateDialog

  Protected m_document As GH_Document

  Private Sub GH_CreateStateDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    tlbOptions.ImageScalingSize = New Size(UiAdjust(32), UiAdjust(32))
    ' Default name looks like "Mar-07 14:05", and the month abbreviation follows the current
    ' culture.
    txtName.Text = String.Format("{0:MMM}-{0:dd} {0:HH}:{0:mm}", Date.Now)
    ' Includes every row, but only rows added before the form loads.
    btnAll.PerformClick()
  End Sub

  Private Sub GH_CreateStateDialog_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown

    Select Case e.KeyCode

      ' Enter and Escape route through the buttons, so the keyboard gets the same validation as
      ' clicking.
      Case Keys.Enter, Keys.Return
        btnOK.PerformClick()
        Return

      Case Keys.Cancel, Keys.Escape
        btnCancel.PerformClick()
        Return

    End Select

  End Sub

  Public Sub AddAllDocumentObjects(def As GH_Document)
    ' btnOK_Click reads m_document, so this must run before OK is pressed.
    m_document = def
    For Each obj In def.Objects
      If TypeOf obj Is IGH_StateAwareObject Then
        Dim ctl As New GH_StateObjectFrontEnd()
        ctl.Dock = DockStyle.Top
        ctl.SetupObject(obj)
        pnlStateObjects.Controls.Add(ctl)
      End If
    Next
  End Sub

  Public ReadOnly Property StateList() As List(Of GH_StateObjectFrontEnd)
    Get
      ' Rebuilt from the panel's current controls on each access, skipping controls of other
      ' types.
      Dim lst As New List(Of GH_StateObjectFrontEnd)()
      For Each ctl As Control In pnlStateObjects.Controls
        If TypeOf ctl Is GH_StateObjectFrontEnd Then lst.Add(DirectCast(ctl, GH_StateObjectFrontEnd))
      Next
      Return lst
    End Get
  End Property

  Private Sub btnAll_Click(sender As Object, e As EventArgs) Handles btnAll.Click
    For Each inc As GH_StateObjectFrontEnd In StateList
      inc.Include = True
    Next
  End Sub

  Private Sub btnNone_Click(sender As Object, e As EventArgs) Handles btnNone.Click
    For Each inc As GH_StateObjectFrontEnd In StateList
      inc.Include = False
    Next
  End Sub

  Private Sub btnSelected_Click(sender As Object, e As EventArgs) Handles btnSelected.Click
    For Each inc As GH_StateObjectFrontEnd In StateList
      inc.Include = inc.Selected
    Next
  End Sub

  Private Sub btnInvert_Click(sender As Object, e As EventArgs) Handles btnInvert.Click
    For Each inc As GH_StateObjectFrontEnd In StateList
      inc.Include = Not inc.Include
    Next
  End Sub

  Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

    'Check if a name was entered
    If txtName.TextLength = 0 Then
      System.Windows.Forms.MessageBox.Show("You must enter a State name before you can record a state", "Missing name", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
      ' Leaves DialogResult unset, so the dialog stays open for a name.
      Return
    End If

    'Check if the name already exists
    Dim server As GH_StateServer = m_document.StateServer
    For i = 0 To server.Count - 1
      ' Ordinal comparison is case-sensitive, so "Mar-07" and "mar-07" do not clash.
      If txtName.Text.Equals(server(i).Name, StringComparison.Ordinal) Then
        Dim res = System.Windows.Forms.MessageBox.Show("A state with this name already exists, " & Environment.NewLine &
                                                        "if you continue, it will be overwritten. " & Environment.NewLine &
                                                        "Do you want to continue?", "State overwrite", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
        ' No and Cancel both close as cancelled, while Yes keeps scanning and ends in OK.
        If Not res = DialogResult.Yes Then
          DialogResult = DialogResult.Cancel
          Return
        End If
      End If
    Next

    DialogResult = DialogResult.OK
  End Sub
End Class
End Namespace
