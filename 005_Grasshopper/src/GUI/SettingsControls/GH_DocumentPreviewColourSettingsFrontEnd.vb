' Shows and edits the unselected and selected preview colours of the document currently open on
' the editor canvas. On load it subscribes to the canvas's document switches and rebinds to each
' new document through SetActiveDocument, which moves the SettingsChanged subscription from the
' old document to the new one. A right-click opens a colour-picker menu that sets a swatch; the
' swatch's ColourChanged handler then writes the colour to the document and redraws previews.
' Preview setting changes made on the document flow back into the swatches.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Rhino.UI


Namespace Grasshopper.GUI.SettingsControls
Public Class GH_DocumentPreviewColourSettingsFrontEnd
    Inherits Windows.Forms.UserControl

    ''' <summary>
    ''' The bound document, or Nothing when no document is open, in which case both swatches are
    ''' grey, disabled and drawn blurred.
    ''' </summary>
    Private m_document As GH_Document

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' With no editor, both swatches are hidden and no handlers are attached.
    ''' </summary>
    Private Sub GH_PreviewColourSettingsFrontEnd_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If Instances.DocumentEditor Is Nothing Then
            NormalPreview.Visible = False
            SelectedPreview.Visible = False
            Return
        End If

        Dim canvas As GH_Canvas = Instances.DocumentEditor.Canvas
        AddHandler canvas.DocumentChanged, AddressOf CanvasDocumentChanged
        SetActiveDocument(canvas.Document)
    End Sub

    ''' <summary>
    ''' Removes both subscriptions so the canvas and the bound document no longer call back into
    ''' this control once its window is gone.
    ''' </summary>
    Private Sub GH_DocumentPreviewColourSettingsFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed

        If (m_document IsNot Nothing) Then RemoveHandler m_document.SettingsChanged, AddressOf DocumentSettingsChanged
        m_document = Nothing

        If Instances.DocumentEditor Is Nothing Then Return
        RemoveHandler Instances.DocumentEditor.Canvas.DocumentChanged, AddressOf CanvasDocumentChanged
    End Sub

    Private Sub CanvasDocumentChanged(sender As GH_Canvas, e As GH_CanvasDocumentChangedEventArgs)
        SetActiveDocument(e.NewDocument)
    End Sub

    ''' <summary>
    ''' The old document's handler must be removed before m_document is overwritten; otherwise the
    ''' previous document would keep updating these swatches after a switch.
    ''' </summary>
    Private Sub SetActiveDocument(doc As GH_Document)
        If (m_document IsNot Nothing) Then RemoveHandler m_document.SettingsChanged, AddressOf DocumentSettingsChanged

        m_document = doc
        If (m_document Is Nothing) Then
            NormalPreview.Colour = Color.Gray
            SelectedPreview.Colour = Color.Gray

            NormalPreview.Enabled = False
            SelectedPreview.Enabled = False
        Else
            NormalPreview.Colour = m_document.PreviewColour
            SelectedPreview.Colour = m_document.PreviewColourSelected

            NormalPreview.Enabled = True
            SelectedPreview.Enabled = True

            AddHandler m_document.SettingsChanged, AddressOf DocumentSettingsChanged
        End If
    End Sub

    ''' <summary>
    ''' Only the Preview kind matters here, and colours are read from e.Document rather than from
    ''' m_document.
    ''' </summary>
    Private Sub DocumentSettingsChanged(sender As Object, e As GH_DocSettingsEventArgs)

        If e.Kind = GH_DocumentSettings.Preview Then
            NormalPreview.Colour = e.Document.PreviewColour
            SelectedPreview.Colour = e.Document.PreviewColourSelected
        End If
    End Sub

    ''' <summary>
    ''' Runs for both swatches; the image is blurred only while no document is bound.
    ''' </summary>
    Private Sub Preview_MaterialImagePostPaint(image As Drawing.Bitmap) Handles NormalPreview.MaterialImagePostPaint, SelectedPreview.MaterialImagePostPaint
        If (m_document Is Nothing) Then
            Dim temp As GH_MemoryBitmap = New GH_MemoryBitmap(image)
            temp.Filter_Blur(3)
            temp.Release(True)
        End If
    End Sub

    ''' <summary>
    ''' The menu opens only on a right-click and only while a document is bound; the picker starts
    ''' at the document's current colour.
    ''' </summary>
    Private Sub NormalPreview_MouseDown(sender As Object, e As MouseEventArgs) Handles NormalPreview.MouseDown
        If (e.Button = MouseButtons.Right AndAlso
           m_document IsNot Nothing) Then

            Dim menu As New Windows.Forms.ToolStripDropDown
            GH_DocumentObject.Menu_AppendItem(menu, "Unselected Geometry")
            GH_DocumentObject.Menu_AppendColourPicker(menu, m_document.PreviewColour, AddressOf Menu_NormalColourChanged)
            menu.Show(NormalPreview, e.Location)
        End If
    End Sub

    Private Sub SelectedPreview_MouseDown(sender As Object, e As MouseEventArgs) Handles SelectedPreview.MouseDown
        If (e.Button = MouseButtons.Right AndAlso
           m_document IsNot Nothing) Then

            Dim menu As New Windows.Forms.ToolStripDropDown
            GH_DocumentObject.Menu_AppendItem(menu, "Selected Geometry")
            GH_DocumentObject.Menu_AppendColourPicker(menu, m_document.PreviewColourSelected, AddressOf Menu_SelectedColourChanged)
            menu.Show(SelectedPreview, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' Only updates the swatch; the document itself is changed in NormalPreview_ColourChanged.
    ''' </summary>
    Private Sub Menu_NormalColourChanged(sender As GH_ColourPicker, e As EventArgs)

        NormalPreview.Colour = sender.Colour
    End Sub

    Private Sub Menu_SelectedColourChanged(sender As GH_ColourPicker, e As EventArgs)

        SelectedPreview.Colour = sender.Colour
    End Sub

    ''' <summary>
    ''' Stores the swatch colour on the document and redraws previews; does nothing while no
    ''' document is bound.
    ''' </summary>
    Private Sub NormalPreview_ColourChanged(sender As Object, e As EventArgs) Handles NormalPreview.ColourChanged

        If m_document IsNot Nothing Then
            m_document.PreviewColour = NormalPreview.Colour
            m_document.RedrawPreviews(True)
        End If
    End Sub

    Private Sub SelectedPreview_ColourChanged(sender As Object, e As EventArgs) Handles SelectedPreview.ColourChanged

        If m_document IsNot Nothing Then
            m_document.PreviewColourSelected = SelectedPreview.Colour
            m_document.RedrawPreviews(True)
        End If
    End Sub

    ''' <summary>
    ''' Centres a square swatch of scaled size UiAdjust(100) in the left panel. With no scaling and
    ''' a 240×180 panel, x = 120 − 50 = 70 and y = 90 − 50 = 40. CInt rounds halves to even, so a
    ''' width of 241 gives 120.
    ''' </summary>
    Private Sub PanelLeft_ClientSizeChanged(sender As Object, e As EventArgs) Handles PanelLeft.ClientSizeChanged
        Dim half_width As Integer = CInt(PanelLeft.ClientSize.Width / 2)
        Dim half_height As Integer = CInt(PanelLeft.ClientSize.Height / 2)

        Dim x As Integer = half_width - UiAdjust(50)
        Dim y As Integer = half_height - UiAdjust(50)

        NormalPreview.SetBounds(x, y, UiAdjust(100), UiAdjust(100))
    End Sub

    ''' <summary>
    ''' Same centring as the left panel, applied to the selected-geometry swatch.
    ''' </summary>
    Private Sub PanelRight_ClientSizeChanged(sender As Object, e As EventArgs) Handles PanelRight.ClientSizeChanged
        Dim half_width As Integer = CInt(PanelRight.ClientSize.Width / 2)
        Dim half_height As Integer = CInt(PanelRight.ClientSize.Height / 2)

        Dim x As Integer = half_width - UiAdjust(50)
        Dim y As Integer = half_height - UiAdjust(50)

        SelectedPreview.SetBounds(x, y, UiAdjust(100), UiAdjust(100))
    End Sub

End Class
End Namespace
