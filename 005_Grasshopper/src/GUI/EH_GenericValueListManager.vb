' A modal dialog for editing a list of value proxies of one target type. The caller hands over the
' list and a type instance through LoadValues before showing the form. The embedded list editor
' shows the items as text, and a property grid shows whichever item is selected. If the editor
' reports a failure during setup, the Load handler cancels and closes the dialog. OK refills the
' caller's own list with the editor's valid proxies, while Cancel or Escape leave that list
' untouched.
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types

Imports Grasshopper.GUI.HTML
Imports Grasshopper.Plugin

Namespace Grasshopper.GUI
Public Class EH_GenericValueListManager

#Region "lifetime"

  Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

#End Region

#Region "designer buddies"

#End Region

#Region "parent data"
  ''' <summary>
  ''' The caller's list, held by reference: OK rewrites its contents in place, so the caller sees
  ''' the result without any return value.
  ''' </summary>
  Protected m_list_ref As List(Of IEH_GooProxy)
#End Region

#Region "internal values"
  ''' <summary>
  ''' Set by the editor's failure event, which can fire during LoadValues; it is checked there
  ''' between steps and again when the form loads.
  ''' </summary>
  Private m_faulty_setup As Boolean = False
#End Region

#Region "event management"
  Private Sub EH_GenericValueListManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    ' LoadValues runs before the form is shown, so a setup failure can only be reported here;
    ' closing with Cancel means the caller's list is never touched.
    If m_faulty_setup Then
      MessageBox.Show("An error occured while populating the Generic Value List Manager." & ASSERT_Util.lf & "The editor will be closed immediately in order to avoid further problems.", "Generic Editor Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      DialogResult = Windows.Forms.DialogResult.Cancel
      Close()
      Return
    End If

    EH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub
  Private Sub EH_GenericValueListManager_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    ' Setting the result to Cancel closes a modally shown form without writing anything back.
    If e.KeyCode = Keys.Escape Then
      DialogResult = Windows.Forms.DialogResult.Cancel
    End If
  End Sub
#End Region

#Region "method overloads"

#End Region

#Region "class methods and functions"
  ''' <summary>
  ''' Must be called before the dialog is shown. The target type is set before the proxies, and each
  ''' step can trip the failure flag; on failure the method stops before storing the list reference.
  ''' </summary>
  Public Sub LoadValues(ByVal Values As List(Of IEH_GooProxy), ByVal TypeInstance As IEH_Goo)

    ListEditor.SetTargetType(TypeInstance)
    If m_faulty_setup Then Return
    ListEditor.SetProxyList(Values)
    If m_faulty_setup Then Return
    m_list_ref = Values

    ' For example, a TypeName of "Number" gives the title "Number value manager".
    Me.Text = String.Format("{0} value manager", TypeInstance.TypeName)

  End Sub
#End Region

#Region "control management"
  ''' <summary>
  ''' Only records the failure, because the form may not be visible yet; the Load handler acts on
  ''' it.
  ''' </summary>
  Private Sub ListEditor_EditorGotBusted(ByVal sender As EH_MultilineStringEditor) Handles ListEditor.EditorGotBusted

    m_faulty_setup = True

  End Sub

#Region "selection"
  Private Sub ListEditor_SelectionChanged(ByVal sender As EH_MultilineStringEditor, ByVal value As IEH_GooProxy) Handles ListEditor.SelectionChanged

    ' With no item selected, the grid is cleared and disabled so it cannot show or edit a stale
    ' object.
    If value Is Nothing Then

      propGrid.SelectedObject = Nothing
      propGrid.Enabled = False

    Else

      propGrid.SelectedObject = value
      propGrid.Enabled = True
      propGrid.ExpandAllGridItems()

    End If

  End Sub
#End Region

#Region "property gridd"
  ''' <summary>
  ''' A grid edit changes the proxy but not its text in the editor. ListToBox rebuilds the text from
  ''' the list, so scroll and selection are stored before the rebuild and restored after it to keep
  ''' the view from jumping.
  ''' </summary>
  Private Sub propGrid_PropertyValueChanged(ByVal s As System.Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles propGrid.PropertyValueChanged
    ListEditor.ScrollState(EH_MultilineStringEditor.EH_StateAction.Store)
    ListEditor.SelectionState(EH_MultilineStringEditor.EH_StateAction.Store)
    ListEditor.ListToBox()
    ListEditor.ScrollState(EH_MultilineStringEditor.EH_StateAction.Restore)
    ListEditor.SelectionState(EH_MultilineStringEditor.EH_StateAction.Restore)
  End Sub
#End Region

#Region "list execute"
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    ' The list is emptied first and then refilled with the non-null, valid proxies only. For
    ' example, five editor entries with one null and one invalid give three items.
    m_list_ref.Clear()
    Dim preview_list As List(Of IEH_GooProxy) = ListEditor.GetProxyList()

    If preview_list IsNot Nothing AndAlso preview_list.Count > 0 Then
      For Each proxy As IEH_GooProxy In preview_list
        If proxy Is Nothing Then Continue For
        If proxy.Valid Then
          m_list_ref.Add(proxy)
        End If
      Next
    End If
    DialogResult = Windows.Forms.DialogResult.OK
  End Sub
#End Region

#Region "help button"
  Private Sub EH_GenericValueListManager_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
    ' Cancelling the event suppresses the form's default help behaviour; an HTML popup is shown at
    ' the cursor instead.
    e.Cancel = True
    Dim fmt As New EH_HtmlFormatter
    fmt.Title = "Generic list manager"
    fmt.Description = "This window is the generic data viewer. Most parameters support direct viewing of their persistent data, and this is the window of choice. On the left you'll see the list of all data items. If the data is in a format which can be parsed from a String, you can manually edit the list. If you can't, then this list will be read-only. If you select a single item in the list on the left, its properties will be loaded on the right. Some of these might be editable, others are readonly."
    fmt.ContactURI = "contact@vendor.example"
    fmt.AddRemark("Next to each entry you'll find the validity icon. If it's green, the item is valid and it will be included in the final list. Yellow and red items will not be included.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
    fmt.AddRemark("The order of items in the list can be changed by dragging the validity icons.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)


    Dim tip As New EH_HtmlHelpPopup
    tip.LoadHTML(fmt)
    tip.SetLocation(Cursor.Position)
    tip.Show(EH_InstanceServer.ActiveWindow)

  End Sub
#End Region

#Region "Listmanagement layout"

#Region "New Item"
  Private Sub btnNewItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewItem.Click
    ListEditor.AddItem(True)
  End Sub
#End Region
#Region "Delete selection"
  Private Sub btnDeleteSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteSelection.Click

    Dim idx As Integer = ListEditor.SelectedIndex
    ' A negative index means nothing is selected, so nothing is deleted.
    If idx < 0 Then Return
    ListEditor.DeleteItem(idx)

  End Sub
#End Region
#Region "Move selection"
  Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click

  End Sub
  Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click

  End Sub
#End Region

#End Region

#End Region
  
End Class
End Namespace
