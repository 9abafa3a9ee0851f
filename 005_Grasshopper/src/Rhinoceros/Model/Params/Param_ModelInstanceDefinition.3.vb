' Defines a parameter that holds references to the model's block definitions as
' GH_ModelInstanceDefinition items, each identified by a definition id. A user either types a
' definition name, which is looked up in the active Rhino document, or picks several definitions
' from a list box in the parameter menu. That list box shows the document's definitions, and each
' change replaces the persistent data with the selection. Preview drawing goes straight to the
' base class helpers.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.Getters
Imports My.Resources
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input.Custom
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Rhinoceros.Model.Params
Imports Grasshopper.Rhinoceros.Params

Imports GH_Line = Grasshopper.Kernel.Types.GH_Line
Imports GH_Mesh = Grasshopper.Kernel.Types.GH_Mesh
Imports GH_Point = Grasshopper.Kernel.Types.GH_Point

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelInstanceDefinition
    Inherits GH_ModelContentParam(Of GH_ModelInstanceDefinition)
    Implements IGH_PreviewObject

    ' ==============================
    ' Base class overrides
    ' ==============================
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{988fbdfd-d3eb-4ead-ab83-d0db9f2a36d9}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_InstanceDefinition_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription(
                        "Model Block Definition",
                        "Block Definition",
                        "Contains a collection of model block definitions",
                        "Rhino",
                        "Blocks"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelInstanceDefinition
      ' Only GH_ModelInstanceDefinition.Attributes objects are accepted, and they are converted to
      ' the definition type through CType.
      Return CType(TryCast(data, GH_ModelInstanceDefinition.Attributes), GH_ModelInstanceDefinition)
    End Function

    ' ==============================
    ' Param_Model implementation
    ' ==============================
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview is offered only when the computed data holds items.
        Return Not Me.VolatileData.IsEmpty
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Wires and meshes are both drawn whatever the preview mode is.
    ''' </summary>
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelInstanceDefinition) As GH_GetterResult
      Dim go As New GetString()
      ' The typed name is looked up in the active document. An unknown name cancels rather than
      ' creating an empty reference, and pressing Enter with nothing cancels too.
      go.SetCommandPrompt($"{ TypeName } Name")
      go.AcceptNothing(True)
      Dim rc = go.Get()

      If rc = Rhino.Input.GetResult.String Then
        Dim idefName = go.StringResult()
        Dim idef = Instances.ActiveRhinoDoc.InstanceDefinitions.Find(idefName)
        If idef Is Nothing Then Return GH_GetterResult.cancel

        ' The key keeps only the definition id, not the typed name.
        value = New GH_ModelInstanceDefinition(idef.Id)
        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelInstanceDefinition)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' Without an active document the single prompt could not look names up, so the item is left
      ' out.
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      If Me.SourceCount > 0 Then Return
      ' Limit to singular source
      If (Instances.ActiveRhinoDoc Is Nothing) Then Return
      ' limit to Rhino

      Dim listBox As New ListBox()
      listBox.BorderStyle = BorderStyle.FixedSingle
      listBox.Width = CInt(250.0F * GH_GraphicsUtil.UiScale)
      listBox.Height = CInt(100.0F * GH_GraphicsUtil.UiScale)
      listBox.SelectionMode = SelectionMode.MultiExtended
      listBox.Sorted = True
      ' The handler is attached before RefreshList, which detaches it during its own refill and
      ' attaches it again afterwards.
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      Grasshopper.Kernel.GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)
      RefreshList(listBox)
    End Sub

    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "FullName"
      listBox.Items.Clear()

      Dim doc = Instances.ActiveRhinoDoc
      For Each idef As InstanceDefinition In doc.InstanceDefinitions
        ' Deleted definitions, reference definitions and definitions whose name starts with '*'
        ' are left out of the list.
        If idef.IsDeleted OrElse idef.IsReference OrElse idef.Name(0) = "*"c Then Continue For
        Dim key = New GH_ModelInstanceDefinition(idef.Id)
        ' Each key pulls its content from the document before it is listed, because the list
        ' displays its FullName.
        key.PullContent(doc)
        listBox.Items.Add(key)
      Next

      ' Stored definitions are selected again while the handler is detached, so the list shows the
      ' current data without rewriting it.
      For Each key As GH_ModelInstanceDefinition In PersistentData.OfType(Of GH_ModelInstanceDefinition)()
        listBox.SelectedItems.Add(key)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      ' Records undo first, then replaces the persistent data with every selected definition and
      ' recomputes the solution.
      RecordPersistentDataEvent($"Set: { NickName }")
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelInstanceDefinition)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' Nothing:
      ' model contents cannot contain volatile data.
    End Sub
  End Class
End Namespace
