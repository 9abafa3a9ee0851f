
' Defines a clipping arrow parameter whose stored values come either from a number typed on the
' Rhino command line or from a multi-select list in its context menu. The menu builds the list
' from every ClippingArrowType enum value and preselects what is already stored. Each change of
' selection then rewrites the stored data and recomputes the solution. The single-value prompt and
' collection-management menu entries are suppressed, and plural prompting always cancels.
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Represents a parameter for a clipping arrow
  ''' </summary>
  Public NotInheritable Class Param_AnnotationClippingArrow : Inherits GH_PersistentParam(Of ClippingArrow)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{346ad70a-de1d-4bea-a874-d7ebbdb0c2b2}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ArrowType_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Clipping Arrow", "Arrow", "Clipping Arrow Type", "Params", "Annotations"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ClippingArrow
      Return ClippingArrow.Cast(data)
    End Function

    ''' <summary>
    ''' Reads text rather than using an integer getter, and only a whole number from 0 to 9
    ''' succeeds. For example, '3' becomes ClippingArrowType 3, while '12', 'abc' or an empty reply
    ''' all return cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ClippingArrow) As GH_GetterResult
      Dim gs = New GetString()
      gs.SetCommandPrompt($"{TypeName} Name")
      gs.AcceptNothing(True)
      Dim result = gs.Get()
      If result = Rhino.Input.GetResult.[String] Then
        Dim num As Integer
        If Not Integer.TryParse(gs.StringResult(), num) Then Return GH_GetterResult.cancel
        If num < 0 Or num > 9 Then
          Return GH_GetterResult.cancel
        End If

        value = CType(CType(num, DimensionStyle.ClippingArrowType), ClippingArrow)
        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ClippingArrow)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list appears only when the parameter has no wired sources and a Rhino document is
      ' open; returning Nothing leaves the item out of the menu.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim text = $"Set {"Arrows"}"
      Dim toolStripMenuItem = New ToolStripMenuItem(text)
      ' Both sizes are 150 pixels scaled by the UI factor, and MultiExtended lets several arrow
      ' types be stored at once.
      Dim listBox = New ListBox() With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(toolStripMenuItem.DropDown, listBox, Nothing, True, CInt(150.0F * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)
      Return toolStripMenuItem
    End Function

    ''' <summary>
    ''' The handler is detached while the list is filled and preselected, so rebuilding does not
    ''' rewrite persistent data or trigger a recompute. It is reattached at the end.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      For Each t As DimensionStyle.ClippingArrowType In [Enum].GetValues(GetType(DimensionStyle.ClippingArrowType))
        listBox.Items.Add(New ClippingArrow(t))
      Next

      For Each item In PersistentData.OfType(Of ClippingArrow)()
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Records an undo step, then replaces all persistent data with the current selection in list
    ''' order. Clearing the selection leaves the parameter empty.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ClippingArrow)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
  End Class

End Namespace
