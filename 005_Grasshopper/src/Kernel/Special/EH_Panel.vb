Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Plugin
Imports System.Windows.Forms
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports GH_IO

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Provides an EH_Panel class.
  ''' </summary>
  Partial Public Class EH_Panel
    Inherits EH_Param(Of EH_String)

#Region "Constructor "
    ''' <summary>
    ''' Returns the same fixed Guid on every call, so every panel instance reports one shared
    ''' identity; changing the value makes it a different object type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{59E0B89A-E487-49f8-BAB8-B5BAB16BE14C}")
      End Get
    End Property
#End Region


#Region "Created via factory only"

    ''' <summary>
    ''' Other methods cast Attributes and m_Attributes to EH_PanelAttributes (colour picker, grip
    ''' and scroll regions, minimum size), so the attributes this method creates must stay of that
    ''' type.
    ''' </summary>
    Public Overrides Function CreateStandAloneAttributes() As Boolean
      If Not (Attributes Is Nothing) Then ASSERT(New Guid("{A263D26A-31C4-4df7-9250-52FC83851D88}"), "Attributes already exist")
      m_Attributes = New EH_PanelAttributes(Me)
      Return True
    End Function

#End Region

#Region "Editor properties "

    ''' <summary>
    ''' A Nothing value is stored as an empty string, so later Split calls never see Nothing. Unlike
    ''' SetUserText, this setter expires neither the layout nor the solution.
    ''' </summary>
    Public Property UserText() As String
      Get
        Return m_usertext
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then
          m_usertext = String.Empty
        Else
          m_usertext = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' When True, the unwired panel's text becomes one entry; when False, it is split into one
    ''' entry per line in OnVolatileDataCollected. The setter does not expire anything;
    ''' Menu_MultiLineDataClick does that itself.
    ''' </summary>
    Public Property MultilineData() As Boolean
      Get
        Return m_multiline_data
      End Get
      Set(ByVal value As Boolean)
        m_multiline_data = value
      End Set
    End Property
    ''' <summary>
    ''' The layout is expired before the solution, so the new text is measured and its entries are
    ''' rebuilt by OnVolatileDataCollected in the recompute that ExpireSolution(True) starts.
    ''' </summary>
    Public Sub SetUserText(ByVal nText As String)
      If nText Is Nothing Then
        m_usertext = String.Empty
      Else
        m_usertext = nText
      End If
      Attributes.ExpireLayout()
      ExpireSolution(True)
    End Sub
    Public Property DrawBranchPaths() As Boolean
      Get
        Return m_draw_branch_paths
      End Get
      Set(ByVal value As Boolean)
        m_draw_branch_paths = value
      End Set
    End Property

    Public Overrides ReadOnly Property Icon_24x24() As Bitmap
      Get
        Return My.Resources.Default_24x24_PostIt
      End Get
    End Property

    ''' <summary>
    ''' Gets the kind of this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Kind(Optional ByVal bForceRecompute As Boolean = False) As EH_ParamKind
      Get
        ' The argument is ignored; every panel reports the floating kind.
        Return EH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' With no font of its own, the getter returns a shared default, so callers always get a usable
    ''' Font. The setter disposes the font it held before taking the new one.
    ''' </summary>
    Public Property Font() As System.Drawing.Font
      Get
        If m_font Is Nothing Then Return EH_FontServer.MonospacedSmall
        Return m_font
      End Get
      Set(ByVal value As System.Drawing.Font)
        If m_font IsNot Nothing Then
          m_font.Dispose()
          m_font = Nothing
        End If
        m_font = value
      End Set
    End Property
    Public Property EntryNumbers() As Boolean
      Get
        Return m_numbercontent
      End Get
      Set(ByVal value As Boolean)
        m_numbercontent = value
      End Set
    End Property
    ''' <summary>
    ''' The value is clamped into [0, 1]; for example 1.3 is stored as 1.0 and -0.2 as 0.0. A mouse
    ''' drag can push the ratio past either end, and the clamp keeps it in range.
    ''' </summary>
    Public Property ScrollRatio() As Double
      Get
        Return m_scrollratio
      End Get
      Set(ByVal value As Double)
        m_scrollratio = value
        m_scrollratio = Math.Min(m_scrollratio, 1.0R)
        m_scrollratio = Math.Max(m_scrollratio, 0.0R)
      End Set
    End Property

    ''' <summary>
    ''' Turning streaming on writes the current content at once. Turning it off calls nothing here;
    ''' the file is deleted the next time StreamCurrentContent runs, for example after the next data
    ''' collection.
    ''' </summary>
    Public Property StreamContents() As Boolean
      Get
        Return m_stream_contents
      End Get
      Set(ByVal value As Boolean)
        m_stream_contents = value
        If value Then Call StreamCurrentContent()
      End Set
    End Property
    ''' <summary>
    ''' The setter calls StreamCurrentContent at once. With streaming on, the current content is
    ''' written to the new path; with streaming off, any file already at the new path is deleted.
    ''' </summary>
    Public Property StreamDestination() As String
      Get
        Return m_stream_path
      End Get
      Set(ByVal value As String)
        m_stream_path = value
        Call StreamCurrentContent()
      End Set
    End Property
    ''' <summary>
    ''' With no path there is nothing to remove, so the result is True. File.Delete does not throw
    ''' when the file is missing, so False means the delete itself failed, and no runtime message is
    ''' added.
    ''' </summary>
    Public Function DestroyStreamDestination() As Boolean
      If String.IsNullOrEmpty(m_stream_path) Then Return True

      Try
        File.Delete(m_stream_path)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Checks run in order: streaming off deletes the file, no path does nothing, and no data
    ''' deletes the file. Otherwise the file is rewritten, with one line per item. For example,
    ''' branches {a, b} and {c} produce the lines a, b and c, with no paths or indices.
    ''' </summary>
    Public Function StreamCurrentContent() As Boolean
      If Not StreamContents Then Return DestroyStreamDestination()
      If String.IsNullOrEmpty(m_stream_path) Then Return True

      ' The field is tested for Nothing before the VolatileData property is read, so an unset data
      ' tree counts as empty.
      If m_VolatileData Is Nothing OrElse VolatileData.IsEmpty Then
        ' There is no data to stream
        Return DestroyStreamDestination()
      End If

      Try
        ' FileMode.Create truncates an existing file, so each call replaces the whole file instead
        ' of appending to it.
        Using _fs As New IO.FileStream(m_stream_path, FileMode.Create)
          Using _sw As New IO.StreamWriter(_fs)
            For Each _branch As List(Of EH_String) In m_VolatileData.Branches
              For Each _data As EH_String In _branch
                If _data Is Nothing Then Continue For
                _sw.WriteLine(_data.Value)
              Next
            Next
          End Using
        End Using
        Return True
      Catch ex As Exception
        ' A failure, such as a locked or read-only file, becomes an error message on the panel
        ' instead of an exception in the solution.
        AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Cannot stream contents: " & ex.Message)
        Return False
      End Try

    End Function

#End Region

#Region " Menu "

    ''' <summary>
    ''' Edit Notes is only offered when nothing is wired in, because wired data replaces the typed
    ''' text. Entry Numbers and Draw Paths are disabled only for an unwired multiline panel, whose
    ''' text is a single entry.
    ''' </summary>
    Public Overrides Function AppendToInstanceMenu(ByVal iMenu As ToolStripDropDown) As Boolean

      Menu_AppendObjectName(iMenu)
      Menu_AppendSeparator(iMenu)
      Dim tsiEditNotes As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, "Edit Notes…", New EventHandler(AddressOf Menu_EditNotesClick), My.Resources.Edit_Notes, Nothing, SourceCount = 0, False)
      tsiEditNotes.Font = New Font(tsiEditNotes.Font, FontStyle.Bold)
      Menu_AppendGenericMenuItem(iMenu, "Multiline Data", New EventHandler(AddressOf Menu_MultiLineDataClick), Nothing, Nothing, True, MultilineData)
      Menu_AppendSeparator(iMenu)
      Menu_AppendGenericMenuItem(iMenu, "Entry Numbers", New EventHandler(AddressOf Menu_EntryNumbersClick), Nothing, Nothing, (SourceCount > 0 OrElse Not MultilineData), EntryNumbers)
      Menu_AppendGenericMenuItem(iMenu, "Draw Paths", New EventHandler(AddressOf Menu_DrawPathsClick), Nothing, Nothing, (SourceCount > 0 OrElse Not MultilineData), DrawBranchPaths)

      Menu_AppendSeparator(iMenu)
      Menu_AppendStreamItems(iMenu)

      Menu_AppendSeparator(iMenu)
      Menu_AppendFontPickerItems(iMenu)
      Menu_AddColourPicker(iMenu)

      Menu_AppendSeparator(iMenu)
      Menu_AppendDisconnectAll(iMenu)
      Menu_AppendDisconnectIndividual(iMenu)

      Menu_AppendSeparator(iMenu)
      Menu_AppendObjectHelp(iMenu)

      Return True
    End Function
    ''' <summary>
    ''' The picker starts from the attributes' current CustomColour. Its ColourChanged handler
    ''' applies every change live, so the panel recolours while the slider moves.
    ''' </summary>
    Private Sub Menu_AddColourPicker(ByVal iMenu As ToolStripDropDown)
      Dim tsiColour As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, "Colour", Nothing, Nothing, Nothing, True, False)

      Dim cpicker As New Grasshopper.GUI.Colours.EH_ColourPicker
      cpicker.ChannelSliders = True
      cpicker.SetColour(CType(Attributes, Special.EH_PanelAttributes).CustomColour, True)
      cpicker.BackColor = SystemColors.Window
      cpicker.FieldOffsetX = 10
      cpicker.FieldOffsetY = 10
      cpicker.FieldSize = 100
      cpicker.Size = cpicker.DesiredSize

      AddHandler cpicker.ColourChanged, AddressOf ColourPicker_ColourChanged
      Menu_AppendGenericCustomItem(tsiColour.DropDown, cpicker, True, 300, True)
    End Sub
    ''' <summary>
    ''' Writes the new colour into the attributes and redraws. Only the layout and canvas are
    ''' refreshed; the solution is not expired, because colour does not change the data.
    ''' </summary>
    Private Sub ColourPicker_ColourChanged(ByVal sender As GUI.Colours.EH_ColourPicker, ByVal e As GUI.Colours.EH_ColourPickerEventArgs)
      CType(Attributes, Special.EH_PanelAttributes).CustomColour = e.NewColour
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub

    ''' <summary>
    ''' Cancelling changes nothing. On OK, the multiline flag is written straight to the field
    ''' first, so the single SetUserText call expires the solution once with both changes in place.
    ''' </summary>
    Private Sub ShowEditDialog()
      Using dialog As New EH_NotesEditor
        dialog.txtNotes.Text = m_usertext
        dialog.chkMultiline.Checked = MultilineData
        EH_WindowsFormUtil.CenterFormOnCursor(dialog, True)

        Dim rc As Windows.Forms.DialogResult = dialog.ShowDialog
        If rc <> Windows.Forms.DialogResult.OK Then Return

        m_multiline_data = dialog.chkMultiline.Checked
        Call SetUserText(dialog.txtNotes.Text)
      End Using

    End Sub
    Private Sub Menu_EditNotesClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Call ShowEditDialog()
    End Sub
    ''' <summary>
    ''' The solution is expired so that OnVolatileDataCollected rebuilds the entries with the new
    ''' splitting rule.
    ''' </summary>
    Private Sub Menu_MultiLineDataClick(ByVal sender As Object, ByVal e As System.EventArgs)
      MultilineData = Not MultilineData
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Entry numbers affect only drawing, so a layout refresh and canvas redraw are enough; the
    ''' data is not recomputed.
    ''' </summary>
    Private Sub Menu_EntryNumbersClick(ByVal sender As Object, ByVal e As System.EventArgs)
      EntryNumbers = Not EntryNumbers
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub
    Private Sub Menu_DrawPathsClick(ByVal sender As Object, ByVal e As System.EventArgs)
      DrawBranchPaths = Not DrawBranchPaths
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub

    ''' <summary>
    ''' The six items share one layout: five fixed presets and a dialog for any installed font.
    ''' </summary>
    Private Sub Menu_AppendFontPickerItems(ByVal iMenu As ToolStripDropDown)
      Menu_AppendGenericMenuItem(iMenu, "Script", New EventHandler(AddressOf Menu_Font_ScriptOnClick), My.Resources.fontfamily_comic, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Monospace", New EventHandler(AddressOf Menu_Font_MonospaceOnClick), My.Resources.fontfamily_courier, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Serif", New EventHandler(AddressOf Menu_Font_SerifOnClick), My.Resources.fontfamily_timesnewroman, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Sans Serif", New EventHandler(AddressOf Menu_Font_SansSerifOnClick), My.Resources.fontfamily_mssansserif, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Sans Serif (Humanist)", New EventHandler(AddressOf Menu_Font_TrebuchetOnClick), My.Resources.fontfamily_trebuchet, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Custom Font…", New EventHandler(AddressOf Menu_Font_CustomOnClick), Nothing, Nothing, True, False)
    End Sub
    ''' <summary>
    ''' If the font family cannot be created, m_font keeps its previous value, yet the layout is
    ''' still expired and redrawn. The other preset handlers below follow the same pattern with
    ''' their own family and point size.
    ''' </summary>
    Private Sub Menu_Font_ScriptOnClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Try
        m_font = _
        New System.Drawing.Font( _
        New FontFamily("Comic Sans MS"), 10, FontStyle.Italic, GraphicsUnit.Point)
      Catch ex As Exception
        ASSERT(New Guid("{755576D8-8AB5-440c-9FA2-D6C11AA249A3}"), "Font ""Comic Sans MS"" could not be found on the current system")
      End Try
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub
    Private Sub Menu_Font_MonospaceOnClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Try
        m_font = _
        New System.Drawing.Font( _
        New FontFamily("Courier New"), 8, FontStyle.Regular, GraphicsUnit.Point)
      Catch ex As Exception
        ASSERT(New Guid("{3F178517-D163-46c1-8A2F-81E304122982}"), "Font ""Courier New"" could not be found on the current system")
      End Try
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub
    Private Sub Menu_Font_SerifOnClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Try
        m_font = _
        New System.Drawing.Font( _
        New FontFamily("Times New Roman"), 12, FontStyle.Regular, GraphicsUnit.Point)
      Catch ex As Exception
        ASSERT(New Guid("{2661BC1B-096F-4a4f-91EE-A551EC16538E}"), "Font ""Times New Roman"" could not be found on the current system")
      End Try
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub
    Private Sub Menu_Font_SansSerifOnClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Try
        m_font = _
        New System.Drawing.Font( _
        New FontFamily("Microsoft Sans Serif"), 10, FontStyle.Regular, GraphicsUnit.Point)
      Catch ex As Exception
        ASSERT(New Guid("{73032E14-FD5E-4725-9A0B-EF61430F6A58}"), "Font ""Microsoft Sans Serif"" could not be found on the current system")
      End Try
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub
    Private Sub Menu_Font_TrebuchetOnClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Try
        m_font = _
        New System.Drawing.Font( _
        New FontFamily("Trebuchet MS"), 10, FontStyle.Regular, GraphicsUnit.Point)
      Catch ex As Exception
        ASSERT(New Guid("{99A88F3E-9265-4524-9414-86363FE71033}"), "Font ""Trebuchet MS"" could not be found on the current system")
      End Try
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub

    ''' <summary>
    ''' The dialog opens on the current Font, including the shared default. Setting MaxSize and
    ''' MinSize to 0 removes the size limits. Fonts chosen with Apply stay in effect even if the
    ''' dialog is then cancelled, because the Apply handler has already stored them.
    ''' </summary>
    Private Sub Menu_Font_CustomOnClick(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim fontdlg As New FontDialog
      fontdlg.Font = Font
      fontdlg.MaxSize = 0
      fontdlg.MinSize = 0
      fontdlg.AllowVerticalFonts = False

      fontdlg.Color = SystemColors.ControlText
      fontdlg.ShowApply = True
      fontdlg.ShowColor = True
      fontdlg.ShowEffects = False

      AddHandler fontdlg.Apply, AddressOf Menu_FontDialogApply
      Dim rc As DialogResult = fontdlg.ShowDialog
      If rc <> DialogResult.OK Then Exit Sub
      m_font = fontdlg.Font
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub
    ''' <summary>
    ''' Handles the dialog's Apply button: reads the font from the sending dialog, so the panel
    ''' previews it before OK is pressed.
    ''' </summary>
    Private Sub Menu_FontDialogApply(ByVal sender As Object, ByVal e As System.EventArgs)
      m_font = CType(sender, FontDialog).Font
      Attributes.ExpireLayout()
      EH_InstanceServer.RegenCanvas()
    End Sub

    ''' <summary>
    ''' Stream Destination is only enabled while streaming is on, and Stream Contents shows the
    ''' current flag.
    ''' </summary>
    Private Sub Menu_AppendStreamItems(ByVal iMenu As ToolStripDropDown)
      Menu_AppendGenericMenuItem(iMenu, "Stream Contents", New EventHandler(AddressOf Menu_StreamContentsClicked), Nothing, Nothing, True, m_stream_contents)
      Menu_AppendGenericMenuItem(iMenu, "Stream Destination", New EventHandler(AddressOf Menu_StreamPathClicked), Nothing, Nothing, m_stream_contents, False)
    End Sub
    ''' <summary>
    ''' The file-type filter changes only the suggested name; content is always plain lines.
    ''' Cancelling leaves the destination unchanged. OK goes through the StreamDestination property,
    ''' which writes or deletes the file at once.
    ''' </summary>
    Private Sub DisplayStreamDestinationBrowser()
      Dim _dialog As New SaveFileDialog
      _dialog.Title = "Grasshopper Panel stream"
      _dialog.Filter = _
      "All files (*.*)|*.*|" & _
      "Text files (*.txt)|*.txt|" & _
      "Comma Separated Value files (*.csv)|*.csv|" & _
      "Data files (*.dat)|*.dat|" & _
      "XYZ files (*.xyz)|*.xyz|" & _
      "Database Text files (*.dbt)|*.dbt|" & _
      "Log files (*.log)|*.log"

      If Not String.IsNullOrEmpty(m_stream_path) Then _dialog.FileName = m_stream_path

      _dialog.ShowHelp = True
      AddHandler _dialog.HelpRequest, AddressOf Menu_StreamDestinationHelpRequested

      If _dialog.ShowDialog() <> DialogResult.OK Then Return

      StreamDestination = _dialog.FileName

    End Sub
    ''' <summary>
    ''' Opens an HTML popup at the cursor explaining that the chosen extension does not change the
    ''' file's content.
    ''' </summary>
    Private Sub Menu_StreamDestinationHelpRequested(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim _format As New EH_HtmlFormatter
      _format.Title = "Panel content streaming"
      _format.Description = "Grasshopper Text Panels can stream their contents to a file on a local disk. " & _
                            "You can specify the path of this file through this Dialog. <BR><BR> " & _
                            "Note however that the contents of the file will be identical to the contents " & _
                            "of the Panel. In other words; the extension you pick through this dialog ONLY " & _
                            "affects the name of the file, not the content of the file. <BR> If you wish to " & _
                            "apply specific formatting to the outputted file, you will have to use an " & _
                            "Expression or a Script component to pre-format the text that flows into the Panel."

      _format.ContactURI = "support@plugin.example"

      Dim _help As New EH_HtmlHelpPopup
      _help.LoadHTML(_format)
      _help.SetLocation(Cursor.Position)
      _help.Show(EH_InstanceServer.ActiveWindow)
    End Sub
    ''' <summary>
    ''' When streaming is turned on with no destination, the user is asked for one. If they still
    ''' provide none, streaming is switched back off, so the flag is never left on without a path.
    ''' </summary>
    Private Sub Menu_StreamContentsClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      StreamContents = Not StreamContents
      If Not StreamContents Then Return
      If String.IsNullOrEmpty(StreamDestination) Then
        Call DisplayStreamDestinationBrowser()
        If String.IsNullOrEmpty(StreamDestination) Then
          StreamContents = False
        End If
      End If
    End Sub
    Private Sub Menu_StreamPathClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      Call DisplayStreamDestinationBrowser()
    End Sub

#End Region

#Region " IEH_InstanceDescription "

    Public Overrides ReadOnly Property InstanceDescription() As String
      Get

        If SourceCount <> 0 Then
          Return Nothing
        Else

          Dim _name As String = UserText
          Dim _flag As Boolean = False
          If String.IsNullOrEmpty(_name) Then Return String.Empty
          ' Each character of lf acts as a separator on its own.
          Dim lines() As String = _name.Split(lf.ToCharArray())
          If (Not (lines Is Nothing)) AndAlso (lines.Length > 10) Then
            _flag = True
            _name = lines(0)
            For i As Integer = 1 To 9
              _name = String.Concat(_name, lf, lines(i))
            Next
          End If
          If (_name.Length > 500) Then
            _flag = True
            _name = _name.Substring(0, 500)
          End If
          If _flag Then _name = String.Concat(_name, "… … …")
          Return _name

        End If

      End Get
    End Property

#End Region

#Region " GUI "


    ''' <summary>
    ''' Uses the same gate as the Edit Notes menu item: left button only, and only when nothing is
    ''' wired in.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Grasshopper.GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.EH_ObjectResponse
      If e.Button <> Windows.Forms.MouseButtons.Left Then Return EH_ObjectResponse.Ignore
      If SourceCount > 0 Then Return EH_ObjectResponse.Ignore

      Call ShowEditDialog()
      Return EH_ObjectResponse.HandledButNoCaptureRequired
    End Function
    ''' <summary>
    ''' The scroll grip is tested before the resize borders, so a grip lying inside a border band
    ''' still scrolls. Returning Capture sends the following mouse moves to RespondToMouseMove with
    ''' m_MouseOp set.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(ByVal sender As Grasshopper.GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.EH_ObjectResponse
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left

          Dim gripRegion As RectangleF = CType(m_Attributes, EH_PanelAttributes).GripRegion
          If Not gripRegion.IsEmpty Then
            If gripRegion.Contains(e.CanvasLocation) Then
              ' Start a scroll drag.
              m_Scroll_Drag = e.CanvasLocation
              ' The start point and the starting ratio are stored so that each move is computed
              ' from the drag start, not from the previous move, and rounding does not build up.
              m_Scroll_Init = ScrollRatio
              m_MouseOp = EH_PanelMouseOperation.Scroll
              Return EH_ObjectResponse.Capture
            End If
          End If

          ' Builds bands 6 units wide around the bounding box. The first band that contains the
          ' point wins, and its minimum size comes from the attributes.
          Dim borderComponents As List(Of EH_BorderComponent) = _
          EH_BorderComponent.CreateBorderComponents( _
          Attributes.BoundingBox, 6)
          For Each comp As EH_BorderComponent In borderComponents
            If Not comp.Region.Contains(e.CanvasLocation) Then Continue For
            m_Size_Border = New EH_ResizeBorderComponent(comp)
            m_Size_Border.Setup(Attributes, e.CanvasLocation, _
            New Size(CType(Attributes, EH_PanelAttributes).MinimumWidth, _
            CType(Attributes, EH_PanelAttributes).MinimumHeight))
            m_MouseOp = EH_PanelMouseOperation.Resize
            Return EH_ObjectResponse.Capture
          Next

          ' A click outside both the grip and the borders resets the operation, so a later move
          ' with the button down neither scrolls nor resizes.
          m_MouseOp = EH_PanelMouseOperation.None
          Return EH_ObjectResponse.Ignore

        Case Else
          Return EH_ObjectResponse.Ignore
      End Select

    End Function
    ''' <summary>
    ''' With no button pressed, only the hover cursor is set. With the left button pressed, the
    ''' operation chosen in RespondToMouseDown is carried on.
    ''' </summary>
    Public Overrides Function RespondToMouseMove(ByVal sender As Grasshopper.GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.EH_ObjectResponse
      Select Case e.Button

        Case Windows.Forms.MouseButtons.None

          Dim gripRegion As RectangleF = CType(m_Attributes, EH_PanelAttributes).GripRegion
          If Not gripRegion.IsEmpty Then
            If gripRegion.Contains(e.CanvasLocation) Then
              sender.Cursor = Cursors.Default
              Return EH_ObjectResponse.HandledButNoCaptureRequired
            End If
          End If

          Dim borderComponents As List(Of EH_BorderComponent) = _
          EH_BorderComponent.CreateBorderComponents( _
          Attributes.BoundingBox, 6)
          For Each comp As EH_BorderComponent In borderComponents
            Dim rgn As RectangleF = comp.Region
            If Not rgn.Contains(e.CanvasLocation) Then Continue For
            sender.Cursor = comp.Size_Cursor
            ' The cursor has already been set even for a component whose index is None; that case
            ' returns Ignore so other objects can still respond.
            If comp.Index = EH_BorderIndex.None Then
              Return EH_ObjectResponse.Ignore
            Else
              Return EH_ObjectResponse.HandledButNoCaptureRequired
            End If
          Next

          Return EH_ObjectResponse.Ignore

        Case Windows.Forms.MouseButtons.Left

          ' A NaN X in m_Scroll_Drag means no drag start is recorded, so scrolling only proceeds
          ' when one is.
          If m_MouseOp = EH_PanelMouseOperation.Scroll AndAlso Not Single.IsNaN(m_Scroll_Drag.X) Then
            ' Linearily snap to the newly dragged location.
            Dim _data As EH_PanelAttributes = CType(Attributes, EH_PanelAttributes)
            Dim _drag_y As Single = e.CanvasY - m_Scroll_Drag.Y
            ' The grip can travel only the scroll height minus its own height. For a 200-unit
            ' region with a 40-unit grip, dragging 40 units down from ratio 0.25 gives 0.25 + 40 /
            ' 160 = 0.5, which ScrollRatio then clamps.
            Dim _drag_x As Single = _data.ScrollRegion.Height - _data.GripRegion.Height
            Me.ScrollRatio = m_Scroll_Init + _drag_y / _drag_x
            Attributes.ExpireLayout()
            sender.Regen()
            Return EH_ObjectResponse.HandledButNoCaptureRequired
          End If
          If m_MouseOp = EH_PanelMouseOperation.Resize AndAlso Not m_Size_Border Is Nothing Then
            Dim nPivot As PointF
            Dim nBounds As RectangleF
            ' Solve works out the new bounds and pivot from the cursor position. Both are set
            ' before ExpireLayout so the layout is rebuilt at the new size.
            m_Size_Border.Solve(e.CanvasLocation, nBounds, nPivot)
            Attributes.Pivot = nPivot
            Attributes.BoundingBox = nBounds
            Attributes.ExpireLayout()
            sender.Regen()
            Return EH_ObjectResponse.Ignore
          End If

      End Select
      Return EH_ObjectResponse.Ignore
    End Function

#End Region


    ''' <summary>
    ''' Builds the help page shown for the panel, with a remark about entry numbers.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim _format As New EH_HtmlFormatter(Me)
      _format.Title = "Text Panel"
      _format.Description = _
      "A Panel is like a Post-It™ sticker. It is typically an inactive object that allows you to add " & _
      "little remarks or explanations to a Definition. You can change the text through the menu or by " & _
      "double-clicking the panel surface. <BR><BR> " & lf & _
      "You can change the font that a Panel uses through the menu. There are some predefined fonts, " & _
      "but you can also specify a custom font. Be aware that if you pick a non-standard Font, the panel " & _
      "might not display correctly when loaded on a system which lacks that font. <BR><BR> " & _
      "Panels can also receive their information from elsewhere. If you plug an output parameter into a " & _
      "Panel, you can see the contents of that parameter in real-time. All data in Grasshopper can be viewed " & _
      "in this way. <BR><BR> " & _
      "Panels can also stream their content to a textfile. You can enable/disable streaming through the " & _
      "Panel menu. Be aware that the textfile will be overwritten whenever the Panel content updates. " & _
      "You should not open these textfiles in applications which set readonly attributes while the source " & _
      "Panel is still active. <BR> Content streaming always creates a simple textfile, the different " & _
      "extensions that are available in the Stream Path window do not affect in any way the content of " & _
      "the file. If you need formatting, you should consider running your data through an Expression or " & _
      "Script component first."

      _format.ContactURI = "support@plugin.example"
      _format.AddRemark( _
      "If you display a list of values in a Panel, " & _
      "you have the option to insert the data index number before the entry. You can enable/disable " & _
      "Entry numbers through the Panel menu.", _
      EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

      Return _format.HtmlFormat()
    End Function

    ''' <summary>
    ''' Typed text replaces the data only when nothing is wired in, while streaming runs in every
    ''' case, so wired panels stream their incoming data too.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If Me.SourceCount = 0 Then
        ' We don't want to wipe out the volatile data from sources.
        m_VolatileData.Clear()

        If Not MultilineData Then
          ' The text is split on each newline character with empty entries removed. For example,
          ' "a", CR, LF, CR, LF, "b" yields exactly two entries, a and b, and blank lines vanish.
          Dim lines As String() = UserText.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
          For Each line As String In lines
            m_VolatileData.Append(New EH_String(line))
          Next
        Else
          ' The whole text becomes one entry, even when it is empty.
          m_VolatileData.Append(New EH_String(UserText))
        End If
      End If

      StreamCurrentContent()
    End Sub
    ''' <summary>
    ''' The base data is written first and its result is returned. Fields are written directly, so
    ''' saving never touches the stream file.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim _rc As Boolean = MyBase.Write(writer)

      writer.SetString("UserText", m_usertext)
      writer.SetBoolean("MultilineData", m_multiline_data)
      writer.SetBoolean("EntryNumbers", EntryNumbers)
      writer.SetBoolean("DrawPaths", DrawBranchPaths)
      writer.SetDouble("ScrollRatio", ScrollRatio)
      writer.SetBoolean("StreamContents", StreamContents)
      writer.SetString("StreamDestination", StreamDestination)

      ' The Font chunk is only written for a font of the panel's own. Only family, point size,
      ' bold and italic are kept, so underline and strikeout are lost.
      If m_font IsNot Nothing Then
        Dim _fndata As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("Font")
        _fndata.SetString("Family", m_font.FontFamily.Name)
        _fndata.SetSingle("Size", m_font.SizeInPoints)
        _fndata.SetBoolean("Bold", m_font.Bold)
        _fndata.SetBoolean("Italic", m_font.Italic)
      End If

      Return _rc
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' When the base read fails, the panel's own fields are left untouched.
      If Not MyBase.Read(reader) Then Return False

      ' These lines are here to fix a bug where the original GH had a misguided
      ' assumption that nobody would use a panel named "post-it".

      If NickName = "Panel" Then NickName = String.Empty
      If NickName = "Post-It™" Then NickName = String.Empty

      ' Defaults are reset before the optional keys are read, so a key missing from the file
      ' leaves the default instead of the value from before loading.
      m_numbercontent = True
      m_multiline_data = True
      m_draw_branch_paths = True
      m_scrollratio = 0.0R
      m_usertext = String.Empty
      ' Setting the path to Nothing through the property makes StreamCurrentContent return without
      ' touching any file, whatever the old flag was.
      StreamDestination = Nothing

      ' The TryGet calls keep the defaults when a key is absent. The scroll ratio is read into the
      ' field directly, so it is not clamped.
      reader.TryGetBoolean("EntryNumbers", m_numbercontent)
      reader.TryGetBoolean("DrawPaths", m_draw_branch_paths)
      reader.TryGetBoolean("MultilineData", m_multiline_data)
      reader.TryGetString("UserText", m_usertext)
      reader.TryGetDouble("ScrollRatio", m_scrollratio)
      ' The stream fields are assigned directly rather than through the properties, so loading
      ' neither writes nor deletes the stream file.
      m_stream_contents = reader.GetBoolean("StreamContents")
      m_stream_path = reader.GetString("StreamDestination")


      ' Any earlier font is dropped first, so a file without a Font chunk falls back to the shared
      ' default.
      m_font = Nothing
      Dim _font_data As GH_IO.Serialization.GH_IReader = reader.FindChunk("Font")
      If _font_data IsNot Nothing Then
        Dim _family As String = _font_data.GetString("Family")
        Dim _size As Single = _font_data.GetSingle("Size")
        Dim _bold As Boolean = _font_data.GetBoolean("Bold")
        Dim _italic As Boolean = _font_data.GetBoolean("Italic")

        Dim _style As FontStyle = FontStyle.Regular
        If _bold Then _style = _style Or FontStyle.Bold
        If _italic Then _style = _style Or FontStyle.Italic
        Try
          ' If the family is not installed, the reader gets a warning and the panel uses the
          ' default font instead of failing the read.
          m_font = New Font(New FontFamily(_family), _size, _style, GraphicsUnit.Point)
        Catch ex As Exception
          reader.AddMessage("Font could not be instantiated: " & _family, GH_IO.Serialization.GH_Message_Type.warning)
          m_font = Nothing
        End Try
      End If

      Return True
    End Function

  End Class

End Namespace
