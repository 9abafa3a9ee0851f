' Represents one object proxy as a fixed-size icon button on a ribbon panel. A left press records
' the press point and claims the mouse through the event args. Moving more than 10 pixels with the
' button held starts a drag-and-drop that carries the proxy Guid as text, and a left click instead
' arms the active canvas with a dump interaction for that Guid. A double-click opens an HTML help
' popup for a fresh instance, and a right-click shows a menu with info and, for user objects,
' deletion. The object three Owner steps up hosts the tooltips, menus, focus drawing and
' drag-and-drop.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text

Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.GUI.RibbonControl
  Public NotInheritable Class GH_RibbonItem
    Inherits GH_RibbonControlLayout
    Implements IGH_RibbonInteractiveObject
    Implements IComparable(Of GH_RibbonItem)

#Region "Members"
    Private m_owner As GH_RibbonPanel
    Private m_item As GH_ObjectProxy
    ''' <summary>
    ''' Origin of the last left press. MouseMove measures drag distance from it, and it is reset to
    ''' Point.Empty after a drag.
    ''' </summary>
    Private m_dragpoint As Drawing.Point
#End Region
#Region "Properties"
    Public Property Owner() As GH_RibbonPanel
      Get
        Return m_owner
      End Get
      Set(ByVal value As GH_RibbonPanel)
        m_owner = value
      End Set
    End Property
    Public Property Proxy() As GH_ObjectProxy
      Get
        Return m_item
      End Get
      Set(ByVal value As GH_ObjectProxy)
        m_item = value
      End Set
    End Property
#End Region
#Region "Layout"
    Public Overrides Sub PerformLayout()
      ' Sets only the size; the position is left to the caller. The 28x28 size includes the
      ' margin, so any margin shrinks the drawn icon.
      Region.Width = 28
      Region.Height = 28
    End Sub
#End Region
#Region "Mouse Interaction"
    Public Function DisplayTooltip(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As Boolean Implements IGH_RibbonInteractiveObject.DisplayTooltip
      'Only allow interaction when we are visible
      If (Not Me.Visible) Then Return False
      If (Not Me.Contains(e.Location)) Then Return False
      If (Me.m_item Is Nothing) Then Return False

      ' A tooltip is shown only for a visible item with a proxy and the pointer inside
      ' ContentRegion. It uses the proxy's name, description and icon.
      GH_Tooltip.AssignTooltipFields(m_item.Desc.Name, m_item.Desc.Description, Nothing, m_item.Icon, Nothing)
      GH_Tooltip.Show(Me.Owner.Owner.Owner)
      Return True
    End Function

    Public Function MouseClick(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseClick
      'Only allow interaction when we are visible
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If (Not Me.Contains(e.Location)) Then Return GH_RibbonMouseEvent.Ignored

      'Only allow interaction with primary buttons
      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        Dim canvas As GH_Canvas = GH_InstanceServer.ActiveCanvas
        If (canvas Is Nothing) Then Return GH_RibbonMouseEvent.Ignored

        If (Me.m_item IsNot Nothing) Then
          ' A click does not place anything by itself. It sets a dump interaction for the proxy
          ' Guid as the canvas's active interaction, focuses the canvas and attaches the
          ' "GH_AddObject" cursor to the host.
          Dim dump_it As New GH_DumpInteraction(canvas, m_item.Guid)
          canvas.ActiveInteraction = dump_it
          canvas.Select()
          GH_InstanceServer.CursorServer.AttachCursor(Me.Owner.Owner.Owner, "GH_AddObject")
          Return GH_RibbonMouseEvent.Handled
        Else
          Return GH_RibbonMouseEvent.Ignored
        End If
      Else
        Return GH_RibbonMouseEvent.Ignored
      End If
    End Function

    Public Function MouseDoubleClick(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDoubleClick
      'Only allow interaction when we are visible
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If (Not Me.Contains(e.Location)) Then Return GH_RibbonMouseEvent.Ignored

      If (Me.m_item Is Nothing) Then Return GH_RibbonMouseEvent.Ignored
      ' An instance is created only to feed the help popup. Any IGH_DocumentObject that is not a
      ' GH_DocumentObject is ignored.
      Dim obj_raw As Kernel.IGH_DocumentObject = Me.m_item.CreateNewInstance
      If (obj_raw Is Nothing) Then Return GH_RibbonMouseEvent.Ignored
      If (Not TypeOf (obj_raw) Is Kernel.GH_DocumentObject) Then Return GH_RibbonMouseEvent.Ignored

      Dim obj As GH_DocumentObject = DirectCast(obj_raw, GH_DocumentObject)

      Dim HelpPopup As New GH_HtmlHelpPopup
      HelpPopup.LoadObject(obj)
      HelpPopup.SetLocation(System.Windows.Forms.Cursor.Position)
      HelpPopup.Show(sender.FindForm)

      Dim canvas As GH_Canvas = GH_InstanceServer.ActiveCanvas
      If (canvas IsNot Nothing) Then
        ' Clears any pending canvas interaction, such as the dump interaction that MouseClick
        ' sets.
        canvas.ActiveInteraction = Nothing
      End If

      Return GH_RibbonMouseEvent.Handled
    End Function

    Public Function MouseDown(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDown
      'Only allow interaction when we are visible
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If (Not Me.Contains(e.Location)) Then Return GH_RibbonMouseEvent.Ignored

      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        ' Claiming the args routes the later MouseMove and MouseUp events to this item, which both
        ' check ActiveObject.
        m_dragpoint = e.Location
        e.NewActiveObject(Me)

        Return GH_RibbonMouseEvent.Handled
      ElseIf (e.Button = Windows.Forms.MouseButtons.Right) Then
        If (Me.m_item Is Nothing) Then Return GH_RibbonMouseEvent.Ignored
        Dim menu As New Windows.Forms.ToolStripDropDownMenu
        Kernel.GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Component info", New EventHandler(AddressOf Menu_ComponentInfoClicked), My.Resources.Res_SignalIcons.Info_16x16, Nothing, True, False)

        ' The delete entry is offered only for user objects, whose Location is the file that the
        ' delete handler removes.
        If (Me.m_item.Kind = GH_ObjectType.UserObject) Then
          Kernel.GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Delete User Object", New EventHandler(AddressOf Menu_DeleteUserObjectClicked), My.Resources.Res_GUI.Close_Toolbar_Active_20x20, Nothing, True, False)
        End If

        menu.Show(Me.Owner.Owner.Owner, e.Location)
        Return GH_RibbonMouseEvent.Ignored
      End If

      Return GH_RibbonMouseEvent.Ignored
    End Function

    Public Function MouseMove(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseMove
      'Only allow interaction when we are visible
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored

      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        ' Moves count only while this item holds the claim. There is no bounds check here, so a
        ' drag keeps working after the pointer leaves the item.
        If (Not Object.ReferenceEquals(e.ActiveObject, Me)) Then Return GH_RibbonMouseEvent.Ignored

        ' The squared distance is compared with 10^2, so no square root is needed. Moving from
        ' (5,5) to (11,13) gives 36+64=100, which is not greater, so no drag starts; one more
        ' pixel of movement starts it.
        Dim distance_sq As Double = (e.X - m_dragpoint.X) ^ 2 + (e.Y - m_dragpoint.Y) ^ 2
        If (distance_sq > (10 ^ 2)) Then
          Dim canvas As GH_Canvas = GH_InstanceServer.ActiveCanvas
          If (canvas Is Nothing) Then
            e.ReleaseActiveObject()
            Return GH_RibbonMouseEvent.Handled
          End If


          canvas.ActiveInteraction = Nothing
          ' The drag data is the Guid formatted as a string, with the Copy effect. The press point
          ' is reset and the claim released once DoDragDrop returns.
          Me.Owner.Owner.Owner.DoDragDrop(String.Format("{0}", m_item.Guid), DragDropEffects.Copy)
          m_dragpoint = Drawing.Point.Empty
          e.ReleaseActiveObject()
          Return GH_RibbonMouseEvent.Handled
        End If

        ' Below the threshold the event is still Handled, so the item keeps its claim.
        Return GH_RibbonMouseEvent.Handled
      Else
        Return GH_RibbonMouseEvent.Ignored
      End If
    End Function

    Public Function MouseUp(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseUp
      ' There is no visibility or bounds check here, so a release anywhere frees this item's
      ' claim.
      If (Not Object.ReferenceEquals(e.ActiveObject, Me)) Then Return GH_RibbonMouseEvent.Ignored

      e.ReleaseActiveObject()
      Return GH_RibbonMouseEvent.Handled
    End Function

    Private Sub Menu_ComponentInfoClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim msg As New System.Text.StringBuilder
      msg.AppendLine(String.Format("Name: {0}", Me.m_item.Desc.Name))
      msg.AppendLine(String.Format("Description: {0}", Me.m_item.Desc.Description))
      ' Doubled braces emit literal braces around the Guid.
      msg.AppendLine(String.Format("Guid: {{{0}}}", Me.m_item.Guid.ToString))
      msg.AppendLine(String.Format("Location: {0}", Me.m_item.Location))
      MessageBox.Show(msg.ToString, String.Format("{0} information", Me.m_item.Desc.Name), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    Private Sub Menu_DeleteUserObjectClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The warning is shown unless "UserObjectDeleteWarning" is False. Any answer other than Yes
      ' cancels, and the checkbox turns future warnings off.
      If (GH_InstanceServer.Settings.GetValue("UserObjectDeleteWarning", True) = True) Then
        Dim diag As New GH_UserObjectDeleteConfirmationDialog
        diag.SetMessage(m_item.Desc.Name)
        GH_WindowsFormUtil.CenterFormOnEditor(diag, True)
        If (diag.ShowDialog <> DialogResult.Yes) Then
          Return
        End If

        If (diag.chkDisable.Checked) Then GH_InstanceServer.Settings.SetValue("UserObjectDeleteWarning", False)
      End If

      ' The cached object is removed first, then the file is sent to the recycle bin, then the
      ' ribbon is repopulated so the item disappears.
      GH_InstanceServer.ComponentServer.RemoveCachedObject(m_item.Guid)
      Try
        FileIO.FileSystem.DeleteFile(m_item.Location, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
      Catch ex As Exception

      End Try

      GH_InstanceServer.DocumentEditor.PopulateRibbon()
    End Sub
#End Region
#Region "Rendering"
    Public Sub RenderItem(ByVal g As Graphics)
      If (Not Me.Visible) Then Return
      If (Me.m_item Is Nothing) Then Return

      ' The focus rectangle is drawn before the icon, so the icon sits on top of it.
      Dim focus As Boolean = Me.Owner.Owner.Owner.AmIFocused(Me)
      If focus Then Me.Owner.Owner.Owner.RenderFocusRectangle(g)

      Dim reg As Rectangle = Me.ContentRegion()
      ' A missing icon falls back to a generic unknown-object image. Either image is stretched to
      ' ContentRegion.
      If (m_item.Icon Is Nothing) Then
        g.DrawImage(My.Resources.Res_ObjectIcons.Obj_Unknown_24x24, reg)
      Else
        g.DrawImage(m_item.Icon, reg)
      End If
    End Sub
#End Region
#Region "Comparison"
    Public Function CompareTo(ByVal other As GH_RibbonItem) As Integer Implements IComparable(Of GH_RibbonItem).CompareTo
      ' Ordering defers to the proxies' comparison, so both items need a proxy.
      Return Me.m_item.CompareTo(other.m_item)
    End Function

#End Region
  End Class
End Namespace
