' A dialog for editing a list of generic data proxies. LoadValues passes the caller's list and a
' type instance to the embedded multiline string editor. Picking an item there shows it in the
' property grid, and grid edits are written back into the editor's text. OK copies the editor's
' valid proxies back into the caller's list. The editor reports setup failure through its
' EditorGotBusted event, which sets a shared flag that LoadValues and the Load handler both check,
' so LoadValues must run before the form is shown.
Imports System.Windows.Forms

Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI
Public Class GH_GenericValueListManager
    ''' <summary>
    ''' The caller's own list, kept by reference; btnOK_Click rewrites it in place so the caller
    ''' sees the result. It is assigned only when LoadValues finishes without the editor reporting
    ''' failure.
    ''' </summary>
    Protected m_list_ref As List(Of IGH_GooProxy)
    ''' <summary>
    ''' Set only by the editor's EditorGotBusted handler and never reset, so one failure during
    ''' loading marks the whole dialog unusable.
    ''' </summary>
    Private m_faulty_setup As Boolean = False

#Region " UI "

    ''' <summary>
    ''' A failed setup is reported and the form closes with Cancel before the user can edit
    ''' anything, so the caller's list is left untouched.
    ''' </summary>
    Private Sub GH_GenericValueListManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (m_faulty_setup = True) Then
            MessageBox.Show("An error occured while populating the Generic Value List Manager." & ASSERT_Util.lf & "The editor will be closed immediately in order to avoid further problems." & ASSERT_Util.lf & "Sorry about that, this should not have happened...", "Generic Editor Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
            Exit Sub
        End If

        GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    End Sub
    ''' <summary>
    ''' Setting DialogResult on a modally shown form closes it, so Escape acts like a cancel button.
    ''' </summary>
    Private Sub GH_GenericValueListManager_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (e.KeyCode = Keys.Escape) Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

#End Region

#Region " List Methods "

    ''' <summary>
    ''' The target type goes in first so the editor knows how to handle the proxies. Because the
    ''' editor signals failure by raising an event rather than returning a value, the flag is
    ''' checked after each call, and the list reference and title are stored only if both calls
    ''' succeed.
    ''' </summary>
    Public Sub LoadValues(ByVal Values As List(Of IGH_GooProxy), ByVal TypeInstance As IGH_Goo)
        Me.ListEditor.SetTargetType(TypeInstance)

        If (m_faulty_setup = True) Then Exit Sub

        Me.ListEditor.SetProxyList(Values)

        If (m_faulty_setup = True) Then Exit Sub

        m_list_ref = Values
        Me.Text = String.Format("{0} value manager", TypeInstance.TypeName)
    End Sub

#End Region

#Region " Multiline String Editor "

    Private Sub ListEditor_EditorGotBusted(ByVal sender As GH_MultilineStringEditor) Handles ListEditor.EditorGotBusted
        m_faulty_setup = True
    End Sub
    ''' <summary>
    ''' A Nothing value means there is no single selected item, so the grid is emptied and disabled
    ''' instead of showing stale properties.
    ''' </summary>
    Private Sub ListEditor_SelectionChanged(ByVal sender As GH_MultilineStringEditor, ByVal value As Kernel.Types.IGH_GooProxy) Handles ListEditor.SelectionChanged
        If (value Is Nothing) Then
            Me.propGrid.SelectedObject = Nothing
            Me.propGrid.Enabled = False
        Else
            Me.propGrid.SelectedObject = value
            Me.propGrid.Enabled = True
            Me.propGrid.ExpandAllGridItems()
        End If
    End Sub
    ''' <summary>
    ''' A property change can alter how the item is written as text, so the editor's text is rebuilt
    ''' from its list. Scroll position and selection are stored beforehand and restored afterward so
    ''' the rebuild does not move the user's view.
    ''' </summary>
    Private Sub propGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles propGrid.PropertyValueChanged
        Me.ListEditor.ScrollState(GH_MultilineStringEditor.GH_StateAction.Store)
        Me.ListEditor.SelectionState(GH_MultilineStringEditor.GH_StateAction.Store)
        Me.ListEditor.ListToBox()
        Me.ListEditor.ScrollState(GH_MultilineStringEditor.GH_StateAction.Restore)
        Me.ListEditor.SelectionState(GH_MultilineStringEditor.GH_StateAction.Restore)
    End Sub

#End Region

    ''' <summary>
    ''' The caller's list is emptied and then refilled in editor order with the non-null proxies
    ''' whose Valid is true. For example, three entries with the second invalid give a list of the
    ''' first and third. A Nothing or empty editor list leaves the caller's list empty.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.m_list_ref.Clear()

        Dim Cache As List(Of IGH_GooProxy) = Me.ListEditor.GetProxyList()
        If (Cache Is Nothing) Then
        ElseIf (Cache.Count <= 0) Then
        Else
            For Each P As IGH_GooProxy In Cache
                If (P Is Nothing) Then
                ElseIf (P.Valid) Then
                    Me.m_list_ref.Add(P)
                End If
            Next
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub


#Region " Help "

    ''' <summary>
    ''' Cancelling the event stops the default help handling, and a popup near the cursor is shown
    ''' instead.
    ''' </summary>
    Private Sub GH_GenericValueListManager_HelpButtonClicked(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        e.Cancel = True

        Dim F As New GH_HtmlFormatter
        F.Title = "Generic list manager"
        F.Description = "This window is the generic data viewer. Most parameters support direct viewing of their persistent data, and this is the window of choice. On the left you'll see the list of all data items. If the data is in a format which can be parsed from a String, you can manually edit the list. If you can't, then this list will be read-only. If you select a single item in the list on the left, its properties will be loaded on the right. Some of these might be editable, others are readonly."
        F.ContactURI = "support@vendor.example"

        F.AddRemark("Next to each entry you'll find the validity icon. If it's green, the item is valid and it will be included in the final list. Yellow and red items will not be included.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
        F.AddRemark("The order of items in the list can be changed by dragging the validity icons.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

        Dim P As New GH_HtmlHelpPopup
        P.LoadHTML(F)
        P.SetLocation(Cursor.Position)
        P.Show(GH_InstanceServer.DocumentEditor)
    End Sub

#End Region

#Region " Menu Functions "

    Private Sub btnNewItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewItem.Click
        Me.ListEditor.AddItem(True)
    End Sub
    ''' <summary>
    ''' A negative SelectedIndex means nothing is selected, so nothing is deleted.
    ''' </summary>
    Private Sub btnDeleteSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteSelection.Click
        Dim i As Integer = Me.ListEditor.SelectedIndex
        If i < 0 Then
        Else
            Me.ListEditor.DeleteItem(i)
        End If
    End Sub

    Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click

    End Sub
    Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click

    End Sub

#End Region
End Class
End Namespace
