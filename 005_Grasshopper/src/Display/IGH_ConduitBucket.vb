' Contract for a drawable item that grows a clipping box, draws per channel and tracks expiry.
Namespace Grasshopper.Display

Public Interface IGH_ConduitBucket

    Sub Grow(ByVal Conduit As IGH_ConduitClippingBox)
    Sub Draw(ByVal Conduit As GH_Conduit, ByVal channel As GH_ConduitChannel)

    ReadOnly Property Owner() As Kernel.IGH_ActiveObject
    Property Expired() As Boolean

End Interface

End Namespace
