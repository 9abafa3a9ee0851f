' Grasshopper parameter that holds layers of the active Rhino document. A layer is set either by
' typing its full path at the command line, with the current layer offered as default, or by
' picking one node in a layer tree in the context menu. The tree is rebuilt from the document each
' time the menu is built. It mirrors nesting, sort order and expanded state, and preselects the
' layer held in persistent data. Picking a different node records an undo event, replaces the
' persistent data with that single layer (or none) and expires the solution.
Imports System.Drawing

Imports System.Linq
Imports System.Collections.Generic

Imports System.Windows.Forms

Imports Rhino
Imports Rhino.DocObjects

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Model.Params
  ''' <summary>
  ''' Represents a <see cref="ModelLayer"/> parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{b4610792-5911-4b2e-b564-724d9b5b1494}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{b4610792-5911-4b2e-b564-724d9b5b1494}")>
  Public NotInheritable Class Param_ModelLayer : Inherits ModelContentParam(Of ModelLayer)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_ModelLayer"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Layer", "Layer", "Contains a collection of model layers", "Params", "Rhino"))
    End Sub

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelLayer_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1C0601B4-7B16-4712-B764-18751BE7298A}")
      End Get
    End Property

    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelLayer
      Return ModelLayer.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelLayer) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Do
        Dim gs As New Input.Custom.GetString
        ' The current layer's full path is offered as the default answer.
        gs.SetDefaultString(doc.Layers.CurrentLayer.FullPath)
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        gs.AcceptNothing(True)

        Dim gr = gs.Get()
        Select Case gr
          Case Input.GetResult.String
            ' Lookup is by full path, so a nested layer is named like 'Parent::Child'. The second
            ' argument, -1, is what is returned when nothing matches, which is why index >= 0
            ' means found.
            Dim index = doc.Layers.FindByFullPath(gs.StringResult, -1)
            If index >= 0 Then
              value = New ModelLayer(doc.Layers(index).Id)
              Return GH_GetterResult.success
            Else
              ' An unmatched path prints a message and the loop asks again, while any other result
              ' leaves the loop and cancels.
              RhinoApp.WriteLine(String.Format("{0} '{1}' is not present on active Rhino document.", TypeName, gs.StringResult))
            End If

          Case Else
            Exit Do
        End Select
      Loop

      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelLayer)) As GH_GetterResult
      ' Always cancels, so only a single layer can be prompted for.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' A wired parameter takes its data from sources, and with no document there are no layers to
      ' show, so no tree item is built in either case.
      If SourceCount > 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing
      Dim oItem As New ToolStripMenuItem(String.Format("Set {0}", "Layer"))
      Dim oTree As New TreeView With {
        .BorderStyle = BorderStyle.None,
        .Width = CInt(200.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(200.0F * GH_GraphicsUtil.UiScale),
        .Indent = CInt(10.0F * GH_GraphicsUtil.UiScale),
        .HideSelection = False,
        .Sorted = False
      }
      ' Node selection in the tree is what drives this parameter's persistent data.
      AddHandler oTree.AfterSelect, AddressOf TreeView_SelectionChanged
      GH_DocumentObject.Menu_AppendCustomItem(oItem.DropDown, oTree, Nothing, True, CInt(200.0F * GH_GraphicsUtil.UiScale), True)
      RefreshTreeView(oTree)
      Return oItem
    End Function

    Private Sub RefreshList(ByVal listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim doc = Instances.ActiveRhinoDoc
      For Each layer In doc.Layers
        If Not layer.IsDeleted AndAlso Not layer.IsReference Then
          Dim p As New ModelLayer(layer.Id)
          p.PullReference(doc)
          listBox.Items.Add(p)
        End If
      Next

      For Each p In SelectedContent(listBox.Items.OfType(Of ModelLayer))
        listBox.SelectedItems.Add(p)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Adds the layer under the given nodes keyed by its Id string, which RefreshTreeView later
    ''' searches for, and keeps the Layer in Tag for the selection handler. Children are added
    ''' recursively in SortIndex order, so the tree reproduces the document's hierarchy.
    ''' </summary>
    Private Shared Function AddLayer(ByVal nodes As TreeNodeCollection, ByVal layer As Layer) As TreeNode
      Dim node = nodes.Add(layer.Id.ToString(), layer.Name)
      node.Tag = layer

      If layer.IsExpanded Then
        node.Expand()
      Else
        ' Collapse(True) collapses only this node and leaves its subnodes' own expand state alone.
        node.Collapse(True)
      End If

      Dim children As Layer() = layer.GetChildren()
      If children IsNot Nothing Then
        For Each child In children.OrderBy(Function(x) x.SortIndex)
          AddLayer(node.Nodes, child)
        Next
      End If

      Return node
    End Function
    Private Sub RefreshTreeView(ByVal treeView As TreeView)
      ' Detaching the handler keeps the programmatic SelectedNode assignments below from being
      ' treated as a user pick.
      RemoveHandler treeView.AfterSelect, AddressOf TreeView_SelectionChanged

      treeView.BeginUpdate()
      treeView.Nodes.Clear()

      Dim doc = Instances.ActiveRhinoDoc
      ' Only top-level layers, those with an empty parent Id, start the recursion, and nesting
      ' comes from AddLayer.
      For Each layer In doc.Layers.Where(Function(x) Not x.IsDeleted AndAlso Not x.IsReference AndAlso x.ParentLayerId = Guid.Empty).OrderBy(Function(x) x.SortIndex)
        AddLayer(treeView.Nodes, layer)
      Next

      ' Each held layer that is found overwrites SelectedNode, so with several held layers the
      ' last one found ends up selected. A layer missing from the tree is simply skipped.
      For Each layer In Me.PersistentData.OfType(Of ModelLayer)()
        Dim nodes = treeView.Nodes.Find(layer.ReferenceID.ToString(), True)
        If nodes.Count > 0 Then treeView.SelectedNode = nodes(0)
      Next

      treeView.EndUpdate()
      AddHandler treeView.AfterSelect, AddressOf TreeView_SelectionChanged
    End Sub
    Private Sub TreeView_SelectionChanged(sender As Object, e As TreeViewEventArgs)
      If TypeOf sender IsNot TreeView Then Return
      Dim layer = DirectCast(e.Node?.Tag, Layer)
      ' count is how many layers the new selection implies: 1 for a node carrying a layer, 0
      ' otherwise.
      Dim count = If(layer IsNot Nothing, 1, 0)

      ' Returns early when the selection already matches the data. For example, if the data holds
      ' layer A and node A is picked, both counts are 1, and current and value are both A, so
      ' current <> value is False. With no data and no layer, both sides are Nothing, the lifted
      ' comparison gives Nothing, GetValueOrDefault gives False, and it returns as well.
      If Me.PersistentData.DataCount = count Then
        Dim current = Me.PersistentData.FirstOrDefault()?.ReferenceID
        Dim value = If(layer Is Nothing, New Nullable(Of Guid)(), New Nullable(Of Guid)(layer.Id))
        If Not (current <> value).GetValueOrDefault() Then Return
      End If

      ' Only a real change reaches here. It is recorded for undo, the data is replaced by at most
      ' one layer, and the reference table is cleared before the solution is expired.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      Me.PersistentData.Clear()
      If layer IsNot Nothing Then Me.PersistentData.Append(New ModelLayer(layer.Id))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim obox = TryCast(sender, ListBox)
      If obox Is Nothing Then Return

      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      Me.PersistentData.Clear()
      Me.PersistentData.AppendRange(obox.SelectedItems.OfType(Of ModelLayer))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' These empty bodies mean this class adds no multi-value prompt or collection-management items
    ''' of its own.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
