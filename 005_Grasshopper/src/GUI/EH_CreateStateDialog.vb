' Shows one row for each state-aware object of a definition, lets the user choose which rows are
' included, and checks the entered state name before closing with OK. AddAllDefinitionObjects must
' run first, because it stores the definition whose state server the OK handler reads. Every
' selection button works through StateList, which rebuilds its list from the panel's child
' controls each time it is read.
Imports Grasshopper.Kernel
Namespace Grasshopper.GUI
Public Class EH_CreateStateDialog
    Protected m_definition As EH_Definition

    Private Sub EH_CreateStateDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        EH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    End Sub


    Private Sub EH_CreateStateDialog_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Return
                btnOK.PerformClick()
            Case Keys.Escape, Keys.Cancel
                btnCancel.PerformClick()
        End Select
    End Sub

    Public Sub AddAllDefinitionObjects(ByVal def As EH_Definition)
        m_definition = def
        Dim sfe As EH_StateObjectFrontEnd

        For Each obj As IEH_DefinitionObject In def.Objects
            ' Objects that are not IEH_StateAwareObject get no row and so can never be included.
            If TypeOf obj Is IEH_StateAwareObject = False Then
                Continue For
            End If
            sfe = New EH_StateObjectFrontEnd
            ' Top docking stacks the rows vertically inside the panel.
            sfe.Dock = DockStyle.Top
            sfe.SetupObject(obj)
            pnlStateObjects.Controls.Add(sfe)
        Next
    End Sub

    Public ReadOnly Property StateList() As List(Of EH_StateObjectFrontEnd)
        Get
            ' A new list is built on each read and skips any panel child that is not a front end,
            ' so the buttons loop over a snapshot.
            Dim items As New List(Of EH_StateObjectFrontEnd)
            For Each ctrl As Control In pnlStateObjects.Controls
                If TypeOf ctrl Is EH_StateObjectFrontEnd Then
                    items.Add(DirectCast(ctrl, EH_StateObjectFrontEnd))
                End If

            Next
            Return items
        End Get
    End Property
    
    Private Sub btnAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAll.Click
        For Each state As EH_StateObjectFrontEnd In StateList
            state.Include = True
        Next

    End Sub

    Private Sub btnNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNone.Click
        For Each state As EH_StateObjectFrontEnd In StateList
            state.Include = False
        Next

    End Sub

    Private Sub btnSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelected.Click
        For Each state As EH_StateObjectFrontEnd In StateList
            ' Rows whose Selected is False are switched off rather than left as they were.
            state.Include = state.Selected
        Next
    End Sub

    Private Sub btnInvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInvert.Click
        For Each state As EH_StateObjectFrontEnd In StateList
            ' Each row flips on its own; for example, three rows with Include True, False, True
            ' become False, True, False.
            state.Include = Not state.Include
        Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        'Check for missing name tag:
        If txtName.TextLength = 0 Then
            ' Only a zero-length name is refused, so a name made of spaces passes. Returning here
            ' does not set DialogResult.
            MessageBox.Show("You must enter a State name before you can record a state", "Missing name", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        'Do a quick check to see if a state with this name exists:
        Dim ss As EH_StateServer = m_definition.StateServer

        For i As Integer = 0 To ss.Count - 1
            ' The comparison is ordinal and so case-sensitive, which means "Base" and "base" count
            ' as different names.
            If txtName.Text.Equals(ss(i).Name, StringComparison.Ordinal) = True Then
                Dim res As DialogResult = MessageBox.Show("A state with this name already exists, " & ASSERT_Util.lf & "if you continue, it will be overwritten. " & ASSERT_Util.lf & "Do you want to continue?", "State overwrite", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
                ' No, Cancel or closing the box all end in Cancel. Yes keeps scanning, so a name
                ' that matches several states asks once for each match.
                If res <> Windows.Forms.DialogResult.Yes Then
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                    Exit Sub
                End If
            End If
        Next
        ' This line is reached only when the name is non-empty and every match was confirmed.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
End Namespace
