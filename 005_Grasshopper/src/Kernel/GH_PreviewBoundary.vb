' Holds a closed outline in point coordinates and answers whether a document object's attribute
' bounds fall inside it. Both ways of building it make a GraphicsPath from the points, close it,
' and keep its bounding rectangle and a Region made from it. The rectangle gives a cheap rejection
' test before the Region test runs. Only the raw points are serialized, and Read rebuilds the
' limits and region from them.
Imports System.Drawing.Drawing2D
Imports GH_IO.Serialization
Imports System.Drawing

Namespace Grasshopper.Kernel
  Public Class GH_PreviewBoundary


    Implements GH_IO.GH_ISerializable

#Region " Members "
    Private _points As PointF()
    Private _boundary As Region
    Private _limits As RectangleF
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The outline is added as a cardinal spline with tension 0.5. The path is disposed once the
    ''' bounds and Region have been taken from it.
    ''' </summary>
    Public Sub New(ByVal outline As PointF())
      _points = outline
      Using _path As New GraphicsPath()
        _path.AddCurve(outline, 0.5F)
        _path.CloseFigure()
        _limits = _path.GetBounds()
        _boundary = New Region(_path)
      End Using
    End Sub
    ''' <summary>
    ''' Leaves every field empty for Read to fill; Limits is then an empty rectangle.
    ''' </summary>
    Friend Sub New()
      _points = Nothing
      _boundary = Nothing
      _limits = Nothing
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Points As PointF()
      Get
        Return _points
      End Get
    End Property
    Public ReadOnly Property Boundary As Region
      Get
        Return _boundary
      End Get
    End Property
    Public ReadOnly Property Limits As RectangleF
      Get
        Return _limits
      End Get
    End Property

    ''' <summary>
    ''' An object with no attributes counts as visible. Otherwise its bounds must pass both the
    ''' rectangle test and the region test.
    ''' </summary>
    Public Function IsVisible(ByVal obj As IGH_DocumentObject) As Boolean
      Dim atts As IGH_Attributes
      Dim bnds As RectangleF

      atts = obj.Attributes
      If (atts Is Nothing) Then Return True
      bnds = atts.Bounds
      If (Limits.IntersectsWith(bnds) = False) Then Return False

      Return Boundary.IsVisible(atts.Bounds)
    End Function

#End Region

#Region " IO "

    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      Dim i As Integer
      writer.SetInt32("PointCount", Points.Length)
      For i = 0 To Points.Length - 1
        writer.SetDrawingPointF("P", i, Points(i))
      Next
      Return True
    End Function
    ''' <summary>
    ''' Rebuilds the path from straight segments between the stored points, not a spline. A boundary
    ''' that was read back can therefore differ from one made by the public constructor.
    ''' </summary>
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Dim i, count As Integer
      Dim pts As PointF(), pth As GraphicsPath

      count = reader.GetInt32("PointCount")
      pts = New PointF(0 To count - 1) {}

      For i = 0 To count - 1
        pts(i) = reader.GetDrawingPointF("P", i)
      Next

      pth = New GraphicsPath()
      pth.AddLines(pts)
      pth.CloseFigure()

      _points = pts
      _limits = pth.GetBounds()
      _boundary = New Region(pth)
      pth.Dispose()
      Return True
    End Function
#End Region

  End Class

End Namespace
