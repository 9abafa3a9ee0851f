' Replaces list items at given indices and outputs the changed list. A missing item list becomes a
' single null, and a single item is copied to every index. A single index writes the whole item
' list over consecutive positions from that index, appending once past the end. Several indices
' pair items and indices one to one. Wrapping uses Count as the modulus, since only existing
' positions can be replaced.
Imports Grasshopper.Kernel

Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_ReplaceItems
    Inherits GH_Component
    Public Sub New()
        MyBase.New("List Replace", "Replace", "Replace certain items in a list.", "Sets", "List")
    End Sub
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_ListReverse
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{7A218BFB-B93D-4c1f-83D3-5A0B909DD60B}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("List", "L", "List to modify", GH_ParamAccess.list)
        pManager.Register_GenericParam("Item", "I", "Items to replace with. If no items are supplied, nulls will be inserted.", GH_ParamAccess.list)
        pManager.Register_IntegerParam("Indices", "i", "Replacement index for each item", GH_ParamAccess.list)
        pManager.Register_BooleanParam("Wrap", "W", "If true, indices will be wrapped", False)
        pManager.Param(1).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("List", "L", "List with replaced values")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim list As New List(Of IGH_Goo)
        Dim items As New List(Of IGH_Goo)
        Dim indices As New List(Of Integer)

        Dim wrap As Boolean = False

        If Not DA.GetDataList(Of IGH_Goo)(0, list) Then Exit Sub
        DA.GetDataList(Of IGH_Goo)(1, items)
        If Not DA.GetDataList(Of Integer)(2, indices) Then Exit Sub
        If Not DA.GetData(Of Boolean)(3, wrap) Then Exit Sub

        ' Replacement needs at least one existing position, so an empty list is refused whether or
        ' not Wrap is set.
        If list.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "You cannot replace values in an empty list.")
            Exit Sub
        End If

        ' With no indices there is nothing to replace, and the list passes through unchanged.
        If indices.Count = 0 Then
            DA.SetDataList(0, list)
            Exit Sub
        End If

        If items.Count = 0 Then items.Add(Nothing)

        If items.Count = 1 AndAlso indices.Count > 1 Then
            While items.Count <> indices.Count
                items.Add(items(0))
            End While
        End If


        If indices.Count = 1 Then
            'Replace 1 item
            If wrap Then indices(0) = GH_MathUtil.WrapInteger(indices(0), list.Count)

            ' After the optional wrapping, the start index must name an existing item. Items that
            ' run past the end are handled by the loop below, not by this check.
            If indices(0) < 0 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Negative indices are not allowed")
                Exit Sub
            ElseIf indices(0) >= list.Count Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Index too high, it must already exist within the original list")
                Exit Sub
            End If

            For i As Integer = 0 To (items.Count - 1)
                ' For example, with a list of 3 items, index 2 and items {x, y}, x replaces item 2
                ' and y is appended, giving 4 items.
                If list.Count > (indices(0) + i) Then
                    list.Item(indices(0) + i) = items(i)
                Else
                    list.Add(items(i))
                End If
            Next

            DA.SetDataList(0, list)
            Exit Sub
        End If

        ' By now a single item has been broadcast, so a mismatch here means several items against
        ' a different number of indices.
        If items.Count <> indices.Count Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "You should supply equal amounts of items and indices.")
            Exit Sub
        End If

        For i As Integer = 0 To (indices.Count - 1)
            Dim index As Integer = indices(i)

            ' An out-of-range index is wrapped, or else reported and skipped while the other
            ' replacements still go ahead.
            If index < 0 OrElse index >= list.Count Then
                If wrap Then
                    index = GH_MathUtil.WrapInteger(index, list.Count)
                Else
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Index [{0}] out of range", index))
                    Continue For
                End If
            End If

            'Replace items in order of index
            list.Item(index) = items(i)
        Next

        ' Replacements run in input order, so when two indices resolve to the same position the
        ' later item wins. For example, indices {0, 0} with items {a, b} leave b at 0.
        DA.SetDataList(0, list)

    End Sub
End Class
End Namespace
