' Holds Rhino unit systems as a persistent parameter, set by typing a unit name at the command
' line or by picking from a multi-select list in the context menu. Both routes need an active
' Rhino document, and the list is offered only while the parameter has no sources. The list shows
' Values when that is set; otherwise it shows one of two shared, precomputed orderings, chosen by
' whether the document's model units are imperial. Selecting items records undo, replaces
' persistent data and expires the solution.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel

Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom


Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelUnitSystem
    Inherits GH_PersistentParam(Of GH_ModelUnitSystem)

#Region " Component Identity "
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{92BC91E8-B235-4eed-86D5-0ACED5C9C4BF}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_UnitSystem_24x24
      End Get
    End Property
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Unit System", "Unit System", "Contains a collection of Rhino unit systems", "Params", "Primitive"))
    End Sub
#End Region

    ' ------- PREFERRED CASTS -------
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelUnitSystem
      ' Only GH_ModelUnitSystem.Attributes input is converted; anything else reaches the
      ' conversion as Nothing through TryCast.
      Return CType(TryCast(data, GH_ModelUnitSystem.Attributes), GH_ModelUnitSystem)
    End Function

    ' ------- PROMPTS -------
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelUnitSystem) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc
      ' Without a document there is no unit name to offer as default, so the prompt cancels at
      ' once.
      If doc Is Nothing Then Return GH_GetterResult.cancel
      Dim gs = New GetString
      gs.SetDefaultString(doc.GetUnitSystemName(True, True, True, False))
      gs.SetCommandPrompt(String.Format("{0} Units", TypeName))
      gs.AcceptNothing(True)
      Dim res = gs.Get
      If res = GetResult.String Then
        Dim inUnit = gs.StringResult
        ' Spaces are removed and case is ignored before the input is compared with each UnitSystem
        ' value's name. The first match wins.
        inUnit = inUnit.Replace(" ", "")
        ' For example, "Milli Meters" becomes "MilliMeters", which matches UnitSystem.Millimeters
        ' because case is ignored.
        Dim units = System.Enum.GetValues(GetType(UnitSystem))
        For Each unit As UnitSystem In units
          If String.Compare(inUnit.ToLower, unit.ToString().ToLower, StringComparison.InvariantCultureIgnoreCase) = 0 Then
            ' Only BaseSystem is set before the attributes object is converted into the returned
            ' value.
            Dim attr As New GH_ModelUnitSystem.Attributes() With {
                  .BaseSystem = unit
            }
            value = CType(attr, GH_ModelUnitSystem)
            Return GH_GetterResult.success
          End If
        Next
        ' No enum name matched, so the prompt cancels and value is left unassigned.
        Return GH_GetterResult.cancel
      Else
        ' Someone pressed enter
        Return GH_GetterResult.cancel
      End If
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelUnitSystem)) As GH_GetterResult
      ' Plural prompting always cancels, so multiple unit systems can only be chosen through the
      ' list box.
      Return GH_GetterResult.cancel
    End Function

    ' ------- UI -------
    Protected Overrides Sub Menu_AppendPromptOne(menu As Windows.Forms.ToolStripDropDown)
      ' The single-value prompt item is hidden when no document is active, since Prompt_Singular
      ' would cancel anyway.
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)
      ' Do not allow unit systems to be set as a Secondary data source!
      If SourceCount > 0 Then Return
      If Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim listbox As New System.Windows.Forms.ListBox With {
            .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle,
            .Width = CInt(200.0F * GUI.GH_GraphicsUtil.UiScale),
            .Height = CInt(100.0F * GUI.GH_GraphicsUtil.UiScale),
            .SelectionMode = Windows.Forms.SelectionMode.MultiExtended,
            .Sorted = False
        }
      AddHandler listbox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu, listbox)
      ' RefreshList is reached only after the active-document check above, and its fallback choice
      ' reads that document's model units.
      RefreshList(listbox)
    End Sub

    ''' <summary>
    ''' Default unit system options for metric measurements when querying a combo-box or list of choices.
    ''' </summary>
    Private Shared ReadOnly DefaultMetric As GH_ModelUnitSystem() =
        System.Enum.GetValues(GetType(UnitSystem)).Cast(Of UnitSystem)().
        Where(Function(x As UnitSystem) CInt(x) <> &HFF AndAlso x <> UnitSystem.CustomUnits AndAlso x <> UnitSystem.None).
        OrderBy(Function(x As UnitSystem) If(GH_ModelUnitSystem.IsMetric(x), 0, 1)).
        ThenBy(Function(x As UnitSystem) If(GH_ModelUnitSystem.IsImperial(x), 0, 1)).
        ThenBy(Function(x As UnitSystem) If(GH_ModelUnitSystem.IsPrinter(x), 0, 1)).
        ThenBy(Function(x As UnitSystem) Rhino.RhinoMath.MetersPerUnit(x)).
        Select(Function(t As UnitSystem) CType(t, GH_ModelUnitSystem)).
        Prepend(GH_ModelUnitSystem.PageUnits).
        Prepend(GH_ModelUnitSystem.ModelUnits).
        ToArray()

    ''' <summary>
    ''' Default unit system options for non-metric / Imperial units.
    ''' </summary>
    Private Shared ReadOnly DefaultImperial As GH_ModelUnitSystem() =
        System.Enum.GetValues(GetType(UnitSystem)).Cast(Of UnitSystem)().
        Where(Function(x As UnitSystem) CInt(x) <> &HFF AndAlso x <> UnitSystem.CustomUnits AndAlso x <> UnitSystem.None).
        OrderBy(Function(x As UnitSystem) If(GH_ModelUnitSystem.IsImperial(x), 0, 1)).
        ThenBy(Function(x As UnitSystem) If(GH_ModelUnitSystem.IsMetric(x), 0, 1)).
        ThenBy(Function(x As UnitSystem) If(GH_ModelUnitSystem.IsPrinter(x), 0, 1)).
        ThenBy(Function(x As UnitSystem) Rhino.RhinoMath.MetersPerUnit(x)).
        Select(Function(t As UnitSystem) CType(t, GH_ModelUnitSystem)).
        Prepend(GH_ModelUnitSystem.PageUnits).
        Prepend(GH_ModelUnitSystem.ModelUnits).
        ToArray()

    Private Sub RefreshList(listBox As System.Windows.Forms.ListBox)
      ' Detached so the pre-selection below does not trigger ListBox_SelectedIndexChanged and
      ' overwrite persistent data with a partial selection.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      ' Entries show their DisplayName, and because Sorted is False the order built below is kept
      ' as is.
      listBox.DisplayMember = "DisplayName"
      listBox.Items.Clear()

      Dim units As IEnumerable(Of GH_ModelUnitSystem) = Me.Values
      If units Is Nothing Then
        ' Both fallback arrays drop CustomUnits, None and the value equal to &HFF. DefaultMetric
        ' sorts metric units first, then imperial, then printer units, while DefaultImperial puts
        ' imperial units first. Within each group units run by meters per unit, and ModelUnits
        ' then PageUnits head the list. For a metric document this puts Millimeters before Meters
        ' and Meters before Kilometers.
        units = If(GH_ModelUnitSystem.IsImperial(Instances.ActiveRhinoDoc.ModelUnitSystem), DefaultImperial, DefaultMetric)
      End If

      For Each system As GH_ModelUnitSystem In units
        listBox.Items.Add(system)
      Next
      ' A stored unit is highlighted only if it compares equal to one of the listed entries,
      ' because SelectedItems.Add looks it up in Items.
      For Each item As GH_ModelUnitSystem In PersistentData.OfType(Of GH_ModelUnitSystem)()
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, e As EventArgs)
      Dim listBox As System.Windows.Forms.ListBox = TryCast(sender, System.Windows.Forms.ListBox)
      If listBox Is Nothing Then
        Return
      End If

      ' Undo is recorded before clearing, so it restores the earlier selection.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelUnitSystem)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Empty override, so no manage-collection items are added for unit systems.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub

  End Class

End Namespace
