' Canvas attributes for the boolean toggle. The capsule has the nickname on the left, a
' fixed-width black True/False button on the right and an output grip. Layout builds both
' rectangles from the pivot and the nickname width. The tooltip and mouse handlers hit-test
' against the button rectangle. A left double-click on the button at zoom 0.5 or above records
' undo, flips the owner's value and expires the solution. The matching mouse-down is returned as
' Handled so the base handler does not receive it.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Special
    ''' <summary>
    ''' Renders a big "True/False" button that allows users to quickly toggle
    ''' a BooleanToggle on or off.
    ''' </summary>
    Public Class GH_BooleanToggleAttributes
        Inherits GH_Attributes(Of GH_BooleanToggle)

#Region "Fields"

        ''' <summary>
        ''' Name and button areas in canvas coordinates, each 2 units inside its layout cell; they
        ''' are set by Layout.
        ''' </summary>
        Dim m_name As RectangleF
        Dim m_button As RectangleF

#End Region

#Region "Constructors"

        Public Sub New(owner As GH_BooleanToggle)
            MyBase.New(owner)
            ' Layout runs at construction so the rectangles exist before the first render or
            ' hit-test.
            Me.PerformLayout()
        End Sub

#End Region

#Region "Layout Methods"

        Protected Overrides Sub Layout()
            ' The pivot is rounded to whole coordinates through GH_Convert.ToPoint, so every
            ' derived rectangle starts on integer positions.
            Pivot = GH_Convert.ToPoint(Pivot)

            Dim min_name_wid As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted)
            Dim min_btn_wid As Integer = 50
            ' Example: a nickname measuring 34 wide gives a 50-wide name cell; with the fixed
            ' 50-wide button cell, Bounds is 100x22 from the pivot.
            min_name_wid += 16

            Dim rec0 As New RectangleF(Pivot.X, Pivot.Y, min_name_wid, 22)
            m_name = rec0
            Dim rec1 As New RectangleF(rec0.Right, rec0.Top, min_btn_wid, rec0.Height)
            m_button = rec1
            Bounds = RectangleF.Union(rec0, rec1)

            ' The shrinking happens after the union, so Bounds keeps the full cells while the
            ' drawn and hit-tested areas lose 2 per side; a 50x22 button cell becomes 46x18.
            m_name.Inflate(-2, -2)
            m_button.Inflate(-2, -2)

        End Sub

#End Region

#Region "Rendering Methods"

        Public Overrides ReadOnly Property HasInputGrip As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property TooltipEnabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
            ' The custom tooltip appears only over the button; everywhere else the base tooltip
            ' applies.
            If m_button.Contains(point) Then
                e.Icon = Owner.Icon_24x24
                e.Title = "Boolean Toggle"
                e.Text = "Double click here to toggle the Boolean state"
            Else
                MyBase.SetupTooltip(point, e)
            End If
        End Sub

        Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

            ' The mouse-down is claimed only under the same conditions as the double-click, so a
            ' zoomed-out click behaves as it does on other objects.
            If e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation) Then
                Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseDown(sender, e)

        End Function

        Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

            If e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation) Then
                ' Undo is recorded before the change so that undoing restores the previous value.
                Owner.RecordUndoEvent("Toggle")
                Owner.Value = Not Owner.Value
                Owner.ExpireSolution(True)
                Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseDoubleClick(sender, e)

        End Function

        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)

            Select Case channel

                Case GH_CanvasChannel.Objects
                    Dim vp As GH_Viewport = canvas.Viewport
                    ' Drawing happens only in the Objects channel, and only when the viewport
                    ' reports Bounds visible with a margin of 10.
                    If vp.IsVisible(Bounds, 10) Then

                        Dim capat_standard = GH_Palette.Normal
                        ' col supplies the text colour that matches the selection and lock state,
                        ' used for the nickname.
                        Dim col = GH_CapsuleRenderEngine.GetImpliedStyle(capat_standard, Selected, Owner.Locked, True)

                        Dim capsule = GH_Capsule.CreateCapsule(Bounds, capat_standard)
                        capsule.Font = GH_FontServer.StandardAdjusted
                        capsule.AddOutputGrip(OutputGrip.Y)
                        capsule.Render(graphics, Selected, Owner.Locked, True)
                        capsule.Dispose()

                        ' ZoomFadeLow is the alpha of the nickname text; at 0, or with an empty
                        ' nickname, no name is drawn.
                        Dim Zoom As Integer = GH_Canvas.ZoomFadeLow
                        If (Zoom > 0 AndAlso Owner.NickName.Length > 0) Then
                            ' Draw nickname
                            Dim txt = New SolidBrush(Color.FromArgb(Zoom, col.Text))
                            graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, txt, m_name, GH_TextRenderingConstants.CenterCenter)
                            txt.Dispose()
                        End If

                        Dim black = GH_Palette.Black
                        Dim capsule1 As GH_Capsule = GH_Capsule.CreateCapsule(m_button, black, 1, 0)
                        capsule1.TextOrientation = GH_Orientation.horizontal_center
                        capsule1.Font = GH_FontServer.ConsoleAdjusted
                        ' The label shows the current value; the button is drawn unselected, so
                        ' selection does not change its look.
                        capsule1.Text = If(Owner.Value, "True", "False")
                        capsule1.Render(graphics, False, Owner.Locked, False)
                        capsule1.Dispose()
                    End If
            End Select

        End Sub

#End Region

    End Class

End Namespace
