' A single 28-pixel ribbon button that stands for one object proxy. It draws the proxy's icon,
' shows its name and description as a tooltip, and turns mouse input into canvas actions. A left
' click gives the active canvas an EH_DumpInteraction for the proxy's Guid, and a double click
' opens a help popup for a freshly created instance. Pressing and then dragging more than 10
' pixels starts an OLE drag that carries the Guid as text. MouseDown, MouseMove and MouseUp
' cooperate through the shared event args: MouseDown claims the item as the active object,
' MouseMove reacts only while the item stays active, and MouseUp or a started drag releases it.
Namespace Grasshopper.GUI.RibbonControl
#Region "Ribbon Objects"
    Public NotInheritable Class EH_RibbonItem
        Inherits EH_RibbonControlLayout
        Implements IEH_RibbonInteractiveObject
        Implements IComparable(Of EH_RibbonItem)

        Protected m_owner As EH_RibbonPanel
        Protected m_item As Kernel.EH_ObjectProxy
        ''' <summary>
        ''' Location of the left-button press, in the same coordinates as e.Location; MouseMove
        ''' measures the drag distance from here.
        ''' </summary>
        Protected m_dragpoint As Point

#Region "Standard Properties"
        Public Property Owner() As EH_RibbonPanel
            Get
                Return m_owner
            End Get
            Set(ByVal value As EH_RibbonPanel)
                m_owner = value
            End Set
        End Property

        Public Property Proxy() As Kernel.EH_ObjectProxy
            Get
                Return m_item
            End Get
            Set(ByVal value As Kernel.EH_ObjectProxy)
                m_item = value
            End Set
        End Property
#End Region

#Region "PerformLayout"

        ''' <summary>
        ''' Always 28 by 28 pixels, whatever the proxy or its icon.
        ''' </summary>
        Public Overrides Sub PerformLayout()
            Me.Region.Width = 28
            Me.Region.Height = 28
        End Sub
#End Region

#Region "Tooltip"

        Public Function DisplayTooltip(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As Boolean Implements IEH_RibbonInteractiveObject.DisplayTooltip
            If Not Me.Visible Then Return False
            If Not Me.Contains(e.Location) Then Return False

            ' The tooltip is bound to the control three owner levels up, the same object used here
            ' for drag-drop, cursors, focus and fonts.
            EH_Tooltip.SetToolTipData(Owner.Owner.Owner, m_item.Name, m_item.Description, Nothing, m_item.Icon, Nothing)

            Return True
        End Function

#End Region

#Region "MouseClick"

        Public Function MouseClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseClick
            If Not Me.Visible Then Return EH_RibbonMouseEvent.Ignored
            If Not Me.Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

            If e.Button = MouseButtons.Left Then
                Dim canvas As Canvas.EH_Canvas = Plugin.EH_InstanceServer.ActiveCanvas
                If canvas Is Nothing Then Return EH_RibbonMouseEvent.Ignored

                ' Hands the proxy's Guid to a new EH_DumpInteraction on the active canvas and then
                ' moves focus to the canvas.
                Dim interact As New Canvas.Interaction.EH_DumpInteraction(canvas, m_item.Guid)
                canvas.ActiveInteraction = interact
                canvas.Select()

                ' The "EH_AddObject" cursor is attached to the host control, not to the canvas.
                Plugin.EH_InstanceServer.CursorServer.AttachCursor(Owner.Owner.Owner, "EH_AddObject")

                Return EH_RibbonMouseEvent.Handled
            End If

            Return EH_RibbonMouseEvent.Ignored
        End Function

        Public Function MouseDoubleClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseDoubleClick
            If Not Me.Visible Then Return EH_RibbonMouseEvent.Ignored
            If Not Me.Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

            ' The instance is created only to feed the help popup; a proxy whose instance is
            ' Nothing or is not an EH_DefinitionObject gets no popup, and the event is ignored.
            Dim new_o As Kernel.IEH_DefinitionObject = m_item.CreateNewInstance()
            If new_o Is Nothing Then Return EH_RibbonMouseEvent.Ignored

            If Not TypeOf new_o Is Kernel.EH_DefinitionObject Then Return EH_RibbonMouseEvent.Ignored
            Dim d_o As Kernel.EH_DefinitionObject = CType(new_o, Kernel.EH_DefinitionObject)

            Dim popup As New GUI.HTML.EH_HtmlHelpPopup()
            popup.LoadObject(d_o)

            popup.SetLocation(Cursor.Position)
            popup.Show(sender.FindForm())

            Dim canvas As Canvas.EH_Canvas = Plugin.EH_InstanceServer.ActiveCanvas
            ' Clears whatever interaction the canvas holds, including one that a preceding
            ' MouseClick on this item may have set.
            If canvas IsNot Nothing Then canvas.ActiveInteraction = Nothing

            Return EH_RibbonMouseEvent.Handled
        End Function

#End Region

#Region "Mouse Move"

        Public Function MouseDown(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseDown
            If Not Visible Then Return EH_RibbonMouseEvent.Ignored
            If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

            If e.Button = MouseButtons.Left Then
                ' Claiming the active object is what lets MouseMove and MouseUp recognise this
                ' item on later events, even after the pointer has left its bounds.
                m_dragpoint = e.Location
                e.NewActiveObject(Me)
                Return EH_RibbonMouseEvent.Handled
            End If

            Return EH_RibbonMouseEvent.Ignored
        End Function

        Public Function MouseMove(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseMove
            If Not Me.Visible Then Return EH_RibbonMouseEvent.Ignored

            If e.Button = MouseButtons.Left Then
                If e.ActiveObject IsNot Me Then Return EH_RibbonMouseEvent.Ignored

                ' This is a squared distance, so the threshold of 100 means 10 pixels: a move from
                ' (0,0) to (6,8) gives 36+64 = 100 and does not start a drag yet, while (6,9)
                ' gives 117 and does.
                Dim delta As Double = Math.Pow(CDbl(e.X - m_dragpoint.X), 2) + Math.Pow(CDbl(e.Y - m_dragpoint.Y), 2)
                If delta > 100 Then
                    Dim canvas As Canvas.EH_Canvas = Plugin.EH_InstanceServer.ActiveCanvas
                    ' Without a canvas the press is released and no drag starts.
                    If canvas Is Nothing Then
                        e.ReleaseActiveObject()
                        Return EH_RibbonMouseEvent.Handled
                    End If

                    canvas.ActiveInteraction = Nothing
                    ' DoDragDrop blocks until the drop ends; afterwards the drag point is reset
                    ' and the active object released, so the next press starts fresh.
                    Owner.Owner.Owner.DoDragDrop(String.Format("{0}", m_item.Guid), DragDropEffects.Copy)

                    m_dragpoint = Point.Empty
                    e.ReleaseActiveObject()
                    Return EH_RibbonMouseEvent.Handled
                Else
                    ' Below the threshold the move is still reported Handled and the item stays
                    ' active.
                    Return EH_RibbonMouseEvent.Handled
                End If
            End If

            Return EH_RibbonMouseEvent.Ignored
        End Function

        Public Function MouseUp(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseUp
            ' There is no Visible or Contains test here, so the item that took the press releases
            ' it wherever the button comes up.
            If e.ActiveObject IsNot Me Then Return EH_RibbonMouseEvent.Ignored

            e.ReleaseActiveObject()
            Return EH_RibbonMouseEvent.Handled
        End Function

#End Region

#Region "Render Item"

        Public Sub RenderItem(ByVal g As System.Drawing.Graphics)
            If Not Me.Visible Then Return
            If m_item Is Nothing Then Return

            ' The focus rectangle is queried from and drawn by the host control before the icon,
            ' so the icon paints over it.
            Dim focusset As Boolean = Owner.Owner.Owner.AmIFocused(Me)
            If focusset Then Owner.Owner.Owner.RenderFocusRectangle(g)

            Dim cont_reg As Rectangle = ContentRegion
            If m_item.Icon Is Nothing Then
                ' A proxy without an icon gets the default white 24x24 image with a centred
                ' question mark.
                g.DrawImage(My.Resources.Default_24x24_WhiteIcon, cont_reg)
                g.DrawString("?", Owner.Owner.Owner.Font, Brushes.Black, cont_reg, EH_RibbonPainter.Format_Center)
            Else
                g.DrawImage(m_item.Icon, cont_reg)
            End If
        End Sub
#End Region

#Region "Compare Items"
        Public Function CompareTo(ByVal other As EH_RibbonItem) As Integer Implements System.IComparable(Of EH_RibbonItem).CompareTo
            ' Items with an empty or null name compare equal to each other and sort before named items.
            If String.IsNullOrEmpty(m_item.Name) Then Return If(String.IsNullOrEmpty(other.m_item.Name), 0, -1)
            If String.IsNullOrEmpty(other.m_item.Name) Then Return 1
            ' Named items are ordered by String.CompareTo, which is a culture-sensitive
            ' comparison.
            Return m_item.Name.CompareTo(other.m_item.Name)
        End Function
#End Region

    End Class

#End Region

End Namespace
