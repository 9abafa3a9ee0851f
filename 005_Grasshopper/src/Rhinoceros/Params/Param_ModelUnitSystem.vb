' A persistent Grasshopper parameter that holds unit systems. A value can be set by typing a unit
' name at the Rhino command prompt, or by picking several entries from a list in the context menu.
' The list shows the Values property when it is set. Otherwise it shows one of two precomputed
' default orderings, chosen by whether the active document's model units are imperial. Each
' selection change records an undo step, replaces the persistent data and expires the solution.
' The base class prompt and collection menu entries are suppressed.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Provides a Grasshopper Parameter type for Rhino.UnitSystem objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{C14E5CC8-AA4E-48EC-B95B-39F96DD36D79}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{C14E5CC8-AA4E-48EC-B95B-39F96DD36D79}")>
  Public NotInheritable Class Param_ModelUnitSystem
    Inherits GH_PersistentParam(Of ModelUnitSystem)

    ''' <summary>
    ''' Built once and shared by all instances. It takes every UnitSystem member except Unset,
    ''' CustomUnits and None. They are grouped metric first, then imperial, then printer, then the
    ''' rest. Within a group they run by ascending meters per unit, so millimeters (0.001) come
    ''' before meters (1). The two Prepend calls run in order, so the final list starts with
    ''' ModelUnits and then PageUnits.
    ''' </summary>
    Private Shared ReadOnly DefaultMetric As ModelUnitSystem() =
      [Enum].GetValues(GetType(UnitSystem)).Cast(Of UnitSystem)().
      Where(Function(x) x <> UnitSystem.Unset AndAlso x <> UnitSystem.CustomUnits AndAlso x <> UnitSystem.None).
      OrderBy(Function(x) If(ModelUnitSystem.IsMetric(x), 0, 1)).
      ThenBy(Function(x) If(ModelUnitSystem.IsImperial(x), 0, 1)).
      ThenBy(Function(x) If(ModelUnitSystem.IsPrinter(x), 0, 1)).
      ThenBy(Function(x) RhinoMath.MetersPerUnit(x)).
      Select(Function(t) CType(New ModelUnitSystem.Value(t, Nothing), ModelUnitSystem)).
      Prepend(CType(ModelUnitSystem.Value.PageUnits, ModelUnitSystem)).
      Prepend(CType(ModelUnitSystem.Value.ModelUnits, ModelUnitSystem)).
      ToArray()

    ''' <summary>
    ''' The same filter as DefaultMetric, but with the imperial group placed ahead of the metric
    ''' group.
    ''' </summary>
    Private Shared ReadOnly DefaultImperial As ModelUnitSystem() =
      [Enum].GetValues(GetType(UnitSystem)).Cast(Of UnitSystem)().
      Where(Function(x) x <> UnitSystem.Unset AndAlso x <> UnitSystem.CustomUnits AndAlso x <> UnitSystem.None).
      OrderBy(Function(x) If(ModelUnitSystem.IsImperial(x), 0, 1)).
      ThenBy(Function(x) If(ModelUnitSystem.IsMetric(x), 0, 1)).
      ThenBy(Function(x) If(ModelUnitSystem.IsPrinter(x), 0, 1)).
      ThenBy(Function(x) RhinoMath.MetersPerUnit(x)).
      Select(Function(t) CType(New ModelUnitSystem.Value(t, Nothing), ModelUnitSystem)).
      Prepend(CType(ModelUnitSystem.Value.PageUnits, ModelUnitSystem)).
      Prepend(CType(ModelUnitSystem.Value.ModelUnits, ModelUnitSystem)).
      ToArray()

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{92bc91e8-b235-4eed-86d5-0aced5c9c4bf}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return CType(GH_Exposure.secondary Or GH_Exposure.dropdown, GH_Exposure)
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelUnitSystem_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Unit System", "Unit System", "Contains a collection of model unit systems", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' The unit systems offered in the pick list; Nothing offers the defaults for the document's units.
    ''' </summary>
    Public Property Values As IEnumerable(Of ModelUnitSystem)

    Protected Overrides Function PreferredCast(data As Object) As ModelUnitSystem
      Return ModelUnitSystem.Cast(data)
    End Function

    ''' <summary>
    ''' Cancels at once without an active document. The prompt's default text is the document's own
    ''' unit system name.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelUnitSystem) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Dim go As New GetString()
      go.SetDefaultString(doc.GetUnitSystemName(True, True, True, False))
      go.SetCommandPrompt(String.Format("{0} Units", TypeName))
      go.AcceptNothing(True)

      Dim result = go.Get
      If result = GetResult.String Then
        'Look at the local results
        Dim res = go.StringResult().Replace(" ", "")

        ' Spaces are stripped and the text is compared without regard to case against every enum
        ' name, so "milli meters" matches Millimeters. Because the loop covers the whole enum,
        ' Unset, None and CustomUnits are also accepted here. Text that matches no name returns
        ' cancel.
        For Each unit As UnitSystem In [Enum].GetValues(GetType(UnitSystem))
          If String.Equals(res, unit.ToString(), StringComparison.OrdinalIgnoreCase) Then
            value = CType(New ModelUnitSystem.Value(unit, Nothing), ModelUnitSystem)
            Return GH_GetterResult.success
          End If
        Next
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.cancel
      End If
    End Function
    ''' <summary>
    ''' Entering several values through the prompt is not supported, so this always reports cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelUnitSystem)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "UI Methods"

    ''' <summary>
    ''' Returns Nothing when the parameter has wired sources or no document is active. Sorted is
    ''' False, so the chosen ordering is kept as it is.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If Not SourceCount = 0 OrElse (Instances.ActiveRhinoDoc Is Nothing) Then Return Nothing
      Dim menuItem As New ToolStripMenuItem(String.Format("Set {0}", "Unit Systems"))
      Dim customControl = New ListBox With {
          .DisplayMember = "DisplayName",
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(150 * GH_GraphicsUtil.UiScale),
          .Height = CInt(150 * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
      }

      AddHandler customControl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menuItem.DropDown, customControl, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(customControl)
      Return menuItem
    End Function

    ''' <summary>
    ''' The selection handler is detached while stored values are pre-selected. Otherwise each
    ''' SelectedItems.Add would clear and refill PersistentData while this loop is reading it.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()

      ' Only Nothing switches to the defaults. An empty Values collection yields an empty list.
      Dim unitSystems As IEnumerable(Of ModelUnitSystem) = Values

      If unitSystems Is Nothing Then
        ' ActiveRhinoDoc is non-null here, because the only caller shown returns early when there
        ' is no active document.
        Dim isCurrentUnitSystemImperial = ModelUnitSystem.IsImperial(Instances.ActiveRhinoDoc.ModelUnitSystem)
        unitSystems = If(isCurrentUnitSystemImperial, DefaultImperial, DefaultMetric)
      End If

      For Each preset In unitSystems
        listBox.Items.Add(preset)
      Next
      For Each item In PersistentData.OfType(Of ModelUnitSystem)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Replaces the persistent data with every selected unit system. The undo record is written
    ''' before the clear, so the previous set can be restored.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelUnitSystem)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
#End Region

    ''' <summary>
    ''' Because these overrides are empty, the base class adds no prompt or collection entries, so
    ''' the list is the only way to set values from the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'By design. Generally these are set on the component.
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'By design. Generally these are set on the component.
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'By design. Generally these are set on the component.
    End Sub
  End Class
End Namespace
