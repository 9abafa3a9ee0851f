' Builds a data tree branch path from a list of integers, keeping their order, and outputs it as a
' path value. It reverses the Decompose Path component. When the list is missing or empty, nothing
' is output.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
    Public Class Component_MakeBranchPath
        Inherits GH_Component

        Sub New()
            MyBase.New("Create Path", "Path", "Create a data tree branch access path.", "Sets", "Tree")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddIntegerParameter("Indices", "I", "Branch path indices", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddPathParameter("Branch", "B", "Branch path", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim lIndices As New List(Of GH_Integer)
            If DA.GetDataList(0, lIndices) = False Then Return
            ' An empty list returns here with output 0 left empty.
            If lIndices.Count = 0 Then Return

            Dim lPath As New List(Of Integer)
            ' Each goo integer is unwrapped to a plain Integer in list order, so the inputs 0, 3,
            ' 1 give the path {0;3;1}.
            For Each idx As GH_Integer In lIndices
                lPath.Add(idx.Value)
            Next

            Dim sPath As New GH_Path(lPath.ToArray)
            ' The GH_Path is wrapped in GH_StructurePath because the output was registered as a
            ' path parameter, which carries that goo type.
            DA.SetData(0, New GH_StructurePath(sPath))
        End Sub

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.septenary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_MakePath
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{946CB61E-18D2-45e3-8840-67B0EFA26528}")
            End Get
        End Property
    End Class
End Namespace
