' Draws the power curve y = t^pow, where a single grip chooses the exponent so that the curve
' passes through it. UpdateEquation turns the grip position into pow through a logarithm and snaps
' the edge cases to infinities. ValueAt evaluates the exponent and handles those special values
' explicitly.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.BehaviorEngine
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Graphs


  Public Class GH_PowerGraph
    Inherits GH_AbstractGraph

    Private pow As Double = 1.0
    Private Gx As Double = 0.5
    Private Gy As Double = 0.5

    Public Sub New()
      MyBase.New("Power", "Power function distribution")
    End Sub

    Protected Overloads Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph

      Dim dup As New GH_PowerGraph()

      dup.pow = pow
      dup.Gx = Gx
      dup.Gy = Gy

      Return dup

    End Function

    ''' <summary>
    ''' The special exponents are resolved before the general power. Zero gives a constant 1, and
    ''' the infinite exponents give step functions: +∞ is 0 below t=1 and 1 from there on, while -∞
    ''' is 0 up to t=0 and 1 above it. NaN gives 0.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double

      If pow = 0.0 Then
        Return 1.0
      End If

      If pow = 1.0 Then
        Return t
      End If

      If Double.IsPositiveInfinity(pow) Then
        If t < 1.0 Then Return 0.0
        Return 1.0
      End If

      If Double.IsNegativeInfinity(pow) Then
        If 0.0 >= t Then Return 0.0
        Return 1.0
      End If

      If Double.IsNaN(pow) Then
        Return 0.0
      End If

      Return t ^ pow

    End Function

    Protected Overrides Sub CreateGrips()
      ClearGrips()
      AddGrip(New GH_GraphGrip(Gx, Gy))
    End Sub
    ''' <summary>
    ''' The exponent is pow = log(Gy)/log(Gx). Example: the grip (0.25,0.5) gives 0.5, a square-root
    ''' curve. A grip on the diagonal gives 1, a grip on the left or top edge gives -∞, and a grip
    ''' on the right or bottom edge gives +∞. The diagonal check runs first, so (0,0) and (1,1) both
    ''' give 1.
    ''' </summary>
    Protected Overrides Sub UpdateEquation()
      Gx = Grips(0).X
      Gy = Grips(0).Y

      If Gx = Gy Then
        pow = 1.0
        Return
      End If

      If Gx = 0.0 Or Gy = 1.0 Then
        pow = Double.NegativeInfinity
        Return
      End If

      If Gx = 1.0 Or Gy = 0.0 Then
        pow = Double.PositiveInfinity
        Return
      End If

      pow = System.Math.Log(Gy, Gx)

    End Sub

    ''' <summary>
    ''' Infinite and NaN exponents count as invalid even though ValueAt still returns step or zero
    ''' values for them.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If Double.IsInfinity(pow) Then Return False
        If Double.IsNaN(pow) Then Return False
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{AC3E5C39-06E7-4c49-8906-2B02418A924C}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Power_16x16
      End Get
    End Property
    ''' <summary>
    ''' The exponent is stored alongside the grip. Read restores it directly rather than recomputing
    ''' it from Gx and Gy.
    ''' </summary>
    Public Overloads Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("power", pow)
      writer.SetDouble("Gx", Gx)
      writer.SetDouble("Gy", Gy)
      Return True
    End Function
    Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearGrips()
      pow = reader.GetDouble("power")
      Gx = reader.GetDouble("Gx")
      Gy = reader.GetDouble("Gy")
      CreateGrips()
      Return True
    End Function

  End Class

End Namespace
