' A form that collects Rhino object attributes (name, layer, colour, arrowhead decoration, display
' mode, object mode, grouping and one user-text pair) and turns them into an ObjectAttributes
' instance. SetDefaultAttributes prepares it: it builds the layer tree from the active document
' when the tree is empty, selects the current layer, fills the display-mode list and resets the
' other controls. Selecting a tree node stores that layer's index in a field that GetAttributes
' reads. The colour picker popup writes the override colour, which the swatch paints and
' GetAttributes applies while the layer-colour box is unchecked. The key and value boxes show
' placeholder text, which GetAttributes treats as empty.
Imports System.Windows.Forms
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Display
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Special
Imports GH_Util.Base.Geometry
Imports System.Windows.Forms.VisualStyles
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Namespace Grasshopper.GUI
Public Class GH_RhAttributesEditor

  ''' <summary>
  ''' Tree node for one layer. The id is used to link children to parents and to find a layer's
  ''' node, and the index becomes the selected layer index.
  ''' </summary>
  Private Class GH_Node
    Inherits TreeNode
    Public layer_id As Guid
    Public layer_index As Integer
    Public Sub New()
      MyBase.New()
    End Sub
  End Class

  ''' <summary>
  ''' Combo-box item that shows a display mode's local name, falling back to "unnamed", while
  ''' keeping the description for GetAttributes.
  ''' </summary>
  Private Class DisplayModeData
    Public m_data As Rhino.Display.DisplayModeDescription
    Public Sub New(ByVal data As Rhino.Display.DisplayModeDescription)
      m_data = data
    End Sub
    Public Overrides Function ToString() As String
      Dim name As String = m_data.LocalName
      If (String.IsNullOrWhiteSpace(name)) Then
        Return "unnamed"
      End If
      Return name
    End Function
  End Class

  Private Sub GH_RhAttributesEditor_Load(sender As Object, e As EventArgs) Handles Me.Load
    'Fix all font rendering issues.
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

  ''' <summary>
  ''' Resolves to whichever document is active at the moment of each access, so layer lookups follow
  ''' that document.
  ''' </summary>
  Private ReadOnly Property doc() As RhinoDoc
    Get
      Return RhinoDoc.ActiveDoc
    End Get
  End Property

  Private ReadOnly Property layer(ByVal i As Integer) As Layer
    Get
      Return doc.Layers(i)
    End Get
  End Property

  ''' <summary>
  ''' Works in two passes. First it creates a node for each non-deleted layer and copies the layer's
  ''' expanded state. Then it attaches each node under the node whose id equals the layer's parent
  ''' id. A node becomes a root when no node has that id, which covers top-level layers and layers
  ''' whose parent was deleted. All nodes are in the flat list before the second pass begins, so a
  ''' parent listed after its child is still found.
  ''' </summary>
  Private Sub PopulateLayerTree()
    Dim nodes As New List(Of GH_Node)
    For i As Integer = 0 To doc.Layers.Count - 1

      If (Not layer(i).IsDeleted) Then
        Dim layer_index As Integer = layer(i).Index
        Dim layer_name As String = layer(i).Name
        Dim layer_id As Guid = layer(i).id

        Dim layer_node As New GH_Node()
        layer_node.Name = layer_name
        layer_node.Text = layer_name
        layer_node.layer_id = layer_id
        layer_node.layer_index = layer_index

        If (layer(i).IsExpanded) Then
          layer_node.Expand()
        Else
          layer_node.Collapse()
        End If

        nodes.Add(layer_node)
      End If

    Next

    Dim roots As New List(Of TreeNode)
    ' Find children
    For i As Integer = 0 To nodes.Count - 1
      Dim node As GH_Node = nodes(i)
      Dim parent As Guid = layer(node.layer_index).ParentLayerId
      Dim previous As GH_Node = FindParent(nodes, parent)
      If (previous Is Nothing) Then
        roots.Add(node)
      Else
        previous.Nodes.Add(node)
      End If
    Next

    tvwLayers.Nodes.Clear()
    tvwLayers.Nodes.AddRange(roots.ToArray())
  End Sub

  ''' <summary>
  ''' Searches each listed node and its descendants depth-first and returns the first node whose
  ''' layer id matches, or Nothing.
  ''' </summary>
  Private Function FindParent(ByVal nodes As List(Of GH_Node), ByVal id As Guid) As GH_Node
    For Each item As GH_Node In nodes
      Dim rc As GH_Node = FindParent(item, id)
      If (rc IsNot Nothing) Then
        Return rc
      End If
    Next
    Return Nothing
  End Function

  Private Function FindParent(ByVal node As GH_Node, ByVal id As Guid) As GH_Node
    If (node.layer_id = id) Then
      Return node
    Else
      For Each item As GH_Node In node.Nodes
        Dim rc As GH_Node = FindParent(item, id)
        If (rc IsNot Nothing) Then
          Return rc
        End If
      Next
    End If
    Return Nothing
  End Function

  Private Function FindLayerNode(ByVal id As Guid) As TreeNode
    For Each item As TreeNode In tvwLayers.Nodes
      Dim rc As TreeNode = FindLayerNode(item, id)
      If (rc IsNot Nothing) Then
        Return rc
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' The DirectCast relies on every tree node being a GH_Node, which PopulateLayerTree ensures
  ''' because it is the only place nodes are added.
  ''' </summary>
  Private Function FindLayerNode(ByVal node As TreeNode, ByVal id As Guid) As TreeNode
    If (DirectCast(node, GH_Node).layer_id = id) Then
      Return node
    Else
      For Each item As TreeNode In node.Nodes
        Dim rc As TreeNode = FindLayerNode(item, id)
        If (rc IsNot Nothing) Then
          Return rc
        End If
      Next
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' While both boxes still hold their placeholders, the text is drawn in the pale control colour.
  ''' Any real entry in either box switches both boxes to normal text colour.
  ''' </summary>
  Private Sub FixUserTextFields()

    If (txtUserTextKey.Text = "<key>" AndAlso txtUserTextValue.Text = "<value>") Then
      txtUserTextKey.ForeColor = SystemColors.Control
      txtUserTextValue.ForeColor = SystemColors.Control
    Else
      txtUserTextKey.ForeColor = SystemColors.WindowText
      txtUserTextValue.ForeColor = SystemColors.WindowText
    End If

  End Sub

  ''' <summary>
  ''' Object colour used when the layer colour is not chosen. SetDefaultAttributes does not reset
  ''' it, so a picked colour carries over between uses.
  ''' </summary>
  Private m_color_override As Color = Color.DarkRed
  Private Sub pnlPicker_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlPicker.MouseDown
    ' No picker opens while the colour comes from the layer.
    If (chkLayerColour.Checked) Then Return

    Dim pickerMenu As New ToolStripDropDown()
    ' Disposal is queued with BeginInvoke so the dropdown is not disposed inside its own Closed
    ' handler.
    AddHandler pickerMenu.Closed, Sub(s, a) Me.BeginInvoke(New MethodInvoker(AddressOf pickerMenu.Dispose))
    Dim picker As New GH_ColourPicker()
    picker.AllowNumericInput = False
    picker.Colour = m_color_override
    picker.BackColor = SystemColors.Window
    picker.Width = Global_Proc.UiAdjust(200)
    picker.Height = Global_Proc.UiAdjust(330)
    AddHandler picker.ColourChanged, AddressOf ColourPicker_ColourChanged
    GH_DocumentObject.Menu_AppendCustomItem(pickerMenu, picker, Nothing, True, Global_Proc.UiAdjust(300), True)
    pickerMenu.Show(Cursor.Position)
  End Sub

  Private Sub ColourPicker_ColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
    m_color_override = e.Colour
    pnlPicker.Refresh()
  End Sub

  ''' <summary>
  ''' The swatch shows the override colour, or a grey hatch while the layer colour is in use.
  ''' </summary>
  Private Sub pnlPicker_Paint(sender As Object, e As PaintEventArgs) Handles pnlPicker.Paint
    Dim brush As Brush = New SolidBrush(m_color_override)
    If (chkLayerColour.Checked) Then
      brush.Dispose()
      brush = New HatchBrush(HatchStyle.WideDownwardDiagonal, SystemColors.ControlDark, SystemColors.Control)
    End If

    e.Graphics.FillRectangle(brush, pnlColour.ClientRectangle)
    brush.Dispose()
    GH_GraphicsUtil.ShadowRectangle(e.Graphics, pnlPicker.ClientRectangle, 5, 50)
  End Sub

  Private Sub chkLayerColour_CheckedChanged(sender As Object, e As EventArgs) Handles chkLayerColour.CheckedChanged
    pnlPicker.Refresh()
  End Sub

  ''' <summary>
  ''' The placeholder is cleared on focus and restored when the box is left empty. As a result, text
  ''' exactly equal to "&lt;key&gt;" means nothing was typed.
  ''' </summary>
  Private Sub txtUserTextKey_GotFocus(sender As Object, e As EventArgs) Handles txtUserTextKey.GotFocus
    If (txtUserTextKey.Text = "<key>") Then
      txtUserTextKey.Clear()
    End If
  End Sub

  Private Sub txtUserTextKey_LostFocus(sender As Object, e As EventArgs) Handles txtUserTextKey.LostFocus
    If (txtUserTextKey.TextLength = 0) Then
      txtUserTextKey.Text = "<key>"
    End If
  End Sub

  Private Sub txtUserTextKey_TextChanged(sender As Object, e As EventArgs) Handles txtUserTextKey.TextChanged
    FixUserTextFields()
  End Sub

  Private Sub txtUserTextValue_GotFocus(sender As Object, e As EventArgs) Handles txtUserTextValue.GotFocus
    If (txtUserTextValue.Text = "<value>") Then
      txtUserTextValue.Clear()
    End If
  End Sub

  Private Sub txtUserTextValue_LostFocus(sender As Object, e As EventArgs) Handles txtUserTextValue.LostFocus
    If (txtUserTextValue.TextLength = 0) Then
      txtUserTextValue.Text = "<value>"
    End If
  End Sub

  Private Sub txtUserTextValue_TextChanged(sender As Object, e As EventArgs) Handles txtUserTextValue.TextChanged
    FixUserTextFields()
  End Sub

  ''' <summary>
  ''' Index of the selected layer. It is -1 when no node is selected, and GetAttributes then falls
  ''' back to the document's current layer.
  ''' </summary>
  Private m_layer_index As Integer = 0
  Private Sub tvwLayers_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvwLayers.AfterSelect
    If (e.Node Is Nothing) Then
      m_layer_index = -1
    Else
      Dim node As GH_Node = DirectCast(e.Node, GH_Node)
      m_layer_index = node.layer_index
    End If
  End Sub

  ''' <summary>
  ''' The tree is built only when it has no nodes, so later calls reuse the existing tree.
  ''' </summary>
  Public Sub SetDefaultAttributes()

    txtName.Text = String.Empty

    If (tvwLayers.Nodes.Count = 0) Then
      PopulateLayerTree()
    End If

    ' If no node matches the current layer's id, the first root is selected instead. Setting
    ' SelectedNode raises AfterSelect, which updates m_layer_index.
    Dim node As TreeNode = FindLayerNode(layer(doc.Layers.CurrentLayerIndex).Id)
    If (node IsNot Nothing) Then
      tvwLayers.SelectedNode = node
    Else
      If (tvwLayers.Nodes.Count > 0) Then
        tvwLayers.SelectedNode = tvwLayers.Nodes(0)
      End If
    End If

    chkLayerColour.Checked = True
    chkGroup.Checked = False

    ' Entry 0, "Default", means no override, because GetAttributes only applies a display mode for
    ' indices above 0.
    cmbDisplayMode.Items.Clear()
    cmbDisplayMode.Items.Add("Default")
    For Each desc As Rhino.Display.DisplayModeDescription In Rhino.Display.DisplayModeDescription.GetDisplayModes()
      Dim data As New DisplayModeData(desc)
      Dim name As String = data.ToString()
      ' DisplayModeData.ToString returns "unnamed" rather than blank text, so this test always
      ' passes.
      If (Not String.IsNullOrWhiteSpace(name)) Then
        cmbDisplayMode.Items.Add(data)
        ' The count includes "Default" and is checked after each add, so the list stops at 26
        ' items: "Default" plus 25 modes.
        If (cmbDisplayMode.Items.Count > 25) Then Exit For
      End If
    Next

    ' Index 0 maps to ObjectDecoration.None and ObjectMode.Normal in GetAttributes.
    cmbDecorations.SelectedIndex = 0
    cmbDisplayMode.SelectedIndex = 0
    cmbMode.SelectedIndex = 0

    txtUserTextKey.Text = "<key>"
    txtUserTextValue.Text = "<value>"

  End Sub

  ''' <summary>
  ''' Builds a new attributes object on each call from the current state of the controls.
  ''' </summary>
  Public Function GetAttributes() As Rhino.DocObjects.ObjectAttributes

    Dim attr As New ObjectAttributes()

    attr.Name = txtName.Text
    If (chkLayerColour.Checked) Then
      attr.ColorSource = ObjectColorSource.ColorFromLayer
    Else
      attr.ColorSource = ObjectColorSource.ColorFromObject
      attr.ObjectColor = m_color_override
    End If

    If (m_layer_index < 0) Then
      attr.LayerIndex = doc.Layers.CurrentLayerIndex
    Else
      attr.LayerIndex = m_layer_index
    End If

    ' Indices 0 to 3 map in this order. Any other index, such as -1 for no selection, leaves the
    ' decoration at its default.
    Select Case (cmbDecorations.SelectedIndex)
      Case 0
        attr.ObjectDecoration = ObjectDecoration.None
      Case 1
        attr.ObjectDecoration = ObjectDecoration.StartArrowhead
      Case 2
        attr.ObjectDecoration = ObjectDecoration.EndArrowhead
      Case 3
        attr.ObjectDecoration = ObjectDecoration.BothArrowhead
    End Select

    If (cmbDisplayMode.SelectedIndex > 0) Then
      attr.SetDisplayModeOverride(DirectCast(cmbDisplayMode.SelectedItem, DisplayModeData).m_data)
    End If

    Select Case (cmbMode.SelectedIndex)
      Case 0
        attr.Mode = ObjectMode.Normal
      Case 1
        attr.Mode = ObjectMode.Locked
      Case 2
        attr.Mode = ObjectMode.Hidden
    End Select

    If (chkGroup.Checked) Then
      ' A new group is added to the document on every call while this box is checked, so two calls
      ' create two separate groups.
      Dim group_index As Integer = doc.Groups.Add()
      attr.AddToGroup(group_index)
    End If

    ' A user string is stored only when both boxes hold non-placeholder text, which means a key or
    ' value typed literally as "<key>" or "<value>" is ignored.
    If (txtUserTextKey.Text <> "<key>" AndAlso txtUserTextValue.Text <> "<value>") Then
      attr.SetUserString(txtUserTextKey.Text, txtUserTextValue.Text)
    End If

    Return attr
  End Function

End Class
End Namespace
