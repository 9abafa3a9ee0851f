' Two display contracts. A clipping box grows from coordinates, points, points with a radius, or
' other boxes, and can be reset. A conduit bucket adds its extent to such a box through Grow and
' draws into a wires or faces channel through Draw.
Imports rl = RMA.OpenNURBS

Namespace Grasshopper.Display
Public Interface IEH_ConduitClippingBox

#Region "Properties"
    ReadOnly Property CurrentBox() As rl.OnBoundingBox
#End Region

#Region "Methods"
    Overloads Sub GrowClippingBox(ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Overloads Sub GrowClippingBox(ByVal pt As rl.IOn3dPoint)
    Overloads Sub GrowClippingBox(ByVal pt As rl.IOn3dPoint, ByVal radius As Double)
    Overloads Sub GrowClippingBox(ByVal box As rl.IOnBoundingBox)

    Sub ResetClippingBox()
#End Region

End Interface

Public Interface IEH_ConduitBucket

#Region "Properties"

    ReadOnly Property Owner() As Grasshopper.Kernel.IEH_ActiveObject

    ''' <summary>
    ''' Read and written by implementers and their callers to mark a bucket as out of date.
    ''' </summary>
    Property Expired() As Boolean

#End Region

#Region "Methods"
    Sub Grow(ByVal Conduit As IEH_ConduitClippingBox)
    Sub Draw(ByVal Conduit As EH_Conduit, ByVal channel As EH_ConduitChannel)
#End Region

End Interface
End Namespace
