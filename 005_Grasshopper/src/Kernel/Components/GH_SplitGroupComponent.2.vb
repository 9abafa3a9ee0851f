' Splits one geometry group into two by position: objects whose index is in the index list go to
' output A, and all others go to B. With wrapping on, each index is first wrapped into the object
' count, so indices outside that range can still select objects. Both new groups keep the original
' object order.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
    Public Class GH_SplitGroupComponent
        Inherits GH_Component
        Public Sub New()
            MyBase.New("分割群组", "分割群组", "分割群组", "变形", "公用")
        End Sub

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{FD03419E-E1CC-4603-8A57-6DFA56ED5DEC}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.SplitGroup_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.quinary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
            pManager.AddGroupParameter("要分割的群组", "G", "要分割的群组", GH_ParamAccess.item)
            pManager.AddIntegerParameter("分割的索引", "I", "分割的索引", GH_ParamAccess.list)
            pManager.AddBooleanParameter("包裹", "W", "是否包裹索引", GH_ParamAccess.item, False)
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
            pManager.AddGroupParameter("群组A", "A", "包括所有指标的分组", GH_ParamAccess.item)
            pManager.AddGroupParameter("群组B", "B", "排除所有索引的组（隐藏）", GH_ParamAccess.item)
            ' Output B is hidden so that, by default, only the selected objects are previewed.
            pManager.HideParameter(1)
        End Sub

        Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
            Dim groupToSplit As GH_GeometryGroup = Nothing
            Dim indexes As New List(Of Integer)
            Dim wrap As Boolean = False

            ' Any missing input ends the solve with no outputs set.
            If (Not DA.GetData(0, groupToSplit)) Then Return
            If (Not DA.GetDataList(1, indexes)) Then Return
            If (Not DA.GetData(2, wrap)) Then Return

            ' Without wrapping, indices outside 0 to count-1 simply match no object.
            If wrap Then
                For i As Integer = 0 To indexes.Count - 1
                    indexes(i) = GH_MathUtil.WrapInteger(indexes(i), groupToSplit.Objects.Count)
                Next
            End If

            Dim groupA As New GH_GeometryGroup
            Dim groupB As New GH_GeometryGroup

            For i As Integer = 0 To groupToSplit.Objects.Count - 1
                ' List membership is tested, so duplicate indices add an object only once, and the
                ' order of the index list has no effect.
                If (indexes.Contains(i)) Then
                    groupA.Objects.Add(groupToSplit.Objects(i))
                Else
                    groupB.Objects.Add(groupToSplit.Objects(i))
                End If
            Next

            DA.SetData(0, groupA)
            DA.SetData(1, groupB)
        End Sub
    End Class
End Namespace
