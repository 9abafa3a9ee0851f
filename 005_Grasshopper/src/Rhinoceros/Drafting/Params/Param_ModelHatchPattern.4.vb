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
  ''' Represents a hatchPattern parameter.
  ''' </summary>
  Public Class Param_ModelHatchPattern
    Inherits GH_ModelContentParam(Of GH_ModelHatchPattern)


    ''' <summary>
    ''' The list of default hatch patterns that are always present in the Rhino document.
    ''' </summary>
    Private Shared ReadOnly DefaultPatterns As GH_ModelHatchPattern() = {
      GH_ModelHatchPattern.Solid,
      GH_ModelHatchPattern.Hatch1,
      GH_ModelHatchPattern.Hatch2,
      GH_ModelHatchPattern.Hatch3,
      GH_ModelHatchPattern.Dash,
      GH_ModelHatchPattern.Grid,
      GH_ModelHatchPattern.Grid60,
      GH_ModelHatchPattern.Plus,
      GH_ModelHatchPattern.Squares
    }
    ''' <summary>
    ''' Gets the unique identifier for this component. It seems VS2010 breaks when this runs as a static property.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' This id identifies the parameter in saved files and must stay the same.
        Return New Guid("{347F62F4-3C6E-4156-A92E-49CB5ADE89DC}")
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
        Return My.Resources.Res_ObjectIcons.Param_HatchPattern_24x24
      End Get
    End Property


    ''' <summary>
    ''' Initializes a new instance of the Param_ModelHatchPattern class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Hatch Pattern", "Hatch Pattern", "Contains a collection of model hatch patterns", "Params", "Hatches"))
    End Sub

    ''' <summary>
    ''' Casts the given data to a GH_ModelHatchPattern if possible.
    ''' </summary>
    ''' <param name="data">The data to cast.</param>
    ''' <returns>The converted GH_ModelHatchPattern or Nothing if the data is could not be converted.</returns>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelHatchPattern
      Return TryCast(data, GH_ModelHatchPattern.Attributes)
    End Function

    ''' <summary>
    ''' Prompt the user for a single modelHatchPattern reference.
    ''' </summary>
    ''' <param name="value">The geometry returned</param>
    ''' <returns>The outcome of this cancellable operation.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelHatchPattern) As GH_GetterResult
      Dim gs = New Rhino.Input.Custom.GetString
      ' The current index may not resolve to a pattern, so a default string is set only when one
      ' is found.
      Dim hatchPatternIndex = Instances.ActiveRhinoDoc.HatchPatterns.CurrentHatchPatternIndex
      Dim currentPattern = Instances.ActiveRhinoDoc.HatchPatterns(hatchPatternIndex)
      If currentPattern IsNot Nothing Then
        gs.SetDefaultString(currentPattern.Name)
      End If
      gs.SetCommandPrompt($"{TypeName} Name")
      ' Any result other than a typed string, including an empty entry, takes the cancel branch
      ' below.
      gs.AcceptNothing(True)
      Select Case gs.Get
        Case Rhino.Input.GetResult.String
          Dim hatchPatternName = gs.StringResult()
          Dim hatchPatternIndex1 = Instances.ActiveRhinoDoc.HatchPatterns.FindName(hatchPatternName)
          ' An unknown name cancels instead of producing an empty reference.
          If hatchPatternIndex1 Is Nothing Then
            Return GH_GetterResult.cancel
          End If
          ' The reference is stored by id, not by name or index.
          value = New GH_ModelHatchPattern(hatchPatternIndex1.Id)
          Return GH_GetterResult.success
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    ''' <summary>
    ''' Prompt the user for a multiple modelHatchPattern references.
    ''' </summary>
    ''' <param name="values">The geometry returned</param>
    ''' <returns>The outcome of this cancellable operation.</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelHatchPattern)) As GH_GetterResult
      ' This prompt always cancels. Several patterns can be picked through the list box in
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
        .Width = CInt(250 * GH_GraphicsUtil.UiScale),
        .Height = CInt(100 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = True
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
      Dim doc = Instances.ActiveRhinoDoc
      For Each patternName As GH_ModelHatchPattern In DefaultPatterns
        ' A default pattern is listed here only when the document has none of that name. Otherwise
        ' the loop below adds the document entry, so each name appears once.
        Dim pattern = doc.HatchPatterns.FindName(patternName.Name)
        If pattern Is Nothing Then
          list.Items.Add(patternName)
        End If
      Next
      For Each pattern As HatchPattern In doc.HatchPatterns
        ' Deleted and reference patterns cannot be picked.
        If pattern.IsDeleted OrElse pattern.IsReference Then Continue For
        Dim instanceRef = New GH_ModelHatchPattern(pattern.Id)
        ' Each item loads its content from the document so the list can show its FullName.
        instanceRef.PullContent(doc)
        list.Items.Add(instanceRef)
      Next
      ' Selects items that match the current persistent data, so the list shows the stored choice.
      For Each view As GH_ModelHatchPattern In PersistentData.OfType(Of GH_ModelHatchPattern)()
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
      PersistentData.AppendRange(list.SelectedItems.OfType(Of GH_ModelHatchPattern)())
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
