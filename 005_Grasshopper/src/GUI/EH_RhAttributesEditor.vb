' A Windows Forms dialog that gathers attributes for a Rhino object and turns them into an
' MRhinoObjectAttributes: name, layer, colour, arrow decoration, display mode, object mode, a new
' group and one user text pair. SetDefaultAttributes resets every control. On its first call it
' also fills the layer tree from the active document. GetAttributes then reads the controls back.
' The m_color_override field links the pop-up colour picker, the swatch painter and GetAttributes.
' The placeholder strings "<key>" and "<value>" stand for an empty user text field throughout the
' focus handlers, FixUserTextFields and GetAttributes.
#Region " Imports "

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.Serialization

Imports GH_IO.Serialization

Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

#End Region

Namespace Grasshopper.GUI

  Partial Public Class EH_RhAttributesEditor
    Inherits Form


#Region " Members "

    ''' <summary>
    ''' Colour used when the layer colour box is unchecked. The picker writes it, pnlPicker_Paint
    ''' draws it and GetAttributes copies it into the attributes.
    ''' </summary>
    Protected m_color_override As Color = Color.DarkRed

#End Region

#Region " Form stuff "

    Public Sub New()
      MyBase.New()

      'This call is required by the Windows Form Designer.
      InitializeComponent()

      'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

#Region " Form load "

    Private Sub EH_RhAttributesEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
      EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

#End Region

#Region " Layers "
    ''' <summary>
    ''' Re-read on every access, so each use sees whichever Rhino document is active at that moment.
    ''' </summary>
    Private ReadOnly Property doc() As MRhinoDoc
      Get
        Return RhUtil.RhinoApp().ActiveDoc()
      End Get
    End Property
    ''' <summary>
    ''' Indexes the layer table by table position i, which is not necessarily the layer's own
    ''' LayerIndex.
    ''' </summary>
    Private ReadOnly Property layer(ByVal i As Integer) As IRhinoLayer
      Get
        Return doc.m_layer_table(i)
      End Get
    End Property
    ''' <summary>
    ''' Tree node that remembers its layer's id and index. The id is used to match parents and
    ''' searches, and the index goes into the attributes. FindLayerNode casts every node to this
    ''' type, so the tree must hold only EH_Node items.
    ''' </summary>
    Private Class EH_Node
      Inherits TreeNode
      Public layer_id As Guid
      Public layer_index As Integer
    End Class
    ''' <summary>
    ''' Builds the tree in one pass over the layer table. A parent is found only if it was already
    ''' visited. For example, with the table order A, B (parent A), C (parent B): A becomes a root,
    ''' B goes under A, and C goes under B. If C came before B, C would be a root instead.
    ''' </summary>
    Private Sub PopulateLayerTree()
      Dim all_nodes As New List(Of EH_Node)
      Dim dangling_nodes As New List(Of EH_Node)

      For i As Integer = 0 To doc.m_layer_table.LayerCount() - 1

        Dim index As Integer = layer(i).LayerIndex()
        Dim name As String = layer(i).LayerName()
        Dim id As Guid = layer(i).m_layer_id

        Dim new_node As New EH_Node()
        new_node.Name = name
        new_node.Text = name
        new_node.layer_id = id
        new_node.layer_index = index
        ' Mirrors the expanded state stored on the layer.
        If layer(i).m_bExpanded Then
          new_node.Expand()
        Else
          new_node.Collapse()
        End If

        Dim is_root As Boolean = True
        For Each old_node As EH_Node In all_nodes
          If old_node.layer_id = layer(i).m_parent_layer_id Then
            old_node.Nodes.Add(new_node)
            is_root = False
            Exit For
          End If
        Next
        For Each old_node As EH_Node In dangling_nodes
          If old_node.layer_id = layer(i).m_parent_layer_id Then
            old_node.Nodes.Add(new_node)
            is_root = False
            Exit For
          End If
        Next

        ' Despite its name, all_nodes holds only roots, and only roots are added to the tree.
        ' Nested nodes are kept in dangling_nodes solely so that later children can find them as
        ' parents.
        If is_root Then
          all_nodes.Add(new_node)
        Else
          dangling_nodes.Add(new_node)
        End If

      Next

      ' Clearing first keeps repeated calls from duplicating the roots.
      tvwLayers.Nodes.Clear()
      For Each node As TreeNode In all_nodes
        tvwLayers.Nodes.Add(node)
      Next
    End Sub
    ''' <summary>
    ''' Depth-first search from each root in order. It returns the first node whose layer id
    ''' matches, or Nothing when none does.
    ''' </summary>
    Private Function FindLayerNode(ByVal id As Guid) As TreeNode
      For Each node As TreeNode In tvwLayers.Nodes
        Dim rc As TreeNode = FindLayerNode(node, id)
        If rc IsNot Nothing Then
          Return rc
        End If
      Next
      Return Nothing
    End Function
    ''' <summary>
    ''' Checks the node itself before its descendants.
    ''' </summary>
    Private Function FindLayerNode(ByVal node As TreeNode, ByVal id As Guid) As TreeNode
      If (CType(node, EH_Node)).layer_id = id Then Return node
      For Each sub_node As TreeNode In node.Nodes
        Dim rc As TreeNode = FindLayerNode(sub_node, id)
        If rc IsNot Nothing Then Return rc
      Next
      Return Nothing
    End Function
#End Region

#Region " Functions "
    ''' <summary>
    ''' The fields are greyed only while both still show their placeholders. As soon as either one
    ''' holds real text, both use the normal text colour.
    ''' </summary>
    Private Sub FixUserTextFields()
      ' if neither field is set, grey out the placeholder text

      If txtUserTextKey.Text = "<key>" AndAlso txtUserTextValue.Text = "<value>" Then
        txtUserTextKey.ForeColor = SystemColors.Control
        txtUserTextValue.ForeColor = SystemColors.Control

      Else

        txtUserTextKey.ForeColor = SystemColors.WindowText
        txtUserTextValue.ForeColor = SystemColors.WindowText

      End If

    End Sub
#End Region

#Region " Colour picker "
    Private Sub pnlPicker_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlPicker.MouseDown

      ' No picker is offered while the object takes its colour from the layer.
      If chkLayerColour.Checked Then Return

      Dim picker_box As New ToolStripDropDown
      Dim color_picker As New Colours.EH_ColourPicker
      color_picker.ChannelSliders = True
      ' The picker opens on the current override colour. Each change is written back through
      ' ColourPicker_ColourChanged.
      color_picker.SetColour(m_color_override, True)
      color_picker.BackColor = SystemColors.Window
      color_picker.FieldOffsetX = 10
      color_picker.FieldOffsetY = 10
      color_picker.FieldSize = 100

      color_picker.Size = color_picker.DesiredSize
      AddHandler color_picker.ColourChanged, AddressOf ColourPicker_ColourChanged

      Grasshopper.Kernel.EH_DefinitionObject.Menu_AppendGenericCustomItem(picker_box, color_picker, Nothing, True, 300, True)
      ' Cleanup happens in PickerBox_Closed once the drop-down shuts.
      AddHandler picker_box.Closed, AddressOf PickerBox_Closed
      picker_box.Show(System.Windows.Forms.Cursor.Position)

    End Sub
    Private Sub PickerBox_Closed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
      Dim box As ToolStripDropDown = CType(sender, ToolStripDropDown)
      ' Disposal is deferred with BeginInvoke so the drop-down is not destroyed while it is still
      ' raising its Closed event.
      Me.BeginInvoke(New MethodInvoker(AddressOf box.Dispose))
    End Sub
    Private Sub ColourPicker_ColourChanged(ByVal sender As Colours.EH_ColourPicker, ByVal e As Colours.EH_ColourPickerEventArgs)
      m_color_override = e.NewColour
      Me.pnlPicker.Refresh()
    End Sub
    Private Sub pnlPicker_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlPicker.Paint
      Dim w As Brush = New SolidBrush(m_color_override)
      ' A hatch replaces the solid colour to show that the layer colour is in use.
      If chkLayerColour.Checked Then
        w.Dispose()
        w = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.WideDownwardDiagonal, SystemColors.ControlDark, SystemColors.Control)
      End If

      e.Graphics.FillRectangle(w, Me.pnlColour.ClientRectangle)
      w.Dispose()
      EH_GraphicsUtil.RectangleShadow(e.Graphics, Me.pnlPicker.ClientRectangle, 5, 50)

    End Sub
#End Region

#Region " Colours "
    Private Sub chkLayerColour_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLayerColour.CheckedChanged
      ' Repaint so the swatch switches between the hatch and the override colour.
      Me.pnlPicker.Refresh()
    End Sub
#End Region

#Region " User text "
    Private Sub txtUserTextKey_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserTextKey.GotFocus
      ' Clearing the placeholder on focus lets the user type into an empty box. The LostFocus
      ' handler restores it if the box is left empty.
      If txtUserTextKey.Text = "<key>" Then txtUserTextKey.Clear()
    End Sub
    Private Sub txtUserTextKey_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserTextKey.LostFocus
      If txtUserTextKey.TextLength = 0 Then txtUserTextKey.Text = "<key>"
    End Sub
    Private Sub txtUserTextKey_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserTextKey.TextChanged
      FixUserTextFields()
    End Sub
    Private Sub txtUserTextValue_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserTextValue.GotFocus
      If txtUserTextValue.Text = "<value>" Then txtUserTextValue.Clear()
    End Sub
    Private Sub txtUserTextValue_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserTextValue.LostFocus
      If txtUserTextValue.TextLength = 0 Then txtUserTextValue.Text = "<value>"
    End Sub
    Private Sub txtUserTextValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserTextValue.TextChanged
      FixUserTextFields()
    End Sub
#End Region

#Region " Default attributes "
    Public Sub SetDefaultAttributes()
      Me.txtName.Text = String.Empty
      ' The tree is filled only when it is empty, so layers added to the document later do not
      ' appear on further calls.
      If tvwLayers.Nodes.Count = 0 Then PopulateLayerTree()
      Dim node As TreeNode = FindLayerNode(layer(doc.m_layer_table.CurrentLayerIndex()).m_layer_id)
      If node IsNot Nothing Then
        tvwLayers.SelectedNode = node
      ElseIf tvwLayers.Nodes.Count > 0 Then
        tvwLayers.SelectedNode = tvwLayers.Nodes(0)
      End If
      chkLayerColour.Checked = True
      chkGroup.Checked = False
      cmbDecorations.SelectedIndex = 0
      cmbDisplayMode.SelectedIndex = 0
      cmbMode.SelectedIndex = 0
      ' When the text actually changes, TextChanged runs FixUserTextFields, which greys the
      ' placeholders.
      txtUserTextKey.Text = "<key>"
      txtUserTextValue.Text = "<value>"
    End Sub
    ''' <summary>
    ''' Each combo index maps to one enum value. Any other index, such as -1 when nothing is
    ''' selected, leaves that setting as the new MRhinoObjectAttributes has it.
    ''' </summary>
    Public Function GetAttributes() As MRhinoObjectAttributes
      Dim attrib As New MRhinoObjectAttributes

      attrib.m_name = txtName.Text

      If chkLayerColour.Checked Then
        attrib.SetColorSource(IOn.object_color_source.color_from_layer)
      Else
        attrib.SetColorSource(IOn.object_color_source.color_from_object)
        attrib.m_color = New OnColor(m_color_override)
      End If

      ' Uses the chosen node's layer index. With no selection it falls back to the document's
      ' current layer.
      Dim node As TreeNode = tvwLayers.SelectedNode
      If node IsNot Nothing Then
        Dim rhnode As EH_Node = CType(node, EH_Node)
        attrib.m_layer_index = rhnode.layer_index
      Else
        attrib.m_layer_index = doc.m_layer_table.CurrentLayerIndex()
      End If

      Select Case cmbDecorations.SelectedIndex
        Case 0 : attrib.m_object_decoration = IOn.object_decoration.no_object_decoration
        Case 1 : attrib.m_object_decoration = IOn.object_decoration.start_arrowhead
        Case 2 : attrib.m_object_decoration = IOn.object_decoration.end_arrowhead
        Case 3 : attrib.m_object_decoration = IOn.object_decoration.both_arrowhead
      End Select

      Select Case cmbDisplayMode.SelectedIndex
        Case 0 : attrib.SetDisplayMode(IOn.display_mode.default_display)
        Case 1 : attrib.SetDisplayMode(IOn.display_mode.wireframe_display)
        Case 2 : attrib.SetDisplayMode(IOn.display_mode.shaded_display)
        Case 3 : attrib.SetDisplayMode(IOn.display_mode.renderpreview_display)
      End Select

      Select Case cmbMode.SelectedIndex
        Case 0 : attrib.SetMode(IOn.object_mode.normal_object)
        Case 1 : attrib.SetMode(IOn.object_mode.locked_object)
        Case 2 : attrib.SetMode(IOn.object_mode.hidden_object)
      End Select

      If chkGroup.Checked Then
        ' Every call made while the box is checked adds a fresh, empty group to the document.
        ' Calling this twice therefore creates two groups.
        Dim index As Integer = doc.m_group_table.AddGroup(New OnGroup)
        attrib.AddToGroup(index)
      End If

      ' The pair is stored only when both the key and the value differ from their placeholders. A
      ' key with a placeholder value is dropped, and text that literally equals "<key>" counts as
      ' empty.
      If txtUserTextKey.Text <> "<key>" AndAlso txtUserTextValue.Text <> "<value>" Then
        attrib.SetUserString(txtUserTextKey.Text, txtUserTextValue.Text)
      End If

      Return attrib
    End Function
#End Region

  End Class

End Namespace
