' Lets a Grasshopper parameter hold layers of the active Rhino document, chosen either by typing a
' full layer path at the command line or by picking a node in a layer tree shown in the context
' menu. The tree is rebuilt from the document's layer table each time the menu is built, and the
' stored persistent data decides which node starts out selected. Picking a node replaces the
' persistent data with that one layer, records an undo event and expires the solution. Each
' refresh detaches the selection handler first, so filling a control cannot write back into the
' persistent data.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Model.Params
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelLayer
    Inherits GH_ModelContentParam(Of GH_ModelLayer)

#Region "Constructor"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1C0601B4-7B16-4712-B764-18751BE7298A}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelLayer_24x24
      End Get
    End Property

    Sub New()
      MyBase.New(New GH_InstanceDescription("Model Layer", "Layer", "Contains a collection of model layers", "Params", "Layers"))
    End Sub

#End Region

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelLayer
      Return GH_ModelLayer.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLayer) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      ' Keeps prompting until a typed path matches a layer. Any result other than a string
      ' (cancel, an empty entry and so on) leaves the loop and returns cancel.
      While True

        Dim gs As New Input.Custom.GetString()
        gs.SetDefaultString(doc.Layers.CurrentLayer.FullPath)
        gs.SetCommandPrompt($"{TypeName} Name")
        gs.AcceptNothing(True)
        Select Case gs.Get()
          Case GetResult.String
            ' FindByFullPath returns -1 when no layer has this path. For example, "Parent::Child"
            ' only matches a child layer under "Parent", not a top-level layer named "Child".
            Dim index = doc.Layers.FindByFullPath(gs.StringResult, -1)
            If index >= 0 Then
              value = New GH_ModelLayer(doc, doc.Layers(index).Id)
              Return GH_GetterResult.success
            Else
              RhinoApp.WriteLine($"{TypeName} '{gs.StringResult}' is not present on active Rhino document.")
            End If
          Case Else
            Exit While
        End Select

      End While

      Return GH_GetterResult.cancel

    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLayer)) As GH_GetterResult
      ' Picking several layers at once is not offered; this always reports cancel.
      Return GH_GetterResult.cancel
    End Function

#Region "UI methods"
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem

      ' The picker only makes sense when the value is stored locally and there is a document to
      ' read layers from. With wires attached or no active document, no menu item is added.
      If SourceCount > 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", "Layer"))
      Dim tree As New TreeView() With {
          .BorderStyle = BorderStyle.None,
          .Width = CInt(200.0F * GH_GraphicsUtil.UiScale),
          .Height = CInt(200.0F * GH_GraphicsUtil.UiScale),
          .Indent = CInt(10.0F * GH_GraphicsUtil.UiScale),
          .HideSelection = False,
          .Sorted = False
      }
      AddHandler tree.AfterSelect, AddressOf TreeView_SelectionChanged
      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, tree, Nothing, True, CInt(200.0F * GH_GraphicsUtil.UiScale), True)
      RefreshTreeView(tree)

      Return item
    End Function

    Private Sub RefreshList(layerList As ListBox)
      ' Detaching first means that adding items and reselecting stored layers does not reach
      ' ListBox_SelectedIndexChanged, which would otherwise clear and rewrite the persistent data
      ' mid-refresh.
      RemoveHandler layerList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      layerList.BeginUpdate()
      layerList.DisplayMember = "Path"
      layerList.Items.Clear()

      Dim doc = Instances.ActiveRhinoDoc
      For Each docLayer In doc.Layers
        If docLayer.IsDeleted OrElse docLayer.IsReference Then Continue For

        Dim item As New GH_ModelLayer(docLayer.Document, docLayer.Id)
        item.PullContent()
        layerList.Items.Add(item)
      Next

      For Each item In PersistentData.OfType(Of GH_ModelLayer)()
        layerList.SelectedItems.Add(item)
      Next

      layerList.EndUpdate()

      AddHandler layerList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Shared Function AddLayer(nodes As TreeNodeCollection, docLayer As Layer) As TreeNode
      ' The node key is the layer Id as a string, which lets RefreshTreeView find stored layers by
      ' ContentId. The Tag holds the Layer that the selection handler reads back.
      Dim node = nodes.Add(docLayer.Id.ToString(), docLayer.Name)
      node.Tag = docLayer
      If docLayer.IsExpanded Then
        node.Expand()
      Else
        node.Collapse(True)
      End If

      Dim children = docLayer.GetChildren()
      If children IsNot Nothing Then
        ' Children are added depth-first and sorted by SortIndex, so sibling order follows the
        ' document's layer order.
        For Each child In children.OrderBy(Function(x) x.SortIndex)
          AddLayer(node.Nodes, child)
        Next
      End If

      Return node
    End Function

    Private Sub RefreshTreeView(layerTree As TreeView)
      RemoveHandler layerTree.AfterSelect, AddressOf TreeView_SelectionChanged

      layerTree.BeginUpdate()
      layerTree.Nodes.Clear()

      Dim doc = Instances.ActiveRhinoDoc
      ' Only top-level layers (empty parent Id) that are neither deleted nor referenced start a
      ' branch. AddLayer adds the descendants.
      For Each docLayer In doc.Layers.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference AndAlso x.ParentLayerId = Guid.Empty).OrderBy(Function(x) x.SortIndex)
        AddLayer(layerTree.Nodes, docLayer)
      Next

      For Each item In PersistentData.OfType(Of GH_ModelLayer)()
        ' Searches the whole tree. A TreeView has one selected node, so when several stored layers
        ' match, the last one found stays selected.
        Dim nodes = layerTree.Nodes.Find(item.Reference.ContentId.ToString(), True)
        If nodes.Count > 0 Then layerTree.SelectedNode = nodes(0)
      Next

      layerTree.EndUpdate()

      AddHandler layerTree.AfterSelect, AddressOf TreeView_SelectionChanged
    End Sub

    Private Sub TreeView_SelectionChanged(sender As Object, e As EventArgs)
      Dim tree = TryCast(sender, TreeView)
      If tree Is Nothing Then Return

      RecordPersistentDataEvent($"Set: {NickName}")

      ' The stored value is replaced, not added to, so the parameter keeps exactly one layer after
      ' a tree pick.
      PersistentData.Clear()
      Dim selected = CType(tree.SelectedNode.Tag, Layer)
      PersistentData.Append(New GH_ModelLayer(selected.Document, selected.Id))

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim list = TryCast(sender, ListBox)
      If list Is Nothing Then Return

      RecordPersistentDataEvent($"Set: {NickName}")

      PersistentData.Clear()
      ' The list allows several items, so every selected layer becomes persistent data in
      ' selection order.
      PersistentData.AppendRange(list.SelectedItems.OfType(Of GH_ModelLayer))

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Empty override, so no "select multiple" entry is appended for layers.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
#End Region

  End Class
End Namespace
