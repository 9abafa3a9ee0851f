' A dialog for choosing the tile size, zoom, output path and background colour of a
' high-resolution export. Tile size and colour are read from the settings server when the form is
' created, and zoom and path are read on Load. Callers read the choices through the read-only
' properties. Nothing in this class calls StorePersistentSettings, so choices persist only when a
' caller invokes it.
Imports Grasshopper.GUI.Colours
Imports Grasshopper.Kernel

Imports Grasshopper.Plugin

Namespace Grasshopper.GUI
Public Class EH_HiResExportForm

    ''' <summary>
    ''' Holds a preset key, not a width. TileSize turns it into dimensions, and each Paint handler
    ''' compares it to decide which panel is highlighted.
    ''' </summary>
    Protected m_tilesize As Int32 = EH_InstanceServer.SettingsServer.GetValue("HiResSize", 1000)
    Protected m_colour As Drawing.Color = EH_InstanceServer.SettingsServer.GetValue("HiResColor", Drawing.Color.White)

    Private Sub EH_HiResExportForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
        ' Zoom and path come from the settings on Load, unlike tile size and colour, which come
        ' from the field initialisers.
        sldZoom.Value = EH_InstanceServer.SettingsServer.GetValue("HiResZoom", 2.0)
        pthFile.Path = EH_InstanceServer.SettingsServer.GetValue("HiResPath", String.Empty)
    End Sub
    Public Sub StorePersistentSettings()
        EH_InstanceServer.SettingsServer.SetValue("HiResSize", m_tilesize)
        EH_InstanceServer.SettingsServer.SetValue("HiResColor", m_colour)
        EH_InstanceServer.SettingsServer.SetValue("HiResZoom", sldZoom.Value)
        EH_InstanceServer.SettingsServer.SetValue("HiResPath", pthFile.Path)
    End Sub
    ''' <summary>
    ''' Maps the preset key to pixel dimensions. The key 800 gives a non-square 800x600 tile. Any
    ''' unlisted stored value, such as 640, falls through to a square tile of 640x640.
    ''' </summary>
    Public ReadOnly Property TileSize() As System.Drawing.Size
        Get
            Select Case m_tilesize
                Case 1000
                    Return New System.Drawing.Size(1000, 1000)
                Case 800
                    Return New System.Drawing.Size(800, 600)
                Case 500
                    Return New System.Drawing.Size(500, 500)
                Case Else
                    Return New System.Drawing.Size(m_tilesize, m_tilesize)
            End Select
        End Get
    End Property

    Public ReadOnly Property ZoomFactor() As Single
        Get
            Return sldZoom.ValueF
        End Get
    End Property

    Public ReadOnly Property FilePath() As String
        Get
            Return pthFile.Path
        End Get
    End Property

    Public ReadOnly Property BGColor() As System.Drawing.Color
        Get
            Return m_colour
        End Get
    End Property

    ''' <summary>
    ''' Each size panel only changes the key. The refresh lets the Paint handlers redraw the
    ''' highlight from m_tilesize.
    ''' </summary>
    Private Sub pnl1000_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnl1000.MouseDown
        m_tilesize = 1000
        tblSizes.Refresh()
    End Sub

    Private Sub pnl800_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnl800.MouseDown
        m_tilesize = 800
        tblSizes.Refresh()
    End Sub

    Private Sub pnl500_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnl500.MouseDown
        m_tilesize = 500
        tblSizes.Refresh()
    End Sub

    Private Sub pnlColor_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlColor.MouseDown

        ' The picker is shown in a dropdown at the cursor. There is no confirm step: each
        ' ColourChanged event writes straight into m_colour.
        Dim tstrip As New ToolStripDropDown
        Dim p_ColorPicker As New EH_ColourPicker
        p_ColorPicker.ChannelSliders = True
        p_ColorPicker.SetColour(m_colour, True)
        p_ColorPicker.BackColor = Drawing.SystemColors.Window
        p_ColorPicker.FieldOffsetX = 10
        p_ColorPicker.FieldOffsetY = 10
        p_ColorPicker.FieldSize = 100
        p_ColorPicker.Size = p_ColorPicker.DesiredSize
        AddHandler p_ColorPicker.ColourChanged, AddressOf ColourPicker_ColourChanged

        EH_DefinitionObject.Menu_AppendGenericCustomItem(tstrip, p_ColorPicker, Nothing, True, 300, True)
        tstrip.Show(Windows.Forms.Cursor.Position)

    End Sub

    ''' <summary>
    ''' Runs on every change while the user drags in the picker. It repaints the swatch so it shows
    ''' the new colour at once.
    ''' </summary>
    Private Sub ColourPicker_ColourChanged(ByVal sender As EH_ColourPicker, ByVal e As EH_ColourPickerEventArgs)
        m_colour = e.NewColour
        pnlColor.Refresh()
    End Sub

    Private Sub pnl1000_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnl1000.Paint
        PaintTileIcon(e.Graphics, pnl1000.ClientRectangle, My.Resources.HiRes_1000x1000, m_tilesize = 1000)
    End Sub

    Private Sub pnl800_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnl800.Paint
        PaintTileIcon(e.Graphics, pnl800.ClientRectangle, My.Resources.HiRes_800x600, m_tilesize = 800)
    End Sub

    Private Sub pnl500_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnl500.Paint
        PaintTileIcon(e.Graphics, pnl500.ClientRectangle, My.Resources.HiRes_500x500, m_tilesize = 500)
    End Sub

    ''' <summary>
    ''' Clears to light blue when selected and to the form's back colour otherwise, then centres the
    ''' image. For example, a 100-wide panel at X 0 with a 64-wide image gives 50 - 32 = 18.
    ''' </summary>
    Private Sub PaintTileIcon(ByVal g As System.Drawing.Graphics, ByVal rec As System.Drawing.Rectangle, ByVal image As Drawing.Image, ByVal selected As Boolean)
        If (selected) Then
            g.Clear(Drawing.Color.LightBlue)
        Else
            g.Clear(MyBase.BackColor)
        End If
        Dim width As Int32 = image.Width
        Dim height As Int32 = image.Height
        g.DrawImage(image, CInt(rec.X + 0.5 * rec.Width - 0.5 * width), CInt(rec.Y + 0.5 * rec.Height - 0.5 * height), width, height)
        ' My.Resources returns a new image on each access, so the caller's copy is disposed here
        ' after drawing.
        image.Dispose()
        If (selected) Then
            ' DrawRectangle covers width+1 by height+1 pixels. Shrinking by one keeps the right
            ' and bottom edges of the outline inside the panel.
            rec.Width -= 1
            rec.Height -= 1
            g.DrawRectangle(Pens.Black, rec)
        End If
    End Sub

    Private Sub pnlColor_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlColor.Paint
        ' The tiled checkerboard is drawn first so that a translucent m_colour, filled on top,
        ' shows its alpha against it.
        Dim tbg As Drawing.Bitmap = My.Resources.Alpha_Background
        Dim tbrush As New TextureBrush(tbg, Drawing2D.WrapMode.Tile)
        e.Graphics.FillRectangle(tbrush, pnlColor.ClientRectangle)
        tbrush.Dispose()
        tbg.Dispose()
        Dim brush As New SolidBrush(m_colour)
        e.Graphics.FillRectangle(brush, pnlColor.ClientRectangle)
        brush.Dispose()
    End Sub
End Class
End Namespace
