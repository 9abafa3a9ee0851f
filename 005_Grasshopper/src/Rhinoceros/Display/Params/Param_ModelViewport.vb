' Holds Rhino viewports, which can be entered by typing a viewport name on the command line or by
' choosing from a multi-select list in the parameter menu. The list is rebuilt from the document's
' views, keeping those whose content can be pulled from the active document. Changing the
' selection records an undo step, replaces the persistent data and triggers a new solution.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Display.Types


Namespace Grasshopper.Rhinoceros.Display.Params
Public Class Param_ModelViewport : Inherits GH_ModelContentParam(Of GH_ModelViewport)

#Region "Parameter setup"
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{2AAB104A-5B20-4D8F-A918-FDA5F016C828}")
    End Get
  End Property

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.hidden
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon() As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Viewport_24x24
    End Get
  End Property

  Public Sub New()
    MyBase.New(New GH_InstanceDescription("Viewport", "Viewport", "Contains a collection of rhino viewports", "Params", "Geometry"))
  End Sub
#End Region

#Region "User Interfaces"
  Protected Overrides Function PreferredCast(data As Object) As GH_ModelViewport
    ' Only the nested Attributes type is taken here; for any other input, TryCast yields Nothing.
    Return TryCast(data, GH_ModelViewport.Attributes)
  End Function

  Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelViewport) As GH_GetterResult
    Dim go As New Rhino.Input.Custom.GetString

    ' The active viewport's name is offered as the default, and Enter is accepted, only when it is
    ' a standard modeling viewport.
    If Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.ViewportType = Rhino.Display.ViewportType.StandardModelingViewport Then
      go.SetDefaultString(Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.Name)
      go.AcceptNothing(True)
    End If

    go.SetCommandPrompt(String.Format("{0} Name", TypeName))
    Select Case go.Get
      Case Rhino.Input.GetResult.String

        Dim viewName As String = go.StringResult
        ' Only standard views are searched, and the first one whose main viewport name equals the
        ' typed text wins. With no match the prompt cancels; a match is stored by viewport Id.
        Dim matched As Rhino.Display.RhinoView = Instances.ActiveRhinoDoc.Views.GetStandardRhinoViews().FirstOrDefault(Function(x) x.MainViewport.Name = viewName)

        If matched Is Nothing Then Return GH_GetterResult.cancel

        value = New GH_ModelViewport(matched.MainViewport.Id)
        Return GH_GetterResult.success

      Case Else
        Return GH_GetterResult.cancel
    End Select
  End Function

  ''' <summary>
  ''' Entering several values at once on the command line is not offered; this always cancels.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_ModelViewport)) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function

  Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    If Instances.ActiveRhinoDoc Is Nothing Then Return
    MyBase.Menu_AppendPromptOne(menu)
  End Sub
  Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    ' The list is offered only when nothing is wired in and a document is open, since the refresh
    ' reads from that document.
    If SourceCount <> 0 Then Return
    If Instances.ActiveRhinoDoc Is Nothing Then Return

    Dim listBox As New ListBox
    listBox.BorderStyle = BorderStyle.FixedSingle
    listBox.Width = CInt(200.0F * GH_GraphicsUtil.UiScale)
    listBox.Height = CInt(100.0F * GH_GraphicsUtil.UiScale)
    listBox.SelectionMode = SelectionMode.MultiExtended
    listBox.Sorted = True

    AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)

    Me.RefreshList(listBox)
  End Sub
  Private Sub RefreshList(ByVal listBox As ListBox)
    ' Detaching the handler stops the refill from firing ListBox_SelectedIndexChanged, which would
    ' wipe and rewrite the persistent data. It is reattached at the end.
    RemoveHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    listBox.BeginUpdate()
    listBox.DisplayMember = "FullName"
    listBox.Items.Clear()

    Dim doc = Instances.ActiveRhinoDoc

    ' Every view's main viewport is tried, not only standard ones; PullContent decides whether it
    ' is listed.
    For Each view In doc.Views
      Dim vp = New GH_ModelViewport(view.MainViewport.Id)

      If vp.PullContent(doc) Then
        listBox.Items.Add(vp)
      End If
    Next

    ' Re-selects the stored viewports so the list opens showing the current data.
    For Each src In Me.PersistentData.OfType(Of GH_ModelViewport)()
      listBox.SelectedItems.Add(src)
    Next
    listBox.EndUpdate()
    AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
  End Sub

  Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
    Dim listBox As ListBox = TryCast(sender, ListBox)

    If listBox IsNot Nothing Then
      ' Records undo before Clear, then swaps in the whole selection and expires the solution.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelViewport)())
      Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
      Me.ExpireSolution(True)
    End If
  End Sub

  Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    'No management options!
  End Sub
#End Region



End Class
End Namespace
