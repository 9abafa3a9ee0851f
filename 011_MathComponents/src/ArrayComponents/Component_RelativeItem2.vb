' Pairs each item of tree A with an item of tree B at a relative offset and outputs both as trees.
' The offset text is parsed once into a GH_PathOffset and given the two wrap flags. It is then
' asked, item by item, where each A item's partner lies in B. Items whose offset cannot be
' resolved are dropped, and both outputs use A's branch paths, so Item A and Item B stay aligned.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_RelativeItem2
    Inherits GH_Component


    Public Sub New()
        MyBase.New("Relative Items", "RelItem2", "Retrieve a relative item combo from two data trees", "Sets", "Tree")
    End Sub


    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Tree A", "A", "First Data Tree", GH_ParamAccess.tree)
        pManager.Register_GenericParam("Tree B", "B", "Second Data Tree", GH_ParamAccess.tree)
        pManager.Register_StringParam("Offset", "O", "Relative offset for item combo")
        pManager.Register_BooleanParam("Wrap Paths", "Wp", "Wrap paths when the shift is out of bounds", False)
        pManager.Register_BooleanParam("Wrap Items", "Wi", "Wrap items when the shift is out of bounds", False)
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Item A", "A", "Item in tree A")
        pManager.Register_GenericParam("Item B", "B", "Relative item in tree B")
    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{2653B135-4DF1-4a6b-820C-55E2AD3BC1E0}")
        End Get
    End Property


    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_RelativeTreeItem2
        End Get
    End Property


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        Dim A As GH_Structure(Of IGH_Goo) = Nothing
        Dim B As GH_Structure(Of IGH_Goo) = Nothing
        Dim Frmla As String = Nothing
        Dim WrapPath, WrapItem As Boolean : WrapPath = False : WrapItem = False

        If Not DA.GetDataTree(Of IGH_Goo)(0, A) Then Return
        If Not DA.GetDataTree(Of IGH_Goo)(1, B) Then Return
        If Not DA.GetData(Of String)(2, Frmla) Then Return
        If Not DA.GetData(Of Boolean)(3, WrapPath) Then Return
        If Not DA.GetData(Of Boolean)(4, WrapItem) Then Return

        ' ParseString returns Nothing for text it cannot read, and that case is checked next.
        Dim path_finder As GH_PathOffset = GH_PathOffset.ParseString(Frmla)

        If path_finder Is Nothing Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Offset mask is not valid")
            Return
        End If

        ' The wrap settings are stored on the offset object so that every OffsetPath call below
        ' uses them.
        path_finder.PathWrap = WrapPath
        path_finder.ItemWrap = WrapItem

        Dim ITMA As New GH_Structure(Of IGH_Goo)
        Dim ITMB As New GH_Structure(Of IGH_Goo)

        Dim transformed_index As Integer

        For i As Integer = 0 To A.PathCount - 1
            Dim branch_path As GH_Path = A.Path(i)
            Dim branch_data As List(Of IGH_Goo) = A.Branches(i)

            For j As Integer = 0 To branch_data.Count - 1
                Dim transformed_path As GH_Path = Nothing
                ' OffsetPath takes A's path and item index plus tree B. On success it fills in the
                ' path and index of the partner item in B.
                Dim success As Boolean = path_finder.OffsetPath(branch_path, j, B, transformed_path, transformed_index)

                ' Skipping drops the A item as well, so the two outputs never get out of step.
                If Not success Then Continue For

                Dim goo_a As IGH_Goo = A.DataList(branch_path)(j)
                ' This lookup relies on OffsetPath having returned a path and index that exist in
                ' B.
                Dim goo_b As IGH_Goo = B.DataList(transformed_path)(transformed_index)

                ITMA.Append(goo_a, branch_path)
                ' goo_b is filed under A's branch_path, not transformed_path, so output B has
                ' exactly the same shape as output A.
                ITMB.Append(goo_b, branch_path)

            Next j
        Next i

        DA.SetDataTree(0, ITMA)
        DA.SetDataTree(1, ITMB)

    End Sub

End Class
End Namespace
