' Declares attribute objects that can be serialized, duplicated, hit-tested by point or by
' rectangle, laid out, rendered per canvas channel, and given new instance GUIDs.
Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Defines the interface of an Attributes object.
  ''' </summary>
  Public Interface IEH_Attributes

    Inherits GH_ISerializable
    Inherits IEH_TooltipAwareObject

    Function Duplicate() As IEH_Attributes

    Function IsPickPoint(ByVal pt As PointF) As Boolean
    ''' <summary>
    ''' The EH_PickBox argument chooses Window or Crossing rectangle testing.
    ''' </summary>
    Function IsPickPoint(ByVal rec As RectangleF, ByVal method As EH_PickBox) As Boolean
    Function IsMenuPoint(ByVal pt As PointF) As Boolean

    Sub ExpireLayout()
    Sub Layout()

    Sub Render(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)

    ''' <summary>
    ''' Attributes are appended into a list the caller owns and passes in, rather than returned.
    ''' </summary>
    Sub AppendToAttributeTree(ByVal aList As List(Of IEH_Attributes))

    Sub NewInstanceGuid()
    Sub NewInstanceGuid(ByVal nUUID As System.Guid)

  End Interface

End Namespace
