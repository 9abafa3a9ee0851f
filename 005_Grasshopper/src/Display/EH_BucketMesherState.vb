' Lists the states a bucket mesher reports: null, inprogress or completed.
Namespace Grasshopper.Display
Public Enum EH_BucketMesherState
    null
    inprogress
    completed
End Enum
End Namespace
