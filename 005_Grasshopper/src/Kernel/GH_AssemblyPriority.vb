Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Only subclasses can be created, because the constructor is protected. They must decide through
  ''' PriorityLoad whether loading continues.
  ''' </summary>
  Public MustInherit Class GH_AssemblyPriority

#Region "Methods"
    ''' <summary>
    ''' This method is invoked after all assemblies have been scanned and successfully loaded.
    ''' If <see cref="F:Grasshopper.Kernel.GH_LoadingInstruction.Proceed" /> is returned, Grasshopper
    ''' will continue the loading process.
    ''' If <see cref="F:Grasshopper.Kernel.GH_LoadingInstruction.Abort" /> is returned, Grasshopper will
    ''' immediately cease the loading process. This is not recommended.
    ''' </summary>
    Public MustOverride Function PriorityLoad() As GH_LoadingInstruction
#End Region

    Protected Sub New()
    End Sub
  End Class
End Namespace
