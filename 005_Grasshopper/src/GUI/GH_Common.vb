' Holds two drawing helpers. The first is a triangle with three 3D corners and a colour per
' corner; it precomputes a centroid, a unit normal and an averaged colour, and can be copied
' through a transform. The second is a shared routine that replaces a control's buffered graphics
' with a new allocation covering a region. Depth reports the largest corner Z.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Grasshopper.GUI.Base
Imports System.Windows.Forms

Imports Grasshopper.Kernel

Imports Grasshopper.Kernel.Types
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI

  <Obsolete("This class will dissappear soon, do not use it.")> _
  Public Class GH_Triangle
    Public [m_p0], [m_p1], [m_p2], [m_pm] As Rhino.Geometry.Point3d
    Public [m_n] As Rhino.Geometry.Vector3d
    Public [m_c0], [m_c1], [m_c2], [m_cm] As Color

    ''' <summary>
    ''' Used only by Transform, which fills every field directly.
    ''' </summary>
    Private Sub New()
    End Sub
    Public Sub New(ByVal p0 As Rhino.Geometry.Point3d, ByVal p1 As Rhino.Geometry.Point3d, ByVal p2 As Rhino.Geometry.Point3d, ByVal c0 As Color, ByVal c1 As Color, ByVal c2 As Color)
      m_p0 = p0
      m_p1 = p1
      m_p2 = p2
      ' Centroid; for example, corners (0,0,0), (3,0,0) and (0,3,0) give (1,1,0).
      m_pm = (p0 + p1 + p2) / 3.0
      ' With the example corners, (0,3,0)×(3,0,0) is (0,0,-9), which unitizes to (0,0,-1) and is
      ' flipped to (0,0,1).
      m_n = Rhino.Geometry.Vector3d.CrossProduct(p2 - p0, p1 - p0)
      m_n.Unitize()
      m_n *= -1.0
      m_c0 = c0
      m_c1 = c1
      m_c2 = c2
      ' Each channel is averaged after CInt widening, so the sum is not kept in a Byte. Alphas
      ' 255, 255 and 0 give 170, which goes through GH_ColourCube.Clip.
      m_cm = Color.FromArgb(GH_ColourCube.Clip((CInt(c0.A) + c1.A + c2.A) / 3.0), GH_ColourCube.Clip((CInt(c0.R) + c1.R + c2.R) / 3.0), GH_ColourCube.Clip((CInt(c0.G) + c1.G + c2.G) / 3.0), GH_ColourCube.Clip((CInt(c0.B) + c1.B + c2.B) / 3.0))
    End Sub


    Public ReadOnly Property P0() As Rhino.Geometry.Point3d
      Get
        Return m_p0
      End Get
    End Property
    Public ReadOnly Property P1() As Rhino.Geometry.Point3d
      Get
        Return m_p1
      End Get
    End Property
    Public ReadOnly Property P2() As Rhino.Geometry.Point3d
      Get
        Return m_p2
      End Get
    End Property
    Public ReadOnly Property PM() As Rhino.Geometry.Point3d
      Get
        Return m_pm
      End Get
    End Property

    Public ReadOnly Property Normal() As Rhino.Geometry.Vector3d
      Get
        Return m_n
      End Get
    End Property

    Public ReadOnly Property C0() As Color
      Get
        Return m_c0
      End Get
    End Property
    Public ReadOnly Property C1() As Color
      Get
        Return m_c1
      End Get
    End Property
    Public ReadOnly Property C2() As Color
      Get
        Return m_c2
      End Get
    End Property
    Public ReadOnly Property CM() As Color
      Get
        Return m_cm
      End Get
    End Property

    Public ReadOnly Property Depth() As Double
      Get
        Return Math.Max(Math.Max(m_p0.Z, m_p1.Z), m_p2.Z)
      End Get
    End Property

    ''' <summary>
    ''' Returns a new triangle and leaves this one untouched. Corners, centroid and normal are
    ''' transformed by the same matrix, while colours are copied as they are.
    ''' </summary>
    Public Function Transform(ByVal matrix As Rhino.Geometry.Transform) As GH_Triangle
      Dim p As New GH_Triangle()
      p.m_p0 = Me.m_p0
      p.m_p1 = Me.m_p1
      p.m_p2 = Me.m_p2
      p.m_pm = Me.m_pm
      p.m_n = Me.m_n
      p.m_p0.Transform(matrix)
      p.m_p1.Transform(matrix)
      p.m_p2.Transform(matrix)
      p.m_pm.Transform(matrix)
      p.m_n.Transform(matrix)
      p.m_c0 = Me.m_c0
      p.m_c1 = Me.m_c1
      p.m_c2 = Me.m_c2
      p.m_cm = Me.m_cm
      Return p
    End Function
  End Class


  <Obsolete("This class is no longer used and will be removed soon")> _
  Public NotInheritable Class GH_DoubleBuffer
    Private Sub New()
    End Sub

    Public Shared Function Create(ByVal sender As Control, ByRef pGraphics As BufferedGraphics, ByRef pBuffer As BufferedGraphicsContext, ByVal Region As Rectangle) As GH_DoubleBufferResult
      ' The old buffer is disposed before the region is checked, so pGraphics is Nothing when
      ' InvalidClientArea is returned.
      If pGraphics IsNot Nothing Then pGraphics.Dispose() : pGraphics = Nothing
      If Region.Height < 2 Then Return GH_DoubleBufferResult.InvalidClientArea
      If Region.Width < 2 Then Return GH_DoubleBufferResult.InvalidClientArea

      pBuffer = BufferedGraphicsManager.Current
      ' Allocates from the application's current buffer context onto a new Graphics created from
      ' sender.
      pGraphics = pBuffer.Allocate(sender.CreateGraphics, Region)

      Return GH_DoubleBufferResult.Success
    End Function

  End Class

End Namespace
