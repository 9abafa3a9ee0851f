' Provides a Grasshopper parameter for model unit systems, set either by typing a unit name at the
' Rhino command line or by picking from a multi-select list in the context menu. The list shows
' Values when that is not Nothing. Otherwise it shows one of two precomputed orderings of the
' UnitSystem members, chosen by whether the active document's model units are imperial.
' RefreshList fills the list with its handler detached, and each selection change replaces the
' persistent data and expires the solution.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Represents a UnitSystem parameter that can display a user interface for UnitSystem selection.
  ''' </summary>
  Public Class Param_ModelUnitSystem
    Inherits GH_PersistentParam(Of GH_ModelUnitSystem)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{92bc91e8-b235-4eed-86d5-0aced5c9c4bf}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_UnitSystem_Meters_24x24
      End Get
    End Property
    ''' <summary>
    ''' Creates a new instance of the UnitSystem parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Unit System", "Unit System", "Contains a collection of model unit systems", "Params", "Primitive"))
    End Sub
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelUnitSystem
      Return GH_ModelUnitSystem.PreferredCast(data)
    End Function
    ''' <summary>
    ''' Requires an active document, whose unit system name becomes the default answer. Spaces are
    ''' stripped and the text is compared case-insensitively with every UnitSystem member name, so
    ''' "Milli Meters" becomes "MilliMeters" and matches Millimeters. Empty input or no match
    ''' returns cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelUnitSystem) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Dim gs As New GetString()
      gs.SetDefaultString(doc.GetUnitSystemName(True, True, True, False))
      gs.SetCommandPrompt($"{TypeName} Units")
      gs.AcceptNothing(True)
      Dim rc = gs.Get()
      If rc = GetResult.String Then
        Dim unit As String = gs.StringResult()
        unit = unit.Replace(" ", "")
        For Each ut1 As UnitSystem In [Enum].GetValues(GetType(UnitSystem))
          If (String.Compare(unit.ToLower(), ut1.ToString().ToLower(), StringComparison.InvariantCultureIgnoreCase) = 0) Then
            value = New GH_ModelUnitSystem.Value(ut1, Nothing)
            Return GH_GetterResult.success
          End If
        Next
        Return GH_GetterResult.cancel
      End If
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelUnitSystem)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Computed once for the type: it drops the value 255, CustomUnits and None, then orders metric
    ''' units first, then imperial, then printer units, then the rest, with each group sorted by
    ''' ascending meters per unit. Prepend puts its item at the front, so the second call makes
    ''' ModelUnits first and PageUnits second.
    ''' </summary>
    Private Shared ReadOnly DefaultMetric As GH_ModelUnitSystem() =
      [Enum].GetValues(GetType(UnitSystem)).Cast(Of UnitSystem).Where(
          Function(x) x <> 255 AndAlso
                      x <> UnitSystem.CustomUnits AndAlso
                      x <> UnitSystem.None
        ).OrderBy(
          Function(x) If(GH_ModelUnitSystem.IsMetric(x), 0, 1)
        ).ThenBy(
          Function(x) If(GH_ModelUnitSystem.IsImperial(x), 0, 1)
        ).ThenBy(
          Function(x) If(GH_ModelUnitSystem.IsPrinter(x), 0, 1)
        ).ThenBy(
          Function(x) RhinoMath.MetersPerUnit(x)
        ).Select(
          Function(t) CType(New GH_ModelUnitSystem.Value(t, Nothing), GH_ModelUnitSystem)
        ).Prepend(
          GH_ModelUnitSystem.Value.PageUnits
        ).Prepend(
          GH_ModelUnitSystem.Value.ModelUnits
        ).ToArray()

    ''' <summary>
    ''' Same as DefaultMetric, except that imperial units come before metric ones.
    ''' </summary>
    Private Shared ReadOnly DefaultImperial As GH_ModelUnitSystem() =
      [Enum].GetValues(GetType(UnitSystem)).Cast(Of UnitSystem).Where(
          Function(x) x <> 255 AndAlso
                      x <> UnitSystem.CustomUnits AndAlso
                      x <> UnitSystem.None
        ).OrderBy(
          Function(x) If(GH_ModelUnitSystem.IsImperial(x), 0, 1)
        ).ThenBy(
          Function(x) If(GH_ModelUnitSystem.IsMetric(x), 0, 1)
        ).ThenBy(
          Function(x) If(GH_ModelUnitSystem.IsPrinter(x), 0, 1)
        ).ThenBy(
          Function(x) RhinoMath.MetersPerUnit(x)
        ).Select(
          Function(t) CType(New GH_ModelUnitSystem.Value(t, Nothing), GH_ModelUnitSystem)
        ).Prepend(
          GH_ModelUnitSystem.Value.PageUnits
        ).Prepend(
          GH_ModelUnitSystem.Value.ModelUnits
        ).ToArray()

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only when nothing is wired in and a Rhino document is active;
      ' RefreshList relies on that document.
      If Me.SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        'Create the menu
        Dim item As New ToolStripMenuItem($"Set {"Unit Systems"}")

        'Create the input data list;
        Dim list As New ListBox()
        list.DisplayMember = "DisplayName"
        list.BorderStyle = BorderStyle.FixedSingle
        list.Width = CInt(150 * GUI.GH_GraphicsUtil.UiScale)
        list.Height = CInt(150 * GUI.GH_GraphicsUtil.UiScale)
        list.SelectionMode = SelectionMode.MultiExtended
        ' Unsorted so the precomputed unit order is kept.
        list.Sorted = False
        AddHandler list.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged

        Menu_AppendCustomItem(item.DropDown, list, Nothing, True, CInt(150 * GUI.GH_GraphicsUtil.UiScale), True)

        RefreshList(list)

        Return item
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Values takes priority, and the active document is read only when Values is Nothing. The
    ''' handler is detached while items load and persistent values are reselected, so those
    ''' selections do not rewrite data or expire the solution.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "DisplayName"
      listBox.Items.Clear()
      Dim sources As IEnumerable(Of GH_ModelUnitSystem) = Values
      If sources Is Nothing Then
        If GH_ModelUnitSystem.IsImperial(Instances.ActiveRhinoDoc.ModelUnitSystem) Then
          sources = DefaultImperial
        Else
          sources = DefaultMetric
        End If
      End If
      For Each value As GH_ModelUnitSystem In sources
        listBox.Items.Add(value)
      Next
      For Each value In Me.PersistentData.OfType(Of GH_ModelUnitSystem)()
        listBox.SelectedItems.Add(value)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Replaces the persistent data with the whole current selection; undo is recorded first so it
    ''' restores the prior set.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If Not listBox Is Nothing Then
        Me.RecordPersistentDataEvent($"Set: {NickName}")
        Me.PersistentData.Clear()
        Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelUnitSystem))
        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' These empty overrides add no prompt or collection-management entries to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
