' Defines an abstract equation fragment that keeps a measured size and a top-left pivot, and a
' concrete fragment that draws one text string. A caller runs Layout with a font to fill the size,
' then Position to set the pivot from a baseline point, then Render, which draws into the Bounds
' built from pivot and size. Position reads the size that Layout stored, so the calls must come in
' that order.
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Equations

  Public MustInherit Class GH_EquationFragment
    Implements IGH_EquationFragment

    ''' <summary>
    ''' Filled in by Layout in subclasses; Bounds and the text fragment's Position read it, so it
    ''' stays empty until Layout has run.
    ''' </summary>
    Protected m_size As SizeF
    ''' <summary>
    ''' Top-left corner of the fragment, used as the origin of Bounds.
    ''' </summary>
    Protected m_pivot As PointF

    Public MustOverride ReadOnly Property Name As String Implements IGH_EquationFragment.Name
    Public MustOverride ReadOnly Property Description As String Implements IGH_EquationFragment.Description
    Public MustOverride Function Layout(font As Font) As Boolean Implements IGH_EquationFragment.Layout
    Public Overridable ReadOnly Property Icon As Bitmap Implements IGH_EquationFragment.Icon
      Get
        Return Nothing
      End Get
    End Property

    Public Overridable Property Pivot As PointF Implements IGH_EquationFragment.Pivot
      Get
        Return m_pivot
      End Get
      Set(ByVal value As PointF)
        m_pivot = value
      End Set
    End Property
    Public Overridable ReadOnly Property Size As SizeF Implements IGH_EquationFragment.Size
      Get
        Return m_size
      End Get
    End Property
    ''' <summary>
    ''' Built from the overridable Pivot and Size properties, so a subclass that overrides either
    ''' one also changes the bounds.
    ''' </summary>
    Public ReadOnly Property Bounds As RectangleF Implements IGH_EquationFragment.Bounds
      Get
        Return New RectangleF(Me.Pivot, Me.Size)
      End Get
    End Property
    Public MustOverride Function Position(location As PointF) As Boolean Implements IGH_EquationFragment.Position
    Public MustOverride Sub Render(graphics As Graphics, font As Font, colour As Color) Implements IGH_EquationFragment.Render
    Public MustOverride Function ToExpression() As String Implements IGH_EquationFragment.ToExpression

  End Class

  Public Class GH_TextFragment
    Inherits GH_EquationFragment

    Private m_text As String
    Public Sub New()
      MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Block"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "A single text block in an equation"
      End Get
    End Property

    Public Property Text As String
      Get
        Return m_text
      End Get
      Set(ByVal value As String)
        m_text = value
      End Set
    End Property

    Public Overrides Function Layout(font As System.Drawing.Font) As Boolean
      If String.IsNullOrEmpty(m_text) Then
        ' Null or empty text still gets a square placeholder two font sizes wide, e.g. a 10 pt
        ' font gives 20 x 20, so an empty block keeps a footprint in the layout.
        m_size = New SizeF(font.SizeInPoints * 2, font.SizeInPoints * 2)
      Else
        m_size = GH_FontServer.MeasureString(m_text, font)
      End If
      Return True
    End Function

    Public Overrides Function Position(location As System.Drawing.PointF) As Boolean
      ' The location is taken as the bottom-left (baseline) corner, and the pivot is raised by the
      ' measured height; if Layout has not run, the height is zero and the pivot equals the
      ' location.
      m_pivot.X = location.X
      m_pivot.Y = location.Y - m_size.Height
      Return True
    End Function

    Public Overrides Sub Render(graphics As System.Drawing.Graphics, font As System.Drawing.Font, colour As System.Drawing.Color)
      ' Empty text draws nothing, so the placeholder area stays blank.
      If String.IsNullOrEmpty(m_text) Then Return
      Dim brush As New SolidBrush(colour)
      graphics.DrawString(m_text, font, brush, Me.Bounds, GH_TextRenderingConstants.CenterCenter)
      brush.Dispose()
    End Sub

    Public Overrides Function ToExpression() As String
      ' Null text gives an empty expression instead of Nothing.
      If m_text Is Nothing Then Return String.Empty
      Return m_text
    End Function

  End Class

End Namespace
