' Toolbar handlers on the definition editor form that act on whichever definition is currently
' active. The preview buttons write the definition's PreviewMode, regenerate the active Rhino
' document so the viewports follow, and swap the toolbar icon. Opening the preview drop-down bolds
' the entry that matches the current mode. The alignment buttons call AlignObjects on the active
' definition and then redraw the canvas, and the alignment drop-down is enabled only when two or
' more objects are selected. The solver and bake buttons flip a flag or forward the click to an
' existing menu item.
Imports System.Drawing.Drawing2D

Imports Grasshopper.Display
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.Canvas.Selection

Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Isobox
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Imports Grasshopper.Utility
Imports Grasshopper.Utility.Geometry

Imports Grasshopper.GUI.Alignment
Imports Grasshopper.Plugin

'Generic namespaces

'Rhino SDK namespaces
Imports RMA.Rhino
Imports RMA.OpenNURBS

Imports Grasshopper.Kernel.Undo
Imports GH_IO.Serialization

Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI
Partial Class EH_DefinitionEditor
    Inherits System.Windows.Forms.Form

#Region " CanvasToolbar "

    Private Sub btnDisableSolver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisableSolver.Click
        ' EnableSolutions is read and written through the type rather than through an instance, so
        ' this toggle is not tied to the active definition.
        Kernel.EH_Definition.EnableSolutions = Not Kernel.EH_Definition.EnableSolutions
    End Sub

    Private Sub btnBakeSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBakeSelected.Click
        ' Forwards the click to the menu item so the toolbar button and the menu run the same bake
        ' handler.
        Me.mnuBakeSelected.PerformClick()
    End Sub

    Private Sub btnPreviewSettings_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreviewSettings.DropDownOpening
        Dim ibDef As Kernel.EH_Definition = EH_InstanceServer.DefinitionServer.ActiveDefinition
        ' With no active definition, the items keep whatever fonts they were given the last time
        ' the drop-down opened.
        If ibDef Is Nothing Then Exit Sub
        ' Exactly one of the three items gets a bold copy of the toolbar font and the other two
        ' are reset to the plain font, so the bold mark moves when the mode has changed since the
        ' last opening.
        Select Case ibDef.PreviewMode
            Case Grasshopper.Display.EH_ConduitMode.disabled
                Me.btnNoPreview.Font = New Font(Me.CanvasToolbar.Font, FontStyle.Bold)
                Me.btnWireframePreview.Font = Me.CanvasToolbar.Font
                Me.btnShadedPreview.Font = Me.CanvasToolbar.Font
            Case Grasshopper.Display.EH_ConduitMode.wireframe
                Me.btnNoPreview.Font = Me.CanvasToolbar.Font
                Me.btnWireframePreview.Font = New Font(Me.CanvasToolbar.Font, FontStyle.Bold)
                Me.btnShadedPreview.Font = Me.CanvasToolbar.Font
            Case Grasshopper.Display.EH_ConduitMode.shaded
                Me.btnNoPreview.Font = Me.CanvasToolbar.Font
                Me.btnWireframePreview.Font = Me.CanvasToolbar.Font
                Me.btnShadedPreview.Font = New Font(Me.CanvasToolbar.Font, FontStyle.Bold)

        End Select
    End Sub
    Private Sub mnuNoPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoPreview.Click
        ' The guard leaves PreviewMode, the Rhino display and the icon untouched when no
        ' definition is active.
        If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Exit Sub
        EH_InstanceServer.DefinitionServer.ActiveDefinition.PreviewMode = Grasshopper.Display.EH_ConduitMode.disabled
        ' Regenerating the active Rhino document redraws its viewports, so the new preview mode
        ' shows at once rather than on the next redraw.
        RhUtil.RhinoApp().ActiveDoc().Regen()
        Me.btnPreviewSettings.Image = My.Resources.PreviewDisabled
    End Sub
    ''' <summary>
    ''' Follows the same sequence as the no-preview handler, with the wireframe mode and icon.
    ''' </summary>
    Private Sub mnuWireframePreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWireframePreview.Click
        If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Exit Sub
        EH_InstanceServer.DefinitionServer.ActiveDefinition.PreviewMode = Grasshopper.Display.EH_ConduitMode.wireframe
        RhUtil.RhinoApp().ActiveDoc().Regen()
        Me.btnPreviewSettings.Image = My.Resources.PreviewWireFrame
    End Sub
    ''' <summary>
    ''' Follows the same sequence as the no-preview handler, with the shaded mode and icon.
    ''' </summary>
    Private Sub mnuShadedPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShadedPreview.Click
        If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Exit Sub
        EH_InstanceServer.DefinitionServer.ActiveDefinition.PreviewMode = Grasshopper.Display.EH_ConduitMode.shaded
        RhUtil.RhinoApp().ActiveDoc().Regen()
        Me.btnPreviewSettings.Image = My.Resources.PreviewGeometry
    End Sub

    Private Sub btnCloseCanvasToolbar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseCanvasToolbar.Click
        ' Only hides the toolbar; the buttons and their fonts and icons stay as they were.
        Me.CanvasToolbar.Hide()
    End Sub

#Region "Alignment"

    Private Sub btnAlign_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAlign.DropDownOpening
        Dim ibDef As Kernel.EH_Definition = EH_InstanceServer.ActiveDefinition
        ' With no active definition, every item is disabled instead of keeping its previous state.
        If ibDef Is Nothing Then EnableAlignDropDown(False) : Exit Sub
        Dim selCount As Integer = 0
        ' Counting stops at the second selected object because the items only need to know whether
        ' two exist. For example, with objects at indices 1 and 3 selected, the loop enables the
        ' items at I = 3 and exits.
        For I As Integer = 0 To ibDef.ObjectCount - 1
            If ibDef.Objects(I).Attributes.Selected = True Then
                selCount += 1
                If selCount >= 2 Then
                    EnableAlignDropDown(True)
                    Exit Sub
                End If
            End If
        Next
        ' Reached only when fewer than two objects are selected.
        EnableAlignDropDown(False)
    End Sub
    ''' <summary>
    ''' Gives every item in the alignment drop-down the same enabled state.
    ''' </summary>
    Private Sub EnableAlignDropDown(ByVal bEnable As Boolean)
        For Each objItem As System.Windows.Forms.ToolStripItem In Me.btnAlign.DropDownItems
            objItem.Enabled = bEnable
        Next
    End Sub

    Private Sub btnAlignLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAlignLeft.Click
        If Not EH_InstanceServer.DefinitionServer.ActiveDefinition Is Nothing Then
            Dim eXtension As EH_Distribute = EH_Distribute.None
            ' The test is an equality, so Ctrl alone adds distribution, while Ctrl with Shift or
            ' Alt leaves it at None. Left, vertical-centre and right alignment pair with vertical
            ' distribution.
            If Control.ModifierKeys = Keys.Control Then eXtension = EH_Distribute.Vertical
            EH_InstanceServer.DefinitionServer.ActiveDefinition.AlignObjects(EH_Align.Left, eXtension)
            ' The canvas is redrawn explicitly after the objects have moved.
            EH_InstanceServer.RegenCanvas()
        End If
    End Sub
    Private Sub btnAlignVertical_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAlignVertical.Click
        If Not EH_InstanceServer.DefinitionServer.ActiveDefinition Is Nothing Then
            Dim eXtension As EH_Distribute = EH_Distribute.None
            If Control.ModifierKeys = Keys.Control Then eXtension = EH_Distribute.Vertical
            EH_InstanceServer.DefinitionServer.ActiveDefinition.AlignObjects(EH_Align.Vertical, eXtension)
            EH_InstanceServer.RegenCanvas()
        End If
    End Sub
    Private Sub btnAlignRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAlignRight.Click
        If Not EH_InstanceServer.DefinitionServer.ActiveDefinition Is Nothing Then
            Dim eXtension As EH_Distribute = EH_Distribute.None
            If Control.ModifierKeys = Keys.Control Then eXtension = EH_Distribute.Vertical
            EH_InstanceServer.DefinitionServer.ActiveDefinition.AlignObjects(EH_Align.Right, eXtension)
            EH_InstanceServer.RegenCanvas()
        End If
    End Sub
    Private Sub btnAlignTop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAlignTop.Click
        If Not EH_InstanceServer.DefinitionServer.ActiveDefinition Is Nothing Then
            Dim eXtension As EH_Distribute = EH_Distribute.None
            ' Top, horizontal-centre and bottom alignment pair with horizontal distribution when
            ' Ctrl is held.
            If Control.ModifierKeys = Keys.Control Then eXtension = EH_Distribute.Horizontal
            EH_InstanceServer.DefinitionServer.ActiveDefinition.AlignObjects(EH_Align.Top, eXtension)
            EH_InstanceServer.RegenCanvas()
        End If
    End Sub
    Private Sub btnAlignHorizontal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAlignHorizontal.Click
        If Not EH_InstanceServer.DefinitionServer.ActiveDefinition Is Nothing Then
            Dim eXtension As EH_Distribute = EH_Distribute.None
            If Control.ModifierKeys = Keys.Control Then eXtension = EH_Distribute.Horizontal
            EH_InstanceServer.DefinitionServer.ActiveDefinition.AlignObjects(EH_Align.Horizontal, eXtension)
            EH_InstanceServer.RegenCanvas()
        End If
    End Sub
    Private Sub btnAlignBottom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAlignBottom.Click
        If Not EH_InstanceServer.DefinitionServer.ActiveDefinition Is Nothing Then
            Dim eXtension As EH_Distribute = EH_Distribute.None
            If Control.ModifierKeys = Keys.Control Then eXtension = EH_Distribute.Horizontal
            EH_InstanceServer.DefinitionServer.ActiveDefinition.AlignObjects(EH_Align.Bottom, eXtension)
            EH_InstanceServer.RegenCanvas()
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
