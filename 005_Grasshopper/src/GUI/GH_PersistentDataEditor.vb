' Shows the items of a GH_Structure as a list of goo proxies, with a property grid for the
' selected item, and builds a structure back from that list. SetData makes one proxy per item of
' the flattened data. GetData collects the owners of the valid proxies into a single branch.
' Selecting a line loads its proxy into the grid, and grid edits are pushed back to the list.
' Escape closes the form, and a close with no result counts as Cancel.
Imports System.ComponentModel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI

Namespace Grasshopper.GUI
Public Class GH_PersistentDataEditor
  Inherits Form

  Private Sub GH_GenericValueListManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

  Private Sub GH_GenericValueListManager_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    If (e.KeyCode = Keys.Escape) Then
      Me.Close()
    End If
  End Sub

  Private Sub GH_PersistentDataEditor_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    ' Closing by Escape or the title bar leaves DialogResult at None. Mapping it to Cancel means
    ' callers only have to check for OK.
    If (Me.DialogResult = DialogResult.None) Then
      Me.DialogResult = DialogResult.Cancel
    End If
  End Sub

  Public Sub SetData(Of T As {IGH_Goo})(data As GH_Structure(Of T), typeInstance As IGH_Goo)
    Me.Text = String.Format("{0} persistent data", typeInstance.TypeName)
    Me.ProxyList.SetTargetType(typeInstance)
    ' Only the items are passed, one proxy each from AllData(True), so branch paths are lost.
    ' GetData always returns a single branch.
    Me.ProxyList.SetProxyList(data.AllData(True).Select(Function(item) item.EmitProxy()).ToList())
  End Sub

  Public Function GetData(Of T As {IGH_Goo})() As GH_Structure(Of T)
    ' The valid entries only, in the order of the list, in one branch.
    Dim valid = New GH_Structure(Of T)
    ' Proxies that are Nothing or not Valid are dropped, and order follows the list. For example,
    ' five lines with two invalid give one branch of three items. DirectCast throws if a
    ' ProxyOwner is not a T.
    valid.AppendRange(Me.ProxyList.GetProxyList().Where(Function(proxy) proxy IsNot Nothing AndAlso proxy.Valid).Select(Function(proxy) DirectCast(proxy.ProxyOwner, T)))
    Return valid
  End Function

  Private Sub ProxyList_SelectionChanged(sender As GH_MultilineStringEditor, value As IGH_GooProxy) Handles ProxyList.SelectionChanged
    Try
      ' The list reports the proxy of the line the selection is on, or Nothing.
      Dim selection = New List(Of Object) From {value}
      If (selection Is Nothing OrElse selection.Count = 0) Then
        Me.propGrid.SelectedObject = Nothing
      Else
        ' NullPredicate removes the Nothing that a cleared selection produces, so the grid gets
        ' Nothing instead of an array holding a null.
        selection.RemoveAll(AddressOf NullPredicate)

        If selection.Count = 0 Then
          Me.propGrid.SelectedObject = Nothing
        Else
          Me.propGrid.SelectedObjects = selection.ToArray()
        End If
      End If
    Catch ex As Exception
      ' Any failure while loading the grid just leaves it empty instead of breaking the dialog.
      Me.propGrid.SelectedObject = Nothing
    End Try
  End Sub

  Private Function NullPredicate(instance As Object) As Boolean
    Return instance Is Nothing
  End Function

  Private Sub ProxyList_DataChanged(sender As Object, e As EventArgs)
    Me.propGrid.Refresh()
  End Sub

  Private Sub propGrid_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles propGrid.PropertyValueChanged
    ' ListToBox runs after every grid edit so the list reflects the changed proxy.
    Me.ProxyList.ListToBox()
  End Sub

  Private Sub GH_GenericValueListManager_HelpButtonClicked(sender As Object, e As CancelEventArgs)
    ' Cancelling stops the form's default help-cursor mode; the popup below is shown instead.
    e.Cancel = True

    Dim html = New GH_HtmlFormatter()
    html.Title = "Generic list manager"
    html.Description = "This window is the generic data viewer. Most parameters support direct viewing of their persistent data, and this is the window of choice. On the left you'll see the list of all data items. If the data is in a format which can be parsed from text, you can manually edit the list. If you can't, then this list will be read-only. If you select a single item in the list on the left, its properties will be loaded on the right. Some of these might be editable, others are readonly."
    html.ContactURI = "https://discourse.teltera.com/"
    html.AddRemark("Next to each entry you'll find the validity icon. If it's green, the item is valid and it will be included in the final list. Yellow and red items will not be included.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    html.AddRemark("The order of items in the list can be changed by dragging the validity icons.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Dim popup = New GH_HtmlHelpPopup()
    popup.LoadHTML(html)
    ' The popup opens at the mouse pointer and is owned by the main document editor.
    popup.SetLocation(Cursor.Position)
    popup.Show(Instances.DocumentEditor)
  End Sub
End Class
End Namespace
