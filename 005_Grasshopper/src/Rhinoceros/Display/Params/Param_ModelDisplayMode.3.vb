' Holds display modes, entered either by typing a name on the Rhino command line or by choosing
' from a multi-select list in the parameter menu. The list shows display modes that allow object
' assignment and whose content can be pulled from the active Rhino document. Changing the
' selection records an undo step, replaces the persistent data and expires the solution.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Display.Types


Namespace Grasshopper.Rhinoceros.Display.Params
Public Class Param_ModelDisplayMode
  Inherits GH_ModelContentParam(Of GH_ModelDisplayMode)


#Region "Parameter setup"
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{64539BD9-E33E-4CFF-91DC-4987E8040D48}")
    End Get
  End Property

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.hidden
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon() As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayMode_24x24
    End Get
  End Property

  Public Sub New()
    MyBase.New(New GH_InstanceDescription("Model Display Mode", "Display Mode", "Contains a collection of model display modes", "Params", "Objects"))
  End Sub
#End Region

#Region "User Interfaces"
  ''' <summary>
  ''' Only values of the nested Attributes type are taken here; for any other input, TryCast yields
  ''' Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(data As Object) As GH_ModelDisplayMode
    Return TryCast(data, GH_ModelDisplayMode.Attributes)
  End Function

  ''' <summary>
  ''' Offers the wireframe mode's local name as the default. A name that FindByName cannot resolve
  ''' ends as cancel, and so does any result other than a string. A match is stored by its Id, not
  ''' its name.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelDisplayMode) As GH_GetterResult
    Dim go As New Rhino.Input.Custom.GetString
    go.SetDefaultString(Rhino.Display.DisplayModeDescription.GetDisplayMode(Rhino.Display.DisplayModeDescription.WireframeId).LocalName)
    go.SetCommandPrompt(String.Format("{0} Name", TypeName))
    go.AcceptNothing(True)
    Select Case go.Get
      Case Rhino.Input.GetResult.String
        Dim rc As Rhino.Display.DisplayModeDescription = Rhino.Display.DisplayModeDescription.FindByName(go.StringResult())
        If rc Is Nothing Then Return GH_GetterResult.cancel
        value = New GH_ModelDisplayMode(rc.Id)
        Return GH_GetterResult.success
      Case Else
        Return GH_GetterResult.cancel
    End Select
  End Function

  ''' <summary>
  ''' Picking several values on the command line is not supported, so this always cancels; the menu
  ''' list is the way to choose more than one.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_ModelDisplayMode)) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function

  Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    ' With no active Rhino document there is nothing to look a name up in, so the prompt item is
    ' left out of the menu.
    If Instances.ActiveRhinoDoc Is Nothing Then Return
    MyBase.Menu_AppendPromptOne(menu)
  End Sub
  Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    ' The list appears only when nothing is wired into the parameter and a Rhino document is open.
    If SourceCount > 0 Then Return
    If Instances.ActiveRhinoDoc Is Nothing Then Return

    Dim listbox As New ListBox
    listbox.DisplayMember = "FullName"
    listbox.BorderStyle = BorderStyle.FixedSingle
    listbox.Width = CInt(200.0F * GH_GraphicsUtil.UiScale)
    listbox.Height = CInt(100.0F * GH_GraphicsUtil.UiScale)
    listbox.SelectionMode = SelectionMode.MultiExtended
    listbox.Sorted = True


    AddHandler listbox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    GH_DocumentObject.Menu_AppendCustomItem(menu, listbox)

    Me.RefreshList(listbox)
  End Sub
  Private Sub RefreshList(ByVal listBox As ListBox)
    ' The handler is detached during the rebuild. Otherwise Clear and the re-selection below would
    ' fire ListBox_SelectedIndexChanged, which would wipe and rewrite the persistent data and
    ' expire the solution halfway through the fill.
    RemoveHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    listBox.BeginUpdate()
    listBox.Items.Clear()

    Dim doc = Instances.ActiveRhinoDoc

    Dim modes = Rhino.Display.DisplayModeDescription.GetDisplayModes()
    For Each mode As Rhino.Display.DisplayModeDescription In modes
      If mode.AllowObjectAssignment Then
        Dim dm = New GH_ModelDisplayMode(mode.Id)

        If dm.PullContent(doc) Then
          listBox.Items.Add(dm)
        End If
      End If
    Next

    ' Re-selects the stored modes so that the list opens showing the current persistent data.
    For Each src In Me.PersistentData.OfType(Of GH_ModelDisplayMode)()
      listBox.SelectedItems.Add(src)
    Next
    listBox.EndUpdate()
    AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
  End Sub

  Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
    Dim listBox As ListBox = TryCast(sender, ListBox)

    If listBox IsNot Nothing Then
      ' The undo record is taken before Clear so that undo restores the previous set. An empty
      ' selection leaves the persistent data empty.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelDisplayMode)())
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
