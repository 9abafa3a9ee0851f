' Canvas attributes draw the proxy parameter as a 24x24 error icon centred on its pivot. There are
' no grips, so no wires can attach. Layout sets Bounds, and Render then uses Bounds as the image
' rectangle.
Option Strict On

Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Parameters
  Public Class GH_ProxyParameterAttributes : Inherits GH_Attributes(Of GH_ProxyParameter)

    Public Sub New(owner As GH_ProxyParameter)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Returns the icon centre even though HasOutputGrip is False.
    ''' </summary>
    Public Overrides ReadOnly Property OutputGrip As PointF
      Get
        Return Pivot
      End Get
    End Property

    Protected Overrides Sub Layout()
      ' For example, a pivot of (100,50) gives bounds from (88,38) to (112,62).
      Bounds = New RectangleF(Pivot.X - 12, Pivot.Y - 12, 24, 24)
    End Sub


    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      ' Other channels draw nothing for this object.
      If channel = GH_CanvasChannel.Objects Then

        graphics.DrawImage(My.Resources.Res_SignalIcons.Error_24x24, Bounds)

      End If
    End Sub

  End Class

End Namespace
