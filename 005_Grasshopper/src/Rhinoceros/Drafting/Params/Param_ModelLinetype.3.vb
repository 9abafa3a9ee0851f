Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params

Imports Rhino.DocObjects


Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' Represents a linetype parameter.
  ''' </summary>
  Public Class Param_ModelLinetype
    Inherits GH_ModelContentParam(Of GH_ModelLinetype)

    ''' <summary>
    ''' Gets the unique identifier for this component. It seems VS2010 breaks when this runs as a static property.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' This id identifies the parameter in saved files and must stay the same.
        Return New Guid("{C2C85A16-98F4-4F29-B1E4-9EA45744F80E}")
      End Get
    End Property

    ''' <summary>
    ''' Gets the exposure of a Parameter as it appears in the Menu UI of the Owner. Never include <see cref="GH_Exposure.obscure"/> in a parameter exposure.
    ''' </summary>
    ''' <returns>A parameter should be exposed in one of Params, Maths, Sets, Vector, Curve, Surface, Mesh, Intersect, Transform.</returns>
    ''' <since>6.0</since>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for the every component instance.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingLinetype_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the Param_ModelLinetype class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Linetype", "Linetype", "Contains a collection of model linetypes", "Params", "Linetypes"))
    End Sub

    ''' <summary>
    ''' Casts the given data to a GH_ModelLinetype if possible.
    ''' </summary>
    ''' <param name="data">The data to cast.</param>
    ''' <returns>The converted GH_ModelLinetype or Nothing if the data is could not be converted.</returns>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelLinetype
      Return TryCast(data, GH_ModelLinetype.Attributes)
    End Function

    ''' <summary>
    ''' Prompt the user for a single modelLinetype reference.
    ''' </summary>
    ''' <param name="value">The geometry returned</param>
    ''' <returns>The outcome of this cancellable operation.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLinetype) As GH_GetterResult
      Dim gs = New Rhino.Input.Custom.GetString
      ' The prompt reads the active document's current linetype, so it needs a document.
      ' Menu_AppendPromptOne hides the prompt item when there is none.
      gs.SetDefaultString(Instances.ActiveRhinoDoc.Linetypes.CurrentLinetype.Name)
      gs.SetCommandPrompt($"{TypeName} Name")
      ' Any result other than a typed string, including an empty entry, takes the cancel branch
      ' below.
      gs.AcceptNothing(True)
      Select Case gs.Get
        Case Rhino.Input.GetResult.String
          Dim linetypeName = gs.StringResult()
          Dim linetypeIndex = Instances.ActiveRhinoDoc.Linetypes.FindName(linetypeName)
          ' An unknown name cancels instead of producing an empty reference.
          If linetypeIndex Is Nothing Then
            Return GH_GetterResult.cancel
          End If
          ' The reference is stored by id, not by name or index.
          value = New GH_ModelLinetype(linetypeIndex.Id)
          Return GH_GetterResult.success
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    ''' <summary>
    ''' Prompt the user for a multiple modelLinetype references.
    ''' </summary>
    ''' <param name="values">The geometry returned</param>
    ''' <returns>The outcome of this cancellable operation.</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLinetype)) As GH_GetterResult
      ' This prompt always cancels. Several linetypes can be picked through the list box in
      ' Menu_AppendPromptMore.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Method used to append a prompt to the parameter when there is only one value.
    ''' </summary>
    ''' <param name="menu">The menu to append items to.</param>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      ' No menu item is added without an active document, because Prompt_Singular reads it.
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    ''' <summary>
    ''' Method used to append a prompt to the parameter when there are multiple values.
    ''' </summary>
    ''' <param name="menu">The menu to append items to.</param>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' Persistent data is ignored while the input is wired, so the picker is shown only when
      ' there are no sources.
      If SourceCount > 0 Then Return
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      Dim list = New ListBox() With {
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(200 * GH_GraphicsUtil.UiScale),
        .Height = CInt(100 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu, list)
      RefreshList(list)
    End Sub

    Private Sub RefreshList(ByVal list As ListBox)
      ' The handler is detached while items are filled and selected, so restoring the selection
      ' does not record undo or expire the solution.
      RemoveHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      list.BeginUpdate()
      list.DisplayMember = "FullName"
      list.Items.Clear()
      ' Continuous is always listed first, whether or not the document holds it as a table entry.
      list.Items.Add(GH_ModelLinetype.Continuous)
      Dim doc = Instances.ActiveRhinoDoc
      For Each item As Linetype In doc.Linetypes.OrderBy(Function(x) x.Name)
        ' Deleted and reference linetypes cannot be picked.
        If item.IsDeleted OrElse item.IsReference Then Continue For
        Dim instanceRef = New GH_ModelLinetype(item.Id)
        ' Each item loads its content from the document so the list can show its FullName.
        instanceRef.PullContent(doc)
        list.Items.Add(instanceRef)
      Next
      ' Selects items that match the current persistent data, so the list shows the stored choice.
      For Each view As GH_ModelLinetype In PersistentData.OfType(Of GH_ModelLinetype)()
        list.SelectedItems.Add(view)
      Next
      list.EndUpdate()
      AddHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim list = TryCast(sender, ListBox)
      If list Is Nothing Then Return
      ' The undo record is taken before PersistentData is cleared, so undo restores the previous
      ' set.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      ' The selection replaces the persistent data in list order. An empty selection leaves it
      ' empty.
      PersistentData.AppendRange(list.SelectedItems.OfType(Of GH_ModelLinetype)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' True recomputes the solution immediately.
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Appends custom menu items to manage the parameter's collection of selected objects.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

  End Class
End Namespace
