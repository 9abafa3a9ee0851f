' Supports a ribbon of object icons and the layout model behind it. GH_RibbonMouseEventArgs
' carries a mouse event plus a captured "active object", which lets one GH_RibbonItem keep the
' mouse from MouseDown through MouseMove to MouseUp. A GH_RibbonItem shows one object proxy as an
' icon. A left click arms the active canvas to place that object, dragging more than 10 pixels
' starts a drag-and-drop, a double click opens help, and a right click opens a context menu.
' GH_LayoutTab, GH_LayoutPanel and GH_LayoutItem form a tab, panel, item tree that deep-copies,
' sorts by name and serializes through GH_IO chunks.
#Region "Namespaces"

Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML

#End Region

Namespace Grasshopper.GUI.Ribbon
  ''' <summary>
  ''' Copies the button, clicks, coordinates and wheel delta of a WinForms mouse event and adds
  ''' capture state: which interactive object owns the current mouse sequence, and whether that
  ''' object was just released.
  ''' </summary>
  Public Class GH_RibbonMouseEventArgs
    Inherits MouseEventArgs

#Region "Members"
    ''' <summary>
    ''' Object that claimed the mouse; Nothing means no object holds capture.
    ''' </summary>
    Protected m_activeobject As IGH_RibbonInteractiveObject
    ''' <summary>
    ''' True only after a ReleaseActiveObject call cleared the object; Reset and NewActiveObject set
    ''' it back to False.
    ''' </summary>
    Protected m_release As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New(ByVal e As MouseEventArgs)
      MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
    End Sub
    Public Sub New(ByVal e As MouseEventArgs, ByVal nActiveObject As IGH_RibbonInteractiveObject)
      Me.New(e)
      m_activeobject = nActiveObject
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Clears capture without raising the release flag, so a reset can be told apart from an
    ''' explicit release.
    ''' </summary>
    Public Sub Reset()
      m_activeobject = Nothing
      m_release = False
    End Sub
    Public ReadOnly Property ActiveObject() As IGH_RibbonInteractiveObject
      Get
        Return m_activeobject
      End Get
    End Property
    Public ReadOnly Property IsActiveObject() As Boolean
      Get
        Return m_activeobject IsNot Nothing
      End Get
    End Property
    Public ReadOnly Property Release() As Boolean
      Get
        Return m_release
      End Get
    End Property
    ''' <summary>
    ''' Claims capture for nObject, replacing any previous owner, and clears the release flag.
    ''' </summary>
    Public Sub NewActiveObject(ByVal nObject As IGH_RibbonInteractiveObject)
      m_activeobject = nObject
      m_release = False
    End Sub
    Public Sub ReleaseActiveObject()
      m_activeobject = Nothing
      m_release = True
    End Sub
    ''' <summary>
    ''' Releases only when owner_filter is the current owner. For example, if item A holds capture
    ''' and item B calls this, nothing changes.
    ''' </summary>
    Public Sub ReleaseActiveObject(ByVal owner_filter As IGH_RibbonInteractiveObject)
      If (owner_filter Is m_activeobject) Then
        m_activeobject = Nothing
        m_release = True
      End If
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' One icon button for an object proxy inside a ribbon panel, 28 by 28 pixels before UI scaling.
  ''' </summary>
  Public NotInheritable Class GH_RibbonItem : Inherits GH_RibbonContentBase : Implements IGH_RibbonInteractiveObject, IComparable(Of GH_RibbonItem)

#Region "Members"
    ''' <summary>
    ''' The code reaches the host control through Owner.Owner.Owner for focus, menus, drag-drop,
    ''' cursors and repopulating, so this must be set before those interactions run.
    ''' </summary>
    Private m_owner As GH_RibbonPanel = Nothing
    Private m_item As IGH_ObjectProxy
    ''' <summary>
    ''' Location of the last left mouse down, used as the origin for the drag threshold in
    ''' MouseMove; reset to Empty after a drag.
    ''' </summary>
    Private m_dragPoint As Point = Drawing.Point.Empty
#End Region

#Region "Constructors"
    Public Sub New(ByVal item_proxy As IGH_ObjectProxy)
      m_item = item_proxy
      Region = New Rectangle(0, 0, Global_Proc.UiAdjust(28), Global_Proc.UiAdjust(28))
      Padding = New Padding(0)
      Margin = New Padding(Global_Proc.UiAdjust(2))
    End Sub
#End Region

#Region "Methods"
    Public Property Owner() As GH_RibbonPanel
      Get
        Return Me.m_owner
      End Get
      Set(ByVal value As GH_RibbonPanel)
        Me.m_owner = value
      End Set
    End Property
    Public Property Proxy() As IGH_ObjectProxy
      Get
        Return m_item
      End Get
      Set(ByVal value As IGH_ObjectProxy)
        m_item = value
      End Set
    End Property
    ''' <summary>
    ''' Only reapplies the scaled size; the position in Region is left unchanged.
    ''' </summary>
    Public Overrides Sub PerformLayout()
      Region.Width = Global_Proc.UiAdjust(28)
      Region.Height = Global_Proc.UiAdjust(28)
    End Sub

#Region "User interaction"
    ''' <summary>
    ''' Fills the tooltip only when the item is visible, the point lies inside it and a proxy is
    ''' present.
    ''' </summary>
    Public Sub DisplayTooltip(ByVal e As GH_TooltipDisplayEventArgs) Implements IGH_RibbonInteractiveObject.DisplayTooltip
      If Not Visible Then Return
      If Not Contains(e.Point) Then Return
      If m_item Is Nothing Then Return
      e.Title = m_item.Desc.Name
      e.Text = m_item.Desc.Description
      e.Icon = m_item.Icon
      e.Region = Region
    End Sub
    Public Function MouseClick(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseClick
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored
      If m_item Is Nothing Then Return GH_RibbonMouseEvent.Ignored
      If Not e.Button = MouseButtons.Left Then Return GH_RibbonMouseEvent.Ignored

      Dim canvas As GH_Canvas = Instances.ActiveCanvas
      If canvas Is Nothing Then Return GH_RibbonMouseEvent.Ignored

      ' A new interaction is created when none is active or the active one is not aggregating.
      ' Exactly Shift held (not Shift with other modifiers) starts an empty interaction and
      ' appends this proxy; otherwise the interaction is built from the proxy Guid alone. An
      ' interaction that reports IsAggregating just gets the proxy appended, whatever keys are
      ' held.
      Dim di As GH_DumpInteraction = TryCast(canvas.ActiveInteraction, GH_DumpInteraction)
      If di Is Nothing Then
        If Control.ModifierKeys = Keys.Shift Then
          di = New GH_DumpInteraction(canvas)
          di.AppendProxy(Me.m_item)
          canvas.ActiveInteraction = di
        Else
          di = New GH_DumpInteraction(canvas, Me.m_item.Guid)
          canvas.ActiveInteraction = di
        End If
      Else
        If di.IsAggregating Then
          di.AppendProxy(Me.m_item)
        Else
          If Control.ModifierKeys = Keys.Shift Then
            di = New GH_DumpInteraction(canvas)
            di.AppendProxy(Me.m_item)
            canvas.ActiveInteraction = di
          Else
            di = New GH_DumpInteraction(canvas, Me.m_item.Guid)
            canvas.ActiveInteraction = di
          End If
        End If

      End If

      ' Focus moves to the canvas, and the host control shows the "GH_AddObject" cursor while the
      ' placement interaction is armed.
      canvas.Select()
      Instances.CursorServer.AttachCursor(Owner.Owner.Owner, "GH_AddObject")

      Return GH_RibbonMouseEvent.Handled
    End Function
    ''' <summary>
    ''' Creates a fresh instance only to feed the help popup, then clears any active canvas
    ''' interaction, such as one armed by MouseClick.
    ''' </summary>
    Public Function MouseDoubleClick(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDoubleClick
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      Dim obj As IGH_DocumentObject = Me.m_item.CreateInstance()
      If obj Is Nothing Then Return GH_RibbonMouseEvent.Ignored
      ' The popup loads GH_DocumentObject instances only, so any other object type is ignored.
      If Not TypeOf obj Is GH_DocumentObject Then Return GH_RibbonMouseEvent.Ignored

      Dim doc_obj As GH_DocumentObject = DirectCast(obj, GH_DocumentObject)

      Dim help_popup As New GH_HtmlHelpPopup()
      help_popup.LoadObject(doc_obj)
      help_popup.SetLocation(Cursor.Position)
      help_popup.Show(sender.FindForm)

      Dim canvas As GH_Canvas = Instances.ActiveCanvas
      If canvas IsNot Nothing Then canvas.ActiveInteraction = Nothing

      Return GH_RibbonMouseEvent.Handled
    End Function
    ''' <summary>
    ''' Left button: records the drag origin and captures the mouse for MouseMove and MouseUp. Right
    ''' button: builds and shows a context menu but still returns Ignored. Other buttons are
    ''' ignored.
    ''' </summary>
    Public Function MouseDown(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDown
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored
      If e.Button = MouseButtons.Left Then
        Me.m_dragPoint = e.Location
        e.NewActiveObject(Me)
        Return GH_RibbonMouseEvent.Handled
      End If

      If e.Button = MouseButtons.Right Then
        Dim menu As New ToolStripDropDownMenu()
        GH_DocumentObject.Menu_AppendItem(menu, "Component info", AddressOf Menu_ComponentInfoClicked, My.Resources.Res_SignalIcons.Info_16x16)
        Dim alias_menu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Component alias")
        ' The alias box is pre-filled with the alias currently stored for this Guid.
        Dim alias_text As String = Instances.ComponentServer.GetAlias(m_item.Guid)
        GH_DocumentObject.Menu_AppendTextItem(alias_menu.DropDown, alias_text, AddressOf Menu_AliasKeyDown, Nothing, True, 200, True)

        ' The delete entry is offered only for user objects.
        If Me.m_item.Kind = GH_ObjectType.UserObject Then
          GH_DocumentObject.Menu_AppendSeparator(menu)
          GH_DocumentObject.Menu_AppendItem(menu, "Delete User Object", AddressOf Menu_DeleteUserObjectClicked, My.Resources.Res_GUI.Close_Toolbar_Active_20x20)
        End If

        menu.Show(Me.Owner.Owner.Owner, e.Location)
      End If

      Return GH_RibbonMouseEvent.Ignored
    End Function
    ''' <summary>
    ''' Only Enter commits the text. The alias is stored and written out at once; other keys change
    ''' nothing.
    ''' </summary>
    Private Sub Menu_AliasKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Enter
          Instances.ComponentServer.SetAlias(sender.Text, Me.m_item.Guid)
          Instances.ComponentServer.SaveAliases()
      End Select
    End Sub
    Private Sub Menu_ComponentInfoClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim str As New System.Text.StringBuilder()
      str.AppendLine(String.Format("Name: {0}", Me.m_item.Desc.Name))
      str.AppendLine(String.Format("Description: {0}", Me.m_item.Desc.Description))
      ' The doubled braces in the format string wrap the Guid in literal curly brackets.
      str.AppendLine(String.Format("Guid: {{{0}}}", Me.m_item.Guid))
      str.AppendLine(String.Format("Location: {0}", Me.m_item.Location))
      MessageBox.Show(str.ToString(), String.Format("{0} information", Me.m_item.Desc.Name), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' When the "UserObjectDeleteWarning" setting is true, asks for confirmation first. Any answer
    ''' other than Yes aborts. The "disable" checkbox turns the warning off only when the deletion
    ''' is confirmed.
    ''' </summary>
    Private Sub Menu_DeleteUserObjectClicked(ByVal sender As Object, ByVal e As EventArgs)

      If Instances.Settings.GetValue("UserObjectDeleteWarning", True) Then
        Dim dlg As New GH_UserObjectDeleteConfirmationDialog()
        dlg.SetMessage(m_item.Desc.Name)
        GH_WindowsFormUtil.CenterFormOnEditor(dlg, True)
        If Not dlg.ShowDialog(Owner.Owner.Owner.FindForm()) = DialogResult.Yes Then Return
        If dlg.chkDisable.Checked Then Instances.Settings.SetValue("UserObjectDeleteWarning", False)
      End If

      ' The cached object is dropped first. The file then goes to the recycle bin, and any
      ' exception from that is swallowed, so the ribbon is repopulated either way.
      Instances.ComponentServer.RemoveCachedObject(Me.m_item.Guid)
      Try
        Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(Me.m_item.Location, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
      Catch ex As Exception

      End Try
      Me.Owner.Owner.Owner.PopulateRibbon()
    End Sub
    ''' <summary>
    ''' Acts only while the left button is held and only for the item that captured the mouse in
    ''' MouseDown. For example, with a press at (5,5), moving to (12,12) is about 9.9 pixels away,
    ''' so it stays Handled with no drag; moving to (13,13) is about 11.3 pixels, so the drag
    ''' starts.
    ''' </summary>
    Public Function MouseMove(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseMove
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      If e.Button = MouseButtons.Left Then
        If Not e.ActiveObject Is Me Then Return GH_RibbonMouseEvent.Ignored
        If GH_GraphicsUtil.Distance(e.Location, Me.m_dragPoint) > 10 Then

          Dim canvas As GH_Canvas = Instances.ActiveCanvas
          ' Without a canvas there is nowhere to drop, so capture is released and no drag is
          ' started.
          If canvas Is Nothing Then
            e.ReleaseActiveObject()
            Return GH_RibbonMouseEvent.Handled
          End If

          ' Any placement interaction armed by an earlier click is removed before the drag starts.
          canvas.ActiveInteraction = Nothing
          ' The drag data is the proxy Guid as text with a Copy effect. WinForms DoDragDrop blocks
          ' until the drop ends, so the reset and release below run afterwards.
          Me.Owner.Owner.Owner.DoDragDrop(String.Format("{0}", m_item.Guid), DragDropEffects.Copy)
          m_dragPoint = Drawing.Point.Empty
          e.ReleaseActiveObject()
          Return GH_RibbonMouseEvent.Handled

        Else
          Return GH_RibbonMouseEvent.Handled
        End If
      End If

      Return GH_RibbonMouseEvent.Ignored
    End Function
    ''' <summary>
    ''' There is no visibility or bounds check, so the owning item releases capture even when the
    ''' button comes up outside it.
    ''' </summary>
    Public Function MouseUp(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseUp
      If (Not e.ActiveObject Is Me) Then Return GH_RibbonMouseEvent.Ignored
      e.ReleaseActiveObject()
      Return GH_RibbonMouseEvent.Handled
    End Function
#End Region

    ''' <summary>
    ''' Draws the focus rectangle first so the icon and its overlay paint on top of it. A proxy
    ''' without an icon falls back to the unknown-object image.
    ''' </summary>
    Public Sub RenderItem(ByVal g As Drawing.Graphics)
      If Not Visible Then Return
      If m_item Is Nothing Then Return

      If Owner.Owner.Owner.AmIFocused(Me) Then Owner.Owner.Owner.RenderFocusRectangle(g)

      Dim rec As Rectangle = Me.ContentRegion()
      If m_item.Icon Is Nothing Then
        g.DrawImage(My.Resources.Res_ObjectIcons.Obj_Unknown_24x24, rec)
      Else
        g.DrawImage(m_item.Icon, rec)
      End If
      GH_GraphicsUtil.RenderObjectOverlay(g, m_item, rec)
    End Sub
    ''' <summary>
    ''' Item order follows GH_ComponentServer.CompareProxies applied to the two proxies.
    ''' </summary>
    Public Function CompareTo(ByVal other As GH_RibbonItem) As Integer Implements IComparable(Of GH_RibbonItem).CompareTo
      Return GH_ComponentServer.CompareProxies(m_item, other.m_item)
    End Function

#End Region
  End Class

  ''' <summary>
  ''' Named, selectable tab holding an ordered list of panels; it can be deep-copied, serialized and
  ''' sorted by name.
  ''' </summary>
  Public Class GH_LayoutTab : Implements IComparable(Of GH_LayoutTab)

    Implements GH_IO.GH_ISerializable

#Region "Members"
    Private m_name As String
    Private m_selected As Boolean
    Private m_panels As List(Of GH_LayoutPanel) = New List(Of GH_LayoutPanel)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Goes through the Name setter, so the name becomes "unnamed".
    ''' </summary>
    Public Sub New()
      Name = Nothing
    End Sub
    Public Sub New(ByVal name As String)
      Me.Name = name
    End Sub
    ''' <summary>
    ''' Deep copy: each panel, and through it each item, is copied, so editing the copy leaves the
    ''' original untouched.
    ''' </summary>
    Public Sub New(ByVal other As GH_LayoutTab)
      Me.Name = other.Name
      Me.Selected = other.Selected

      For Each panel As GH_LayoutPanel In other.m_panels
        Me.m_panels.Add(New GH_LayoutPanel(panel))
      Next

    End Sub
#End Region

#Region "Methods"
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        ' Null or empty names become "unnamed", so Name never returns an empty value.
        If String.IsNullOrEmpty(value) Then
          m_name = "unnamed"
        Else
          m_name = value
        End If
      End Set
    End Property
    Public Property Selected() As Boolean
      Get
        Return m_selected
      End Get
      Set(ByVal value As Boolean)
        m_selected = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so callers edit the tab's panels directly.
    ''' </summary>
    Public ReadOnly Property Panels() As List(Of GH_LayoutPanel)
      Get
        Return m_panels
      End Get
    End Property

    ''' <summary>
    ''' Moves the named panels to the front in the given order, matching case-insensitively and
    ''' taking the first match per name. Unknown names are skipped, and unlisted panels keep their
    ''' relative order after them. For example, panels [A,B,C,D] with order ("c","a","x") become
    ''' [C,A,B,D].
    ''' </summary>
    Public Sub SortPanels(ByVal ParamArray order() As String)
      If order Is Nothing Then Return
      Dim det_order As List(Of GH_LayoutPanel) = New List(Of GH_LayoutPanel)
      For Each nm As String In order
        For Each pan As GH_LayoutPanel In Me.m_panels
          If pan.Name.Equals(nm, StringComparison.OrdinalIgnoreCase) Then
            det_order.Add(pan)
            Me.m_panels.Remove(pan)
            ' Leaving the inner loop right after Remove keeps the loop from continuing over a list
            ' that has just changed.
            GoTo next_panel
          End If
        Next
next_panel:
      Next

      ' Reversing and then inserting each panel at index 0 leaves them at the front in the
      ' requested order.
      det_order.Reverse()
      For Each pan As GH_LayoutPanel In det_order
        Me.m_panels.Insert(0, pan)
      Next

    End Sub

    ''' <summary>
    ''' Picks the first "Panel n" name (n from 1) that no panel uses, ignoring case. For example,
    ''' with "Panel 1" and "panel 3" present, the result is "Panel 2". The Guid name is used only if
    ''' every n is taken.
    ''' </summary>
    Public Function AddPanel() As GH_LayoutPanel
      Dim panel_name As String = String.Empty
      For i As Integer = 1 To Integer.MaxValue
        panel_name = String.Format("Panel {0}", i)
        Dim clean As Boolean = True
        For Each panel As GH_LayoutPanel In Me.m_panels
          If panel.Name.Equals(panel_name, StringComparison.OrdinalIgnoreCase) Then
            clean = False
            Exit For
          End If
        Next
        If clean Then
          Return AddPanel(panel_name)
        End If
      Next
      Return AddPanel(Guid.NewGuid().ToString())
    End Function
    ''' <summary>
    ''' Returns an existing panel whose name matches case-insensitively instead of adding a
    ''' duplicate.
    ''' </summary>
    Public Function AddPanel(ByVal name As String) As GH_LayoutPanel
      For Each panel As GH_LayoutPanel In Me.m_panels
        If panel.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
          Return panel
        End If
      Next
      Dim rc As GH_LayoutPanel = New GH_LayoutPanel(name)
      Me.m_panels.Add(rc)
      Return rc
    End Function

    ''' <summary>
    ''' Clears the tab's own selection and that of every item in every panel.
    ''' </summary>
    Public Sub Deselect()
      Me.m_selected = False
      For Each panel As GH_LayoutPanel In Me.m_panels
        For Each item As GH_LayoutItem In panel.Items
          item.Selected = False
        Next
      Next
    End Sub

    ''' <summary>
    ''' Stores Name, Selected and PanelCount, then one "Panel" chunk per panel indexed from 0; Read
    ''' expects the same layout.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetString("Name", Name)
      writer.SetBoolean("Selected", Selected)

      writer.SetInt32("PanelCount", Panels.Count)
      For i As Integer = 0 To Panels.Count - 1
        Dim chunk As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("Panel", i)
        Panels(i).Write(chunk)
      Next

      Return True
    End Function
    ''' <summary>
    ''' Replaces all panels. A missing "Panel" chunk is skipped, so the result can hold fewer panels
    ''' than PanelCount. Name passes through the setter, so an empty stored name reads back as
    ''' "unnamed".
    ''' </summary>
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Name = reader.GetString("Name")
      Selected = reader.GetBoolean("Selected")

      Dim panel_count As Integer = reader.GetInt32("PanelCount")
      Panels.Clear()
      For i As Integer = 0 To panel_count - 1
        Dim chunk As GH_IO.Serialization.GH_IReader = reader.FindChunk("Panel", i)
        If chunk IsNot Nothing Then
          Dim panel As GH_LayoutPanel = New GH_LayoutPanel()
          panel.Read(chunk)
          Panels.Add(panel)
        End If
      Next

      Return True
    End Function
    ''' <summary>
    ''' A Nothing argument sorts before this tab; otherwise names are compared with
    ''' GH_Layout.StringSort.
    ''' </summary>
    Public Function CompareTo(ByVal other As GH_LayoutTab) As Integer Implements IComparable(Of GH_LayoutTab).CompareTo
      If other Is Nothing Then Return 1
      Return GH_Layout.StringSort(Me.m_name, other.m_name)
    End Function
#End Region

  End Class

  ''' <summary>
  ''' Named panel holding an ordered list of item references, with the same naming, copying and
  ''' serialization rules as GH_LayoutTab.
  ''' </summary>
  Public Class GH_LayoutPanel : Implements IComparable(Of GH_LayoutPanel)

    Implements GH_IO.GH_ISerializable

#Region "Members"
    Private m_name As String
    Private m_items As List(Of GH_LayoutItem) = New List(Of GH_LayoutItem)
#End Region

#Region "Constructors"
    Public Sub New()
      Name = Nothing
    End Sub
    Public Sub New(ByVal name As String)
      Me.Name = name
    End Sub
    Public Sub New(ByVal other As GH_LayoutPanel)
      Me.Name = other.Name
      For Each item As GH_LayoutItem In other.m_items
        Me.m_items.Add(New GH_LayoutItem(item))
      Next
    End Sub
#End Region

#Region "Methods"
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        If String.IsNullOrEmpty(value) Then
          m_name = "unnamed"
        Else
          m_name = value
        End If
      End Set
    End Property
    Public ReadOnly Property Items() As List(Of GH_LayoutItem)
      Get
        Return m_items
      End Get
    End Property

    ''' <summary>
    ''' Sorts items by the names of the proxies their Guids resolve to on the component server.
    ''' </summary>
    Public Sub Sort()
      Me.m_items.Sort(AddressOf SortDelegate)
    End Sub
    Private Function SortDelegate(ByVal A As GH_LayoutItem, ByVal B As GH_LayoutItem) As Integer
      Dim pA As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(A.Id)
      Dim pB As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(B.Id)

      ' Items whose Guid resolves to no proxy sort before resolved ones, and two unresolved items
      ' count as equal.
      If pA Is Nothing AndAlso pB Is Nothing Then Return 0
      If pB Is Nothing Then Return 1
      If pA Is Nothing Then Return -1

      Return GH_Layout.StringSort(pA.Desc.Name, pB.Desc.Name)
    End Function

    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetString("Name", Name)

      writer.SetInt32("ItemCount", Items.Count)
      For i As Integer = 0 To Items.Count - 1
        Dim chunk As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("Item", i)
        Items(i).Write(chunk)
      Next

      Return True
    End Function
    ''' <summary>
    ''' Replaces all items; "Item" chunks that cannot be found are skipped.
    ''' </summary>
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Name = reader.GetString("Name")

      Items.Clear()
      Dim item_count As Integer = reader.GetInt32("ItemCount")
      For i As Integer = 0 To item_count - 1
        Dim chunk As GH_IO.Serialization.GH_IReader = reader.FindChunk("Item", i)
        If chunk IsNot Nothing Then
          Dim item As GH_LayoutItem = New GH_LayoutItem()
          item.Read(chunk)
          Items.Add(item)
        End If
      Next

      Return True
    End Function
    Public Function CompareTo(ByVal other As GH_LayoutPanel) As Integer Implements IComparable(Of GH_LayoutPanel).CompareTo
      If other Is Nothing Then Return 1
      Return GH_Layout.StringSort(Me.m_name, other.m_name)
    End Function
#End Region

  End Class

  ''' <summary>
  ''' Reference to an object by Guid, plus its selection flag and exposure. A new item has an empty
  ''' Guid and hidden exposure.
  ''' </summary>
  Public Class GH_LayoutItem : Implements GH_IO.GH_ISerializable

#Region "Members"
    Private m_id As Guid = Guid.Empty
    Private m_selected As Boolean
    Private m_exposure As GH_Exposure = GH_Exposure.hidden
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal objectId As Guid, ByVal exposure As GH_Exposure)
      m_id = objectId
      m_exposure = exposure
    End Sub
    Public Sub New(ByVal other As GH_LayoutItem)
      m_id = other.m_id
      m_selected = other.m_selected
      m_exposure = other.m_exposure
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Id can be set only by a constructor or by Read.
    ''' </summary>
    Public ReadOnly Property Id() As Guid
      Get
        Return m_id
      End Get
    End Property
    Public Property Selected() As Boolean
      Get
        Return m_selected
      End Get
      Set(ByVal value As Boolean)
        m_selected = value
      End Set
    End Property
    Public Property Exposure() As GH_Exposure
      Get
        Return m_exposure
      End Get
      Set(ByVal value As GH_Exposure)
        m_exposure = value
      End Set
    End Property
    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetGuid("ID", Id)
      writer.SetBoolean("Selected", Selected)
      ' Exposure is stored as an Int32 and cast back in Read without a range check, so any integer
      ' value round-trips.
      writer.SetInt32("Exposure", CInt(Exposure))
      Return True
    End Function
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      m_id = reader.GetGuid("ID")
      m_selected = reader.GetBoolean("Selected")
      m_exposure = CType(reader.GetInt32("Exposure"), GH_Exposure)
      Return True
    End Function
#End Region

  End Class

End Namespace
