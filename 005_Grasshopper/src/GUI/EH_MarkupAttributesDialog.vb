' Provides an editing dialog for a markup's colour, line width and dash pattern. ReadAttributes
' copies an EH_MarkupAttributes object into the controls, and WriteAttributes copies the controls
' back. Edits to the colour, the width slider or the line-style combo all go through
' OnAttributesChanged, so listeners can preview each change. The OK link or Enter raises
' AttributesAccepted, and Cancel or Escape raises AttributesDenied; each then sets DialogResult.
' The form moves by dragging its custom title bar panel.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Special.EH_MarkupAttributes
Imports Grasshopper.Plugin.EH_GrasshopperPlugin
Imports Grasshopper.Plugin.EH_InstanceServer

Namespace Grasshopper.GUI
Public Class EH_MarkupAttributesDialog

    Protected Enum EH_PatternTag
        Null = -2
        Dash = 0
        Gap = 1
    End Enum

    Public Event AttributesChanged(ByVal Sender As EH_MarkupAttributesDialog)
    Public Event AttributesAccepted(ByVal Sender As EH_MarkupAttributesDialog)
    Public Event AttributesDenied(ByVal Sender As EH_MarkupAttributesDialog)

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Set by a left press on the title bar and cleared on release; MouseMove only moves the form
    ''' while this is True.
    ''' </summary>
    Protected m_dragging As Boolean = False
    ''' <summary>
    ''' Distance from the title bar's screen origin to the cursor at press time, kept so the form
    ''' moves without jumping under the cursor.
    ''' </summary>
    Protected m_cursoroffset As Point = Point.Empty

#Region " Form Methods "

    ''' <summary>
    ''' The combo index is assigned straight from DashPattern, so the combo items must be listed in
    ''' the same order as the pattern values. Changing SelectedIndex fires
    ''' cmbLineStyles_SelectedIndexChanged, which raises AttributesChanged while loading.
    ''' </summary>
    Public Sub ReadAttributes(ByVal iAtt As EH_MarkupAttributes)
        Me.sldWidth.ValueF = iAtt.Width
        Me.pnlColour.BackColor = iAtt.Colour
        Me.cmbLineStyles.SelectedIndex = iAtt.DashPattern
    End Sub

    Public Sub WriteAttributes(ByVal iAtt As EH_MarkupAttributes)
        iAtt.Colour = Me.pnlColour.BackColor
        iAtt.Width = Me.sldWidth.ValueF
        ' The selected combo index is handed to SetDashPattern unchanged, which mirrors the
        ' mapping used in ReadAttributes.
        iAtt.SetDashPattern(Me.cmbLineStyles.SelectedIndex)
    End Sub

    Private Sub EH_MarkupAttributesDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
        ' Owner drawing lets ComboBoxDrawItem draw a sample line for each style instead of text.
        Me.cmbLineStyles.DrawMode = DrawMode.OwnerDrawVariable
        AddHandler cmbLineStyles.DrawItem, AddressOf ComboBoxDrawItem
    End Sub

    Private Sub EH_MarkupAttributes_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Call BringRhinoToTop()
    End Sub

#End Region

#Region " ComboBox Methods "

    ''' <summary>
    ''' Items 0 to 4 map to Solid, Dot, Dash, DashDot and DoubleDash. Any other index, including -1
    ''' for an empty selection, keeps the pen's default solid style. The line runs across the full
    ''' item width at its vertical middle. For example, bounds with Y=20 and Height=15 give y = 20 +
    ''' 15\2 = 27.
    ''' </summary>
    Private Sub ComboBoxDrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles cmbLineStyles.DrawItem
        e.DrawBackground()
        Dim DrawPen As New Pen(Color.Black, 2)
        Select Case e.Index
            Case 0 : AssignDashProperties(DrawPen, EH_MarkupDashPattern.Solid, ActiveCanvas)
            Case 1 : AssignDashProperties(DrawPen, EH_MarkupDashPattern.Dot, ActiveCanvas)
            Case 2 : AssignDashProperties(DrawPen, EH_MarkupDashPattern.Dash, ActiveCanvas)
            Case 3 : AssignDashProperties(DrawPen, EH_MarkupDashPattern.DashDot, ActiveCanvas)
            Case 4 : AssignDashProperties(DrawPen, EH_MarkupDashPattern.DoubleDash, ActiveCanvas)
        End Select
        e.Graphics.DrawLine(DrawPen, e.Bounds.X, e.Bounds.Y + e.Bounds.Height \ 2, _
                            e.Bounds.Right, e.Bounds.Y + e.Bounds.Height \ 2)
        DrawPen.Dispose()
        e.DrawFocusRectangle()
    End Sub

#End Region

#Region " Titlebar Methods "

    ''' <summary>
    ''' With the cursor at (500,300) and the panel origin on screen at (480,290), the stored offset
    ''' is (20,10). MouseMove then places the form at the cursor minus (20,10).
    ''' </summary>
    Private Sub pnlTitleBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlTitleBar.MouseDown
        Me.Activate()
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                m_dragging = True
                m_cursoroffset.X = Cursor.Position.X - pnlTitleBar.PointToScreen((New Point(0, 0))).X
                m_cursoroffset.Y = Cursor.Position.Y - pnlTitleBar.PointToScreen((New Point(0, 0))).Y
        End Select
    End Sub


    Private Sub pnlTitleBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlTitleBar.MouseMove
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                If m_dragging Then
                    Me.Location = New Point(Cursor.Position.X - m_cursoroffset.X, _
                                            Cursor.Position.Y - m_cursoroffset.Y)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Ends any drag for every button, so a later move without a fresh left press cannot move the
    ''' form.
    ''' </summary>
    Private Sub pnlTitleBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlTitleBar.MouseUp
        m_dragging = False
        m_cursoroffset = System.Drawing.Point.Empty
    End Sub

    ''' <summary>
    ''' Clears the panel with the active or inactive caption colour, so the custom title bar follows
    ''' the focus state the way a system title bar does.
    ''' </summary>
    Private Sub pnlTitleBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlTitleBar.Paint
        If Me Is Form.ActiveForm Then
            e.Graphics.Clear(SystemColors.ActiveCaption)
        Else
            e.Graphics.Clear(SystemColors.InactiveCaption)
        End If
    End Sub

#End Region

#Region " Button Methods "

    ''' <summary>
    ''' The event is raised before DialogResult is set, so handlers run while the form is still
    ''' open. In a dialog shown with ShowDialog, assigning DialogResult closes it.
    ''' </summary>
    Private Sub EH_MarkupAttributes_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape, Keys.Cancel
                RaiseEvent AttributesDenied(Me)
                DialogResult = Windows.Forms.DialogResult.Cancel
            Case Keys.Enter, Keys.Return
                RaiseEvent AttributesAccepted(Me)
                DialogResult = Windows.Forms.DialogResult.OK
        End Select
    End Sub

    ''' <summary>
    ''' Shared by both links to give a hover highlight; MouseLeave restores the form's background
    ''' colour.
    ''' </summary>
    Private Sub lnkButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOK.MouseEnter, lnkCancel.MouseEnter
        DirectCast(sender, Control).BackColor = SystemColors.ControlDark
    End Sub

    Private Sub lnkButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.MouseLeave, lnkOK.MouseLeave
        DirectCast(sender, Control).BackColor = Me.BackColor
    End Sub

    Private Sub lnkCancel_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lnkCancel.MouseClick
        RaiseEvent AttributesDenied(Me)
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub lnkOK_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lnkOK.MouseClick
        RaiseEvent AttributesAccepted(Me)
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

#End Region

#Region " Colour Methods "

    ''' <summary>
    ''' Opens a colour picker seeded with the current swatch colour in a drop-down at the cursor.
    ''' Each picker change updates the swatch live through ColourPicker_ColourChanged.
    ''' </summary>
    Private Sub pnlColour_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlColour.Click
        Dim picker As GUI.Colours.EH_ColourPicker
        Dim slide As ToolStripDropDown = New ToolStripDropDown
        picker = New GUI.Colours.EH_ColourPicker
        picker.ChannelSliders = True
        picker.SetColour(Me.pnlColour.BackColor, True)
        picker.BackColor = SystemColors.Window
        picker.FieldOffsetX = 10
        picker.FieldOffsetY = 10
        picker.FieldSize = 100
        picker.Size = picker.DesiredSize
        AddHandler picker.ColourChanged, AddressOf ColourPicker_ColourChanged
        Call EH_DefinitionObject.Menu_AppendGenericCustomItem(slide, picker, Nothing, True, 300, True)
        AddHandler slide.Closed, AddressOf ColourDropDown_Closed
        slide.Show(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Unhooks and disposes the drop-down when it closes, so each click creates and releases a
    ''' fresh one.
    ''' </summary>
    Private Sub ColourDropDown_Closed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
        Dim slide As ToolStripDropDown = DirectCast(sender, ToolStripDropDown)
        RemoveHandler slide.Closed, AddressOf ColourDropDown_Closed
        slide.Dispose()
    End Sub

    Private Sub ColourPicker_ColourChanged(ByVal sender As GUI.Colours.EH_ColourPicker, ByVal e As GUI.Colours.EH_ColourPickerEventArgs)
        Me.pnlColour.BackColor = e.NewColour
        ' Refresh repaints the swatch at once, so it keeps up while the picker is being dragged.
        Me.pnlColour.Refresh()
        Call OnAttributesChanged()
    End Sub

#End Region

    ''' <summary>
    ''' Raises a change for every slider update, whatever the value of bIntermediate, so listeners
    ''' also see intermediate drag values.
    ''' </summary>
    Private Sub sldWidth_ValueChanged(ByVal sender As EH_Slider, ByVal nValue As Double, ByVal bIntermediate As Boolean) Handles sldWidth.ValueChanged
        Call OnAttributesChanged()
    End Sub

    Private Sub cmbLineStyles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbLineStyles.SelectedIndexChanged
        Call OnAttributesChanged()
    End Sub

    ''' <summary>
    ''' This is the only place AttributesChanged is raised; the colour, width and style handlers all
    ''' route through it.
    ''' </summary>
    Private Sub OnAttributesChanged()
        RaiseEvent AttributesChanged(Me)
    End Sub

End Class
End Namespace
