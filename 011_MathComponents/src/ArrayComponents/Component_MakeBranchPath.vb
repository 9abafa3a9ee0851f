' Turns a list of integers into one tree branch path and outputs it as a path value. Each integer
' becomes one element of the path, in input order, so {0, 2, 1} gives the path {0;2;1}.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_MakeBranchPath
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Create Branch", "Branch", "Create a Branch access path.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_IntegerParam("Index", "I", "Branch path indices", GH_ParamAccess.list)
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_PathParam("Branch", "B", "Branch path")
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim indices_goo As New List(Of GH_Integer) : If Not DA.GetDataList(Of GH_Integer)(0, indices_goo) Then Exit Sub
        ' An empty list would give a path with no elements, so nothing is output instead.
        If indices_goo.Count = 0 Then Exit Sub

        Dim indices As New List(Of Integer)

        ' GH_Path is built from plain integers, so each GH_Integer value is unwrapped first.
        For Each item As GH_Integer In indices_goo
            indices.Add(item.Value)
        Next

        Dim branch_path As New GH_Path(indices.ToArray)

        ' The path is wrapped in GH_StructurePath because the output parameter carries path
        ' values.
        DA.SetData(0, New GH_StructurePath(branch_path))
    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.septenary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_MakePath
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{946CB61E-18D2-45e3-8840-67B0EFA26528}")
        End Get
    End Property

End Class
End Namespace
