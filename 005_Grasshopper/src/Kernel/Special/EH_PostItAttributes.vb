' Defines a note object for the canvas and the attributes that lay it out and draw it. The owner
' creates its attributes through CreateStandAloneAttributes, and the attributes read the owner's
' Text each time they render. Editing the text through the menu or a double-click opens a dialog;
' on OK it stores the new text and redraws the canvas. Resizing runs across three mouse events:
' MouseDown over a border creates m_Size_Border, MouseMove with the left button solves a new box
' and pivot from it, and MouseUp clears it. The cached drawing box lives until
' ExpireLayout_Internal drops it.
Option Explicit On

Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Plugin

Namespace Grasshopper.Kernel.Special

#Region "Attributes"

  Public Class EH_PostItAttributes_OBSOLETE
    Inherits EH_Attributes

    ''' <summary>
    ''' Typed as the note class rather than the interface, so Render_Internal can read the owner's
    ''' Text directly.
    ''' </summary>
    Protected m_Owner As EH_PostIt_OBSOLETE

    Public Sub New(ByVal nOwner As EH_PostIt_OBSOLETE)
      If (nOwner Is Nothing) Then
        ASSERT_Util.ASSERT(New Guid("{DB458025-1CEB-422b-9D04-4F6F704439F9}"), "Attributes cannot be constructed with a null-reference")
      End If
      m_Owner = nOwner
      ' A default 150 by 100 box at the origin; Layout_Internal later moves it to the Pivot.
      m_boundingbox = New Rectangle(0, 0, 150, 100)

      m_contentbox = m_boundingbox
    End Sub

#Region "Interface Methods"
    Public Overrides Function Duplicate() As IEH_Attributes
      ' The copy points at the same owner, and CopyDefaultData then copies the base attribute data
      ' from this instance.
      Dim rec As New EH_PostItAttributes_OBSOLETE(m_Owner)
      rec.CopyDefaultData(Me)
      Return rec
    End Function

    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        If ((value Is Nothing) OrElse (TypeOf value Is EH_PostIt_OBSOLETE = False)) Then
          ASSERT_Util.ASSERT(New Guid("{E6B30E56-B94C-4f8b-B93F-963EB174FD6F}"), "Owner property of EH_PostItAttributes cannot be a non-EH_PostIt object")
        End If
        m_Owner = value
      End Set
    End Property

    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "TextPanel"
      End Get
    End Property
#End Region

    ''' <summary>
    ''' The pick area is the whole bounding box, including the 12-unit strip below the content box.
    ''' </summary>
    Public Overrides Function IsPickPoint(ByVal pt As PointF) As Boolean
      Return m_boundingbox.Contains(pt)
    End Function

    ''' <summary>
    ''' Pins the box to the Pivot and converts it through EH_Convert.ToRectangle. It then raises
    ''' each side to at least 20, the same minimum the resize setup uses. For example, a 150 by 100
    ''' box gives a content box of 150 by 88.
    ''' </summary>
    Protected Overrides Sub Layout_Internal()
      m_boundingbox.Location = Pivot
      m_boundingbox = EH_Convert.ToRectangle(m_boundingbox)
      If (m_boundingbox.Width < 20) Then m_boundingbox.Width = 20
      If (m_boundingbox.Height < 20) Then m_boundingbox.Height = 20

      m_contentbox = m_boundingbox
      m_contentbox.Height -= 12
    End Sub
    ''' <summary>
    ''' Dropping the cached box makes GenerateUIData rebuild it from the current bounding box on the
    ''' next render, so resized notes are not drawn at their old size.
    ''' </summary>
    Protected Overrides Sub ExpireLayout_Internal()
      render_notesbox = Nothing
    End Sub

    Protected render_notesbox As EH_UI_Box
    ''' <summary>
    ''' Builds the box lazily and reuses it until the layout expires.
    ''' </summary>
    Protected Sub GenerateUIData()
      If (render_notesbox IsNot Nothing) Then
        Exit Sub
      End If

      render_notesbox = New EH_UI_Box(m_boundingbox, EH_Box_Palette.White, 20, 3)
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
      ' Notes draw only on the objects channel; calls for any other channel return with nothing
      ' drawn.
      If (iChannel <> EH_CanvasChannel.Objects) Then Exit Sub

      GenerateUIData()
      render_notesbox.RenderToDevice(iCanvas.Graphics, Selected, False)

      ' At zoom 0.4 or below only the box is drawn and the text is skipped.
      If (iCanvas.Viewport.Zoom > 0.4) Then
        Dim str As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoClip)
        str.Trimming = StringTrimming.EllipsisCharacter

        Dim nbrush As Brush
        ' The text is dark green when the note is selected and dark red otherwise.
        If (Selected) Then
          nbrush = New SolidBrush(Color.FromArgb(0, 100, 0))
        Else
          nbrush = New SolidBrush(Color.FromArgb(100, 0, 0))
        End If

        ' ClearType is used only at exactly 1.0 zoom; any other zoom uses anti-aliasing.
        If (iCanvas.Viewport.Zoom = 1.0) Then
          iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
        Else
          iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
        End If

        ' Text wraps inside the content box and trims with an ellipsis when it does not fit.
        iCanvas.Graphics.DrawString(m_Owner.Text, EH_FontServer.Script, nbrush, m_contentbox, str)
        nbrush.Dispose()
        str.Dispose()
      End If
    End Sub

    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return False
      End Get
    End Property
  End Class

#End Region

  Public Class EH_PostIt_OBSOLETE
    Inherits EH_DefinitionObject

    Public Sub New()
      MyBase.New(New EH_InstanceDescription("Post It", "PostIt", "A panel for custom notes", "Params", "Special"))
    End Sub

#Region "Exclusive Definition Object Methods"
    ''' <summary>
    ''' Returning False keeps this object out of the UI.
    ''' </summary>
    Public Overrides ReadOnly Property ExposeInUI() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{40BBADCC-BFFA-4fa1-AD7A-D2EF961D926F}")
      End Get
    End Property
    ''' <summary>
    ''' Attaches new attributes owned by this instance, which Render_Internal then uses to read
    ''' Text.
    ''' </summary>
    Public Overrides Function CreateStandAloneAttributes() As Boolean
      If (Attributes IsNot Nothing) Then
        ASSERT_Util.ASSERT(New Guid("{E2D2B8C6-1ECB-4806-850A-F4882A1FFC29}"), "Attributes already exist")
      End If
      m_Attributes = New EH_PostItAttributes_OBSOLETE(Me)
      Return True
    End Function
#End Region

#Region "Interface Members"
    Protected m_Text As String = "Double click to edit notes…"
    Public Property Text() As String
      Get
        Return m_Text
      End Get
      Set(ByVal value As String)
        ' A null value is stored as an empty string, so m_Text is never Nothing when drawn or
        ' edited.
        If (value Is Nothing) Then
          m_Text = ""
        Else
          m_Text = value
        End If
      End Set
    End Property

    Public Overloads Overrides ReadOnly Property Icon_24x24() As Bitmap
      Get
        Return My.Resources.Default_24x24_PostIt
      End Get
    End Property

    Public Overrides Function AppendToInstanceMenu(ByVal iMenu As System.Windows.Forms.ToolStripDropDown) As Boolean
      EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Edit Notes...", AddressOf Menu_EditNotesClick, My.Resources.Edit_Notes, Nothing, True, False)
      EH_DefinitionObject.Menu_AppendSeparator(iMenu)
      Menu_AppendObjectHelp(iMenu)

      Return True
    End Function
#End Region

#Region "Event handlers"

    ''' <summary>
    ''' The menu path expires the attribute layout and then regenerates through the instance server.
    ''' The double-click path below only regenerates the sender canvas.
    ''' </summary>
    Private Sub Menu_EditNotesClick(ByVal sender As Object, ByVal e As EventArgs)
      Dim dlg As New EH_NotesEditor
      dlg.txtNotes.Text = m_Text

      EH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
      Dim rc As DialogResult = dlg.ShowDialog()
      If rc = Windows.Forms.DialogResult.OK Then
        m_Text = dlg.txtNotes.Text
        Attributes.ExpireLayout()

        EH_InstanceServer.RegenCanvas()
      End If
      dlg.Dispose()
    End Sub

    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        Return m_Text
      End Get
    End Property

    ''' <summary>
    ''' Double-clicks with any button other than the left one are ignored.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
      If (e.Button <> Windows.Forms.MouseButtons.Left) Then Return EH_ObjectResponse.Ignore

      Dim dlg As New EH_NotesEditor
      dlg.txtNotes.Text = m_Text

      EH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
      Dim rc As DialogResult = dlg.ShowDialog()
      If rc = Windows.Forms.DialogResult.OK Then
        m_Text = dlg.txtNotes.Text
        sender.Regen()
      End If
      dlg.Dispose()

      Return EH_ObjectResponse.HandledButNoCaptureRequired
    End Function
    Public Overrides Function RespondToMouseDown(ByVal sender As Grasshopper.GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As EH_ObjectResponse
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          ' Builds border regions 6 units wide around the current box. A left press inside one
          ' starts a resize with a 20 by 20 minimum and captures the mouse, so later moves and the
          ' release come back to this object.
          Dim borders As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Attributes.BoundingBox, 6)
          For Each b As EH_BorderComponent In borders
            If (b.Region.Contains(e.CanvasLocation) = True) Then
              m_Size_Border = New EH_ResizeBorderComponent(b)
              m_Size_Border.Setup(Attributes, e.CanvasLocation, New Size(20, 20))
              Return EH_ObjectResponse.Capture
            End If
          Next
      End Select

      Return EH_ObjectResponse.Ignore
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As EH_ObjectResponse
      ' Capture is released only when a resize was in progress.
      If (m_Size_Border IsNot Nothing) Then
        m_Size_Border = Nothing
        Return EH_ObjectResponse.Release
      End If
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As EH_ObjectResponse
      Select Case e.Button
        Case Windows.Forms.MouseButtons.None
          ' With no button held, the cursor follows the border under the pointer. A region with
          ' index None counts as not handled, so other objects still get the event.
          Dim borders As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Attributes.BoundingBox, 6)
          For Each b As EH_BorderComponent In borders
            If (b.Region.Contains(e.CanvasLocation) = True) Then
              sender.Cursor = b.Size_Cursor
              If (b.Index = EH_BorderIndex.None) Then Return EH_ObjectResponse.Ignore
              Return EH_ObjectResponse.HandledButNoCaptureRequired
            End If
          Next
          Return EH_ObjectResponse.Ignore
        Case Windows.Forms.MouseButtons.Left
          ' A left drag with no resize in progress falls through without handling the event.
          If (m_Size_Border IsNot Nothing) Then
            Dim pivot_out As PointF
            Dim bbox_out As RectangleF
            ' Solve returns the new box and pivot for the cursor position. Both are stored, and
            ' the layout is expired so that Layout_Internal rebuilds the content box and the
            ' cached drawing box.
            m_Size_Border.Solve(e.CanvasLocation, bbox_out, pivot_out)
            Attributes.Pivot = pivot_out
            Attributes.BoundingBox = bbox_out

            Attributes.ExpireLayout()
            sender.Regen()

            Return EH_ObjectResponse.Ignore
          End If
          Exit Select
      End Select
    End Function

    ''' <summary>
    ''' Set only between a left press on a border and the next mouse up.
    ''' </summary>
    Protected m_Size_Border As EH_ResizeBorderComponent

#End Region

#Region "help"

    ''' <summary>
    ''' Builds the help page for this object through the HTML formatter.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim helper As EH_HtmlFormatter = New EH_HtmlFormatter(Me)
      helper.Title = "Post-It notes"
      helper.Description = "A Note is like a Post-It sticker. It is an inactive object that allows you to add little remarks or explanations to a Definition. You can change the text through the menu or by double-clicking the note surface. <BR> " & ASSERT_Util.lf & _
                           "Notes can be resized along all edges."
      helper.ContactURI = "notes.contact@plugin.example"
      Return helper.HtmlFormat
    End Function
#End Region

  End Class

End Namespace
