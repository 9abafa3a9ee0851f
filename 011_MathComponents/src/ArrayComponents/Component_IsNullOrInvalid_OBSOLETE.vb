' Checks every item of the input tree for null and invalid state, keeping the tree's branches.
' Each branch gives two flag lists of equal length: one true only for null items, and one also
' true for non-null items whose IsValid is false. Both lists are written straight into the two
' outputs' volatile data under the input branch's path, so each output tree mirrors the input tree
' item for item.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_IsNullOrInvalid_OBSOLETE
    Inherits GH_Component


    Public Sub New()
        MyBase.New("Null Item", "Null", "Test a data item for null or invalidity", "Sets", "List")
    End Sub


    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Items", "I", "Items to test")
        pManager(0).Access = GH_ParamAccess.tree
    End Sub


    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Null Flags", "N", "True if item is Null")
        pManager.Register_BooleanParam("Invalid Flags", "X", "True if item is Invalid")
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        ' The outputs are filled directly below rather than through SetData, so automatic gap
        ' handling is switched off.
        DA.DisableGapLogic()

        Dim ItemsTree As GH_Structure(Of IGH_Goo) = Nothing
        DA.GetDataTree(0, ItemsTree)

        Dim TreeNull As GH_Structure(Of GH_Boolean) = Params.Output(0).VolatileData
        Dim TreeInvalid As GH_Structure(Of GH_Boolean) = Params.Output(1).VolatileData
        ' Both output trees are cleared first so branches from an earlier solution are not left
        ' beside the new ones.
        TreeNull.Clear()
        TreeInvalid.Clear()

        For i As Integer = 0 To ItemsTree.PathCount - 1

            Dim cPath As GH_Path = ItemsTree.Paths(i)
            Dim cList As List(Of IGH_Goo) = ItemsTree.Branch(cPath)
            ' The capacities match the branch, since each flag list gets exactly one entry per
            ' item in cList.
            Dim ListInvalid As New List(Of GH_Boolean)(cList.Count)
            Dim ListNull As New List(Of GH_Boolean)(cList.Count)

            For k As Integer = 0 To cList.Count - 1
                If cList.Item(k) Is Nothing Then
                    ListInvalid.Add(New GH_Boolean(True))
                    ListNull.Add(New GH_Boolean(True))
                Else
                    ListInvalid.Add(New GH_Boolean(False))
                    ListNull.Add(New GH_Boolean(Not cList.Item(k).IsValid))
                End If
            Next

            ' Each list is appended under cPath, so a branch {0;1} holding three items gives three
            ' flags at {0;1} in each output.
            TreeNull.AppendRange(ListInvalid, cPath)
            TreeInvalid.AppendRange(ListNull, cPath)

        Next
    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_IsNull
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{66FBAAE1-0FCF-4dbf-BCBA-4395D8F6A3E6}")
        End Get
    End Property

End Class
End Namespace
