' Defines a hidden persistent parameter holding Rhino unit systems. The constructor fills Values
' with every UnitSystem member, and the context-menu list later shows them in enum order. A single
' unit can also be typed at the command prompt, where the active document's units are the default.
' List selection replaces the stored data, records undo and expires the solution; both input paths
' need an active Rhino document.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Grasshopper.Kernel
Imports Grasshopper.GUI

Namespace Grasshopper.Rhinoceros.Params

  Public Class Param_ModelUnitSystem
    Inherits GH_PersistentParam(Of GH_ModelUnitSystem)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{92bc91e8-b235-4eed-86d5-0aced5c9c4bf}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_UnitSystem_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Unit System", "Unit System", "Contains a collection of Rhino unit systems", "Rhino", "Model"))
      ' Each UnitSystem member is converted to GH_ModelUnitSystem; RefreshList reads this sequence
      ' back, so it defines the choices offered.
      MyBase.Values = [Enum].GetValues(GetType(UnitSystem)).Cast(Of UnitSystem)().Select(Function(t) CType(t, GH_ModelUnitSystem))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelUnitSystem
      ' Only GH_ModelUnitSystem.Attributes input is accepted and converted to the goo type;
      ' anything else gives Nothing.
      Return TryCast(data, GH_ModelUnitSystem.Attributes)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelUnitSystem) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      ' A document is required to supply the default unit name.
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Dim gs As New Input.Custom.GetString()

      gs.SetDefaultString(doc.GetUnitSystemName(True, True, True, False))
      gs.SetCommandPrompt(String.Format("{0} Units", TypeName))
      gs.AcceptNothing(True)

      Dim rc As Input.GetResult = gs.Get()
      If rc = Input.GetResult.String Then
        Dim new_units As String = gs.StringResult()
        ' Spaces are dropped and the name is matched against enum names ignoring case. For
        ' example, "milli meters" becomes "millimeters" and matches UnitSystem.Millimeters, while
        ' an unknown name cancels.
        new_units = new_units.Replace(" ", "")

        For Each tp As UnitSystem In [Enum].GetValues(GetType(UnitSystem))
          If String.Compare(new_units.ToLower(), tp.ToString().ToLower(), StringComparison.InvariantCultureIgnoreCase) = 0 Then
            value = New GH_ModelUnitSystem.Attributes() With {.UnitSystem = tp}
            Return GH_GetterResult.success
          End If
        Next

        Return GH_GetterResult.cancel
      End If

      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelUnitSystem)) As GH_GetterResult
      ' Several units are picked in the list box instead, so this always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      ' The single-value prompt entry appears only with an active document, since Prompt_Singular
      ' needs one.
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' No list is shown while wires feed the parameter or when no document is open.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim slide As New ListBox
      slide.BorderStyle = BorderStyle.FixedSingle
      slide.Width = CInt(200 * GH_GraphicsUtil.UiScale)
      slide.Height = CInt(100 * GH_GraphicsUtil.UiScale)
      slide.SelectionMode = SelectionMode.MultiExtended
      slide.Sorted = False

      AddHandler slide.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      GH_DocumentObject.Menu_AppendCustomItem(menu, slide)

      RefreshList(slide)
    End Sub

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' Detached while the stored selection is restored, so rebuilding the list does not rewrite
      ' PersistentData.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      ' Rows show each entry's Name member; Sorted is off, so enum order is kept.
      listBox.DisplayMember = "Name"
      listBox.Items.Clear()

      For Each attr In Values
        listBox.Items.Add(attr)
      Next

      For Each item In PersistentData.OfType(Of GH_ModelUnitSystem)
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      ' Undo is recorded before the data is replaced.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))

      PersistentData.Clear()
      ' The whole current selection becomes the stored data; an empty selection clears it.
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelUnitSystem)())

      OnObjectChanged(GH_ObjectEventType.PersistentData)

      ' Listeners are notified first, then the solution is recomputed.
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Empty so no collection-management items appear.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      'Display no items here.
    End Sub
  End Class

End Namespace
