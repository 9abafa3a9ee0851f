Namespace Grasshopper.Kernel.Utility

''' <summary>
''' Handler signature that receives the wrapper which changed.
''' </summary>
Public Delegate Sub GH_WrapperChanged(ByVal sender As Grasshopper.Kernel.Utility.GH_WrapperBase)

End Namespace
