' Hosts the remote control panel: a toolbar plus a layout control showing the remote panel layout
' of the document on the active canvas. On load it subscribes to canvas creation and destruction
' and to the active canvas's document changes, and each of these ends up assigning the Document
' property. That setter unhooks the old document's events, hooks the new one's, syncs the three
' preview buttons and the edit button, and passes the document's layout to the layout control.
' Toolbar buttons set the preview mode or append groups, labels and separators to the layout. When
' the handle is destroyed, the panel detaches and may disable the document again.
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' RemoteControlPanel is the host UserControl for the Remote Canvas Panel.
  ''' </summary>
  <System.Runtime.InteropServices.Guid("B45A29B1-4343-4035-989E-044E8580D9CF")>
  Public Class RemoteControlPanel
    Inherits UserControl

    ''' <summary>
    ''' Buttons are disabled here as well as in the Document setter, because assigning Nothing when
    ''' the document is already Nothing does nothing in the setter.
    ''' </summary>
    Private Sub GH_RemotePanel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      'Setup style
      GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
      Me.BackColor = RcpItem.RhinoColour(Rhino.ApplicationSettings.PaintColor.PanelBackground)
      Toolbar.ImageScalingSize = New Drawing.Size(UiAdjust(24), UiAdjust(24))
      Toolbar.BackColor = BackColor

      'Disable all controls, these will be enabled once documents switch in.
      PreviewOffButton.Enabled = False
      PreviewOffButton.Checked = False
      PreviewWireframeButton.Enabled = False
      PreviewWireframeButton.Checked = False
      PreviewShadedButton.Enabled = False
      PreviewShadedButton.Checked = False

      LayoutControl.RcpLayout = Nothing
      EditModeButton.Enabled = False
      LayoutControl.EditMode = False

      'Register events
      AddHandler Instances.CanvasCreated, AddressOf CanvasCreated
      AddHandler Instances.CanvasDestroyed, AddressOf CanvasDestroyed
      If Instances.ActiveCanvas Is Nothing Then
        Document = Nothing
      Else
        Document = Instances.ActiveCanvas.Document
        AddHandler Instances.ActiveCanvas.DocumentChanged, AddressOf CanvasDocumentChanged
      End If

      'Enable preview
      If Document IsNot Nothing Then
        ' Opening the panel enables the document and redraws its previews.
        Document.Enabled = True
        Document.RedrawPreviews(False)
      End If
    End Sub
    ''' <summary>
    ''' Stops following the active canvas, then disables the document and redraws previews unless
    ''' preview is forced, the editor is visible or the document runs as a command.
    ''' </summary>
    Private Sub RemoteControlPanel_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.HandleDestroyed
      If Instances.ActiveCanvas IsNot Nothing Then

        RemoveHandler Instances.ActiveCanvas.DocumentChanged, AddressOf CanvasDocumentChanged
      End If
      If Document IsNot Nothing Then
        If (Not Document.ForcePreviewEnabled()) AndAlso (Not Instances.DocumentEditor.Visible) AndAlso (Document.RunningAsCommand() Is Nothing) Then
          Document.Enabled = False
          Document.RedrawPreviews(False)
        End If
        ' Going through the setter detaches the document's event handlers and resets the buttons.
        Document = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Canvas-level handlers are removed at disposal rather than on handle destruction.
    ''' </summary>
    Private Sub RemoteControlPanel_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Disposed
      RemoveHandler Instances.CanvasCreated, AddressOf CanvasCreated
      RemoveHandler Instances.CanvasDestroyed, AddressOf CanvasDestroyed
    End Sub

    Private Sub CanvasCreated(canvas As GH_Canvas)
      AddHandler canvas.DocumentChanged, AddressOf CanvasDocumentChanged
    End Sub
    Private Sub CanvasDestroyed(canvas As GH_Canvas)
      RemoveHandler canvas.DocumentChanged, AddressOf CanvasDocumentChanged
    End Sub
    ''' <summary>
    ''' Every hooked canvas routes its document switch here, so the panel follows whichever canvas
    ''' changed last.
    ''' </summary>
    Private Sub CanvasDocumentChanged(sender As Object, e As GH_CanvasDocumentChangedEventArgs)
      Document = e.NewDocument
    End Sub

    Public Property Document As GH_Document
      Get
        Return _document
      End Get
      Set(value As GH_Document)
        ' Assigning the same document again is ignored, so its events are never hooked twice.
        If _document IsNot value Then
          If (_document IsNot Nothing) Then
            RemoveHandler _document.SettingsChanged, AddressOf DocumentSettingsChanged
            RemoveHandler _document.ObjectsDeleted, AddressOf DocumentObjectsDeleted
            _document = Nothing
          End If

          _document = value

          If (_document Is Nothing) Then
            PreviewOffButton.Enabled = False
            PreviewOffButton.Checked = False
            PreviewWireframeButton.Enabled = False
            PreviewWireframeButton.Checked = False
            PreviewShadedButton.Enabled = False
            PreviewShadedButton.Checked = False

            LayoutControl.RcpLayout = Nothing
          Else
            AddHandler _document.SettingsChanged, AddressOf DocumentSettingsChanged
            AddHandler _document.ObjectsDeleted, AddressOf DocumentObjectsDeleted

            PreviewOffButton.Enabled = True
            PreviewWireframeButton.Enabled = True
            PreviewShadedButton.Enabled = True
            ' Calling the settings handler directly with a Preview event checks only the button
            ' that matches the new document's mode; for example, a document in Wireframe mode
            ' leaves only the wireframe button checked.
            DocumentSettingsChanged(_document, New GH_DocSettingsEventArgs(_document, GH_DocumentSettings.Preview))

            LayoutControl.RcpLayout = _document.RemotePanelLayout
          End If

          If (_document Is Nothing) Then
            EditModeButton.Enabled = False
            ' With no document, edit mode is forced off; with a document, the current edit mode is
            ' kept.
            LayoutControl.EditMode = False
          Else
            EditModeButton.Enabled = True
          End If

          LayoutControl.Invalidate()
        End If
      End Set
    End Property
    Private _document As GH_Document

    Private Sub DocumentObjectsDeleted(sender As Object, e As GH_DocObjectEventArgs)
    End Sub
    ''' <summary>
    ''' Only Preview changes are handled, and each of the three buttons is checked exactly when its
    ''' mode equals the document's PreviewMode.
    ''' </summary>
    Private Sub DocumentSettingsChanged(sender As Object, e As GH_DocSettingsEventArgs)
      Select Case e.Kind
        Case GH_DocumentSettings.Preview
          PreviewOffButton.Checked = e.Document.PreviewMode = GH_PreviewMode.Disabled
          PreviewWireframeButton.Checked = e.Document.PreviewMode = GH_PreviewMode.Wireframe
          PreviewShadedButton.Checked = e.Document.PreviewMode = GH_PreviewMode.Shaded
      End Select
    End Sub

    ''' <summary>
    ''' Each preview button does nothing while no document is attached.
    ''' </summary>
    Private Sub PreviewOffButton_Click(sender As Object, e As EventArgs) Handles PreviewOffButton.Click
      If (_document IsNot Nothing) Then
        _document.PreviewMode = GH_PreviewMode.Disabled
      End If
    End Sub
    Private Sub PreviewWireframeButton_Click(sender As Object, e As EventArgs) Handles PreviewWireframeButton.Click
      If (_document IsNot Nothing) Then
        _document.PreviewMode = GH_PreviewMode.Wireframe
      End If
    End Sub
    Private Sub PreviewShadedButton_Click(sender As Object, e As EventArgs) Handles PreviewShadedButton.Click
      If (_document IsNot Nothing) Then
        _document.PreviewMode = GH_PreviewMode.Shaded
      End If
    End Sub

    ''' <summary>
    ''' Adds a separator to the bottom-most group, first simulating a click on the add-group button
    ''' if the layout is empty.
    ''' </summary>
    Private Sub AddSeparatorButton_Click(sender As Object, e As EventArgs) Handles AddSeparatorButton.Click
      If (_document IsNot Nothing) Then
        'Make sure there's at least one group
        If Document.RemotePanelLayout.Count = 0 Then
          AddGroupButton.PerformClick()
        End If

        'Make sure there really is at least one group
        If Document.RemotePanelLayout.Count <> 0 Then
          Dim grp = LayoutControl.BottomMostGroup
          If grp IsNot Nothing Then
            grp.AddItem(New RcpSeparatorItem)
            grp.Expand()
            ' A target ratio of 1.0 moves the scroll bar to its far end, where the bottom-most
            ' group sits.
            LayoutControl.ScrollBar.TargetRatio = 1.0
            ' Raised after the change so that whatever depends on the layout sees the new item.
            Document.RemotePanelLayout.OnLayoutChanged()
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Same steps as the separator handler, but adds a label with placeholder text the user can
    ''' edit.
    ''' </summary>
    Private Sub AddLabelButton_Click(sender As Object, e As EventArgs) Handles AddLabelButton.Click
      If (_document IsNot Nothing) Then
        'Make sure there's at least one group
        If Document.RemotePanelLayout.Count = 0 Then
          AddGroupButton.PerformClick()
        End If

        'Make sure there really is at least one group
        If Document.RemotePanelLayout.Count <> 0 Then
          Dim grp = LayoutControl.BottomMostGroup
          If grp IsNot Nothing Then
            grp.AddItem(New RcpLabelItem("custom label"))
            grp.Expand()
            LayoutControl.ScrollBar.TargetRatio = 1.0
            Document.RemotePanelLayout.OnLayoutChanged()
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Appends an expanded "New Group" with the control-dark colour; the label and separator
    ''' handlers rely on it when the layout has no groups.
    ''' </summary>
    Private Sub AddGroupButton_Click(sender As Object, e As EventArgs) Handles AddGroupButton.Click
      If (_document IsNot Nothing) Then
        Dim grp As RcpGroup = New RcpGroup
        grp.Colour = SystemColors.ControlDark
        grp.Name = "New Group"
        grp.Expand()
        grp.Bounds = New Rectangle(0, 10000, 100, 100)

        ' The group is added to the document's own layout, so it belongs to that document rather
        ' than to the panel.
        Document.RemotePanelLayout.Add(grp)
        Document.RemotePanelLayout.OnLayoutChanged()
      End If
    End Sub
    Private Sub EditModeButton_Click(sender As Object, e As EventArgs) Handles EditModeButton.Click
      ' Toggles edit mode, and the visibility of the add buttons follows through EditModeChanged
      ' below.
      LayoutControl.EditMode = Not LayoutControl.EditMode
    End Sub
    ''' <summary>
    ''' Keeps the edit button's check and the three add buttons' visibility in step with edit mode,
    ''' so adding is offered only while editing.
    ''' </summary>
    Private Sub GroupList_EditModeChanged(sender As Object, e As EventArgs) Handles LayoutControl.EditModeChanged
      EditModeButton.Checked = LayoutControl.EditMode
      AddGroupButton.Visible = LayoutControl.EditMode
      AddLabelButton.Visible = LayoutControl.EditMode
      AddSeparatorButton.Visible = LayoutControl.EditMode
    End Sub
  End Class
End Namespace
