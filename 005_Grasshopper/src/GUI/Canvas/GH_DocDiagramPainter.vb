Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' Paints a small overview picture of document objects: their boxes and the wires between them,
  ''' scaled to fit a bitmap of a given size.
  ''' </summary>
  Public Class GH_DocDiagramPainter
    Private m_image As Bitmap
    Private m_zoom As Single = 1.0F
    Private m_origin As PointF
    Private m_offset As PointF

    ''' <summary>When set, every object is painted as unselected.</summary>
    Public Property IgnoreSelectedStates As Boolean

    ''' <summary>The painted picture, or Nothing before the first paint or when there was nothing to paint.</summary>
    Public ReadOnly Property Image As Bitmap
      Get
        Return m_image
      End Get
    End Property

    Public ReadOnly Property Size As Size
      Get
        If m_image Is Nothing Then Return Size.Empty
        Return m_image.Size
      End Get
    End Property

    ''' <summary>Picture pixels per canvas unit.</summary>
    Public ReadOnly Property Zoom As Single
      Get
        Return m_zoom
      End Get
    End Property

    ''' <summary>Maps a canvas point into the picture.</summary>
    Public Function MapPoint(ByVal point As PointF) As PointF
      Return New PointF(m_offset.X + (point.X - m_origin.X) * m_zoom, m_offset.Y + (point.Y - m_origin.Y) * m_zoom)
    End Function
    ''' <summary>Maps a picture point back onto the canvas.</summary>
    Public Function UnmapPoint(ByVal point As Point) As Point
      Return Point.Round(New PointF(m_origin.X + (point.X - m_offset.X) / m_zoom, m_origin.Y + (point.Y - m_offset.Y) / m_zoom))
    End Function
    ''' <summary>Maps a canvas rectangle into the picture.</summary>
    Public Function MapRectangle(ByVal region As Rectangle) As Rectangle
      Dim a As PointF = MapPoint(region.Location)
      Return Rectangle.Round(New RectangleF(a.X, a.Y, region.Width * m_zoom, region.Height * m_zoom))
    End Function

    ''' <summary>
    ''' Paints the objects into a width by height picture, keeping padding canvas units free around
    ''' them. Returns False when no object has attributes.
    ''' </summary>
    Public Function PaintDiagram(ByVal objects As IEnumerable(Of IGH_DocumentObject), ByVal width As Integer, ByVal height As Integer, ByVal padding As Integer) As Boolean
      m_image = Nothing
      If objects Is Nothing OrElse width <= 0 OrElse height <= 0 Then Return False

      Dim extents As RectangleF = RectangleF.Empty
      Dim any As Boolean = False
      For Each obj As IGH_DocumentObject In objects
        If obj Is Nothing OrElse obj.Attributes Is Nothing Then Continue For
        If any Then
          extents = RectangleF.Union(extents, obj.Attributes.Bounds)
        Else
          extents = obj.Attributes.Bounds
          any = True
        End If
      Next
      If Not any Then Return False

      extents.Inflate(padding, padding)
      m_zoom = Math.Min(width / Math.Max(extents.Width, 1.0F), height / Math.Max(extents.Height, 1.0F))
      m_origin = extents.Location
      m_offset = New PointF(0.5F * (width - extents.Width * m_zoom), 0.5F * (height - extents.Height * m_zoom))

      Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
      Using g As Graphics = Graphics.FromImage(bmp)
        g.SmoothingMode = SmoothingMode.HighQuality
        g.Clear(Color.FromArgb(212, 208, 200))

        Using wire As New Pen(Color.FromArgb(120, Color.Black), 1.0F)
          For Each obj As IGH_DocumentObject In objects
            If obj Is Nothing OrElse obj.Attributes Is Nothing Then Continue For
            For Each param As IGH_Param In InputParams(obj)
              For Each source As IGH_Param In param.Sources
                If source.Attributes Is Nothing Then Continue For
                g.DrawLine(wire, MapPoint(source.Attributes.OutputGrip), MapPoint(param.Attributes.InputGrip))
              Next
            Next
          Next
        End Using

        For Each obj As IGH_DocumentObject In objects
          If obj Is Nothing OrElse obj.Attributes Is Nothing Then Continue For
          Dim box As RectangleF = obj.Attributes.Bounds
          Dim a As PointF = MapPoint(box.Location)
          Dim rec As New RectangleF(a.X, a.Y, Math.Max(box.Width * m_zoom, 1.0F), Math.Max(box.Height * m_zoom, 1.0F))
          Dim selected As Boolean = obj.Attributes.Selected AndAlso Not IgnoreSelectedStates
          Dim style As GH_PaletteStyle = GH_Skin.GetPalette(GH_Palette.Normal, selected)
          Using fill As New SolidBrush(style.Fill), edge As New Pen(style.Edge)
            g.FillRectangle(fill, rec)
            g.DrawRectangle(edge, rec.X, rec.Y, rec.Width, rec.Height)
          End Using
        Next
      End Using

      m_image = bmp
      Return True
    End Function

    Private Shared Function InputParams(ByVal obj As IGH_DocumentObject) As IEnumerable(Of IGH_Param)
      If TypeOf obj Is IGH_Component Then Return DirectCast(obj, IGH_Component).Params.Input
      If TypeOf obj Is IGH_Param Then Return New IGH_Param() {DirectCast(obj, IGH_Param)}
      Return New IGH_Param() {}
    End Function
  End Class
End Namespace
