Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
''' <summary>
''' Inverse of Create Branch: outputs the indices of one path as a list.
''' </summary>
Public Class Component_BreakBranchPath
    Inherits GH_Component

    ''' <summary>
    ''' Arguments are name, nickname, description, then the "Sets" tab and its "Tree" panel.
    ''' </summary>
    Public Sub New()
        MyBase.New("Decompose Branch", "Branch", "Decompose a Branch access path.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' One path input, read as index 0 in SolveInstance.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_PathParam("Branch", "B", "Branch path")
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        ' Each element of the input path becomes one integer in this list, in order.
        pManager.Register_IntegerParam("Indices", "I", "Branch path indices")
    End Sub

    ''' <summary>
    ''' When no path arrives, GetData returns False and the solve ends with this output left empty.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim BranchPath As GH_StructurePath = Nothing
        If Not DA.GetData(Of GH_StructurePath)(0, BranchPath) Then Return

        ' A path that fails validation produces no output.
        If Not BranchPath.IsValid Then Return

        ' InternalPath holds the indices in order, so {0;2;5} yields 0, 2, 5.
        DA.SetDataList(0, BranchPath.Value.InternalPath)
    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' The Or joins the septenary ribbon section with the obscure flag.
            Return GH_Exposure.septenary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_BreakPath
        End Get
    End Property

    ''' <summary>
    ''' Saved documents identify this component by this fixed GUID, so changing it breaks links in
    ''' existing files.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{DF6D9197-9A6E-41a2-9C9D-D2221ACCB49E}")
        End Get
    End Property

End Class
End Namespace
