' Declares enumerations for preview conduit channels, drawing modes, attribute states and meshing
' progress. It also declares two interfaces: one for objects that mesh asynchronously through a
' GH_ThreadMesher and report their progress, and one for building up a clipping box from
' coordinates, points, points with a radius, or boxes.
Imports System
Imports RMA.OpenNURBS

Namespace Grasshopper.Display

Public Enum GH_ConduitChannel
    wires = 0
    faces = 1
End Enum

Public Enum GH_ConduitMode
    disabled = 0
    wireframe
    shaded
End Enum

Public Enum GH_ConduitAttributes
    Unselected = 0
    Selected = 1
    Preview = 2
    Custom = 3
End Enum

Public Enum GH_BucketMesherState
    [null] = 0
    inprogress
    completed
End Enum

''' <summary>
''' Defines methods for objects that create geometry that needs to be handled
''' asynchronously.
''' </summary>
Public Interface IGH_BucketMesher

    Sub BeginMeshing(ByVal engine As GH_ThreadMesher)
    ReadOnly Property MeshingState() As GH_BucketMesherState

End Interface

''' <summary>
''' Each GrowClippingBox overload enlarges the box that CurrentBox reports, and ResetClippingBox
''' starts a new one.
''' </summary>
Public Interface IGH_ConduitClippingBox
    Sub GrowClippingBox(ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Sub GrowClippingBox(ByVal pt As IOn3dPoint)
    Sub GrowClippingBox(ByVal pt As IOn3dPoint, ByVal radius As Double)
    Sub GrowClippingBox(ByVal box As IOnBoundingBox)
    Sub ResetClippingBox()

    ReadOnly Property CurrentBox() As OnBoundingBox
End Interface

End Namespace
