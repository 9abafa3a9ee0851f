' Takes one data tree branch path on its single input and outputs that path's integer indices as a
' list. When the input is missing or the path is invalid, it does nothing. It reverses the Create
' Path component in this folder, so a path {0;3;1} comes out as the list 0, 3, 1.
Namespace ArrayComponents
    Public Class Component_BreakBranchPath
        Inherits Grasshopper.Kernel.GH_Component

        Sub New()
            MyBase.New("Decompose Path", "DPath", "Decompose a branch access path.", "Sets", "Tree")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddPathParameter("Branch", "B", "Branch path", Grasshopper.Kernel.GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddIntegerParameter("Indices", "I", "Branch path indices", Grasshopper.Kernel.GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim sPath As Grasshopper.Kernel.Types.GH_StructurePath = Nothing
            ' GetData returns False when no usable value reached input 0, so the solution ends
            ' here and output 0 stays empty.
            If DA.GetData(0, sPath) = False Then Return
            If sPath.IsValid = False Then Return
            ' Indices are written with SetDataList because the output was registered with list
            ' access, giving one integer per path level.
            DA.SetDataList(0, sPath.Value.Indices)
        End Sub

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.septenary Or Grasshopper.Kernel.GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BreakPath
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{DF6D9197-9A6E-41a2-9C9D-D2221ACCB49E}")
            End Get
        End Property
    End Class
End Namespace
