Namespace Grasshopper.Kernel.Utility

''' <summary>
''' Handler signature that receives the wrapper which changed.
''' </summary>
Public Delegate Sub GH_WrapperChanged(ByVal sender As Grasshopper.Kernel.Utility.GH_WrapperBase)

''' <summary>
''' Handler signatures of the value wrappers: the wrapper which changed and its new value.
''' </summary>
Public Delegate Sub GH_Point3dWrapperDelegate(ByVal sender As GH_Point3d_Wrapper, ByVal point As Rhino.Geometry.Point3d)
Public Delegate Sub GH_Vector3dWrapperDelegate(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Rhino.Geometry.Vector3d)
Public Delegate Sub GH_IntervalWrapperDelegate(ByVal sender As GH_Interval_Wrapper, ByVal interval As Rhino.Geometry.Interval)
Public Delegate Sub GH_PointRefUVWrapperDelegate(ByVal sender As GH_PointRefUV_Wrapper, ByVal reference As GH_PointRefData)

End Namespace
