Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Orientation = Grasshopper.GUI.GH_ObjectOrientation


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Attributes for GH_Receiver. Rendering is left entirely to the floating parameter base.
  ''' </summary>
  Public Class GH_ReceiverAttributes
    Inherits GH_FloatingParamAttributes

    ''' <summary>
    ''' The receiver is passed unchanged to the floating-parameter base constructor as the owning
    ''' object, and nothing else is set up here.
    ''' </summary>
    Public Sub New(ByVal owner As GH_Receiver)
      MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' Canvas, graphics and channel go to the base unchanged. Any receiver-specific drawing would
    ''' go before or after this call, and removing the call would leave this override drawing
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As System.Drawing.Graphics, channel As GH_CanvasChannel)
      MyBase.Render(canvas, graphics, channel)
    End Sub

  End Class
End Namespace
