' Contract for objects meshed by an EH_ThreadMesher, exposing their progress as
' EH_BucketMesherState.
Namespace Grasshopper.Display
Public Interface IEH_BucketMesher

    Sub BeginMeshing(ByVal engine As EH_ThreadMesher)
    ReadOnly Property MeshingState() As EH_BucketMesherState

End Interface
End Namespace
