' Inserts items into a list at given indices and outputs the changed list. After the empty-index
' and empty-item cases are handled, a single index inserts the whole item list as one block, while
' several indices pair items and indices one to one. An out-of-range index is either wrapped over
' Count + 1 insertion slots, when Wrap is true, or met by EnsureIndex padding the list with nulls.
Imports Grasshopper.Kernel

Imports Grasshopper.Kernel.Types

Imports Grasshopper.Kernel.Data


Namespace ArrayComponents
Public Class Component_InsertItems
    Inherits GH_Component

    Public Sub New()
        MyBase.New("List Insert", "Ins", "Insert a collection of items into a list.", "Sets", "List")
    End Sub
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Resources.Default_24x24_ListInsert
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{E2039B07-D3F3-40f8-AF88-D74FED238727}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("List", "L", "List to modify", GH_ParamAccess.list)
        pManager.Register_GenericParam("Item", "I", "Items to insert. If no items are supplied, nulls will be inserted.", GH_ParamAccess.list)
        pManager.Register_IntegerParam("Indices", "i", "Insertion index for each item", GH_ParamAccess.list)
        pManager.Register_BooleanParam("Wrap", "W", "If true, indices will be wrapped", False)
        pManager.Param(1).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("List", "L", "List with inserted values")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim list As New List(Of IGH_Goo)
        Dim items As New List(Of IGH_Goo)
        Dim indices As New List(Of Integer)

        Dim wrap As Boolean = False

        If Not DA.GetDataList(Of IGH_Goo)(0, list) Then Exit Sub
        ' Items are optional, so this call's result is ignored, and an empty item list later
        ' becomes a single null.
        DA.GetDataList(Of IGH_Goo)(1, items)
        If Not DA.GetDataList(Of Integer)(2, indices) Then Exit Sub
        If Not DA.GetData(Of Boolean)(3, wrap) Then Exit Sub

        ' An empty list is accepted without wrapping, because EnsureIndex can pad it. With
        ' wrapping it is refused.
        If list.Count = 0 Then
            If wrap Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "You cannot insert values into an empty list and wrap the indices.")
                Exit Sub
            End If

        End If

        If indices.Count = 0 Then
            DA.SetDataList(0, list)
            Exit Sub
        End If

        If items.Count = 0 Then items.Add(Nothing)

        ' One item is broadcast to every index, so items {x} with indices {0, 2, 5} become {x, x,
        ' x}.
        If items.Count = 1 AndAlso indices.Count > 1 Then
            While items.Count <> indices.Count
                items.Add(items(0))
            End While
        End If


        If indices.Count = 1 Then
            ' The modulus is Count + 1 because an insertion may also land just after the last
            ' item.
            If wrap Then indices(0) = GH_MathUtil.WrapInteger(indices(0), list.Count + 1)

            If indices(0) < 0 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Negative indices are not allowed")
                Exit Sub
            End If

            EnsureIndex(list, indices(0))

            list.InsertRange(indices(0), items)

            DA.SetDataList(0, list)
            Exit Sub
        End If

        If items.Count <> indices.Count Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "You should supply equal amounts of items and indices.")
            Exit Sub
        End If


        ' This pass only resolves the indices, running from the end. Padding by EnsureIndex raises
        ' list.Count for the checks that follow.
        For i As Integer = (indices.Count - 1) To 0 Step -1
            Dim insertindex As Integer = indices(i)
            If insertindex < 0 OrElse insertindex > list.Count Then
                If wrap Then
                    insertindex = GH_MathUtil.WrapInteger(insertindex, list.Count + 1)
                    indices(i) = insertindex
                ElseIf insertindex < 0 Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Negative indices are not allowed")
                    Exit Sub
                Else
                    EnsureIndex(list, indices(i))
                End If
            End If
        Next

        'Insert items in order of index
        For i As Integer = 0 To indices.Count - 1
            list.Insert(indices(i), items(i))

            ' Later indices at or past the insertion point move up by one so they keep pointing at
            ' their original positions. For example, indices {1, 1} with items {a, b} insert a at
            ' 1, move the second index to 2, and leave a before b.
            For j As Integer = (i + 1) To (indices.Count - 1)
                If indices(j) >= indices(i) Then indices(j) += 1
            Next
        Next


        DA.SetDataList(0, list)
    End Sub

    ''' <summary>
    ''' Pads the list with nulls until index equals list.Count, so that index is a valid insertion
    ''' point. A diff of 1 or less adds nothing, 2 adds one null, and larger values add diff - 1
    ''' nulls. For example, Count 3 and index 6 give diff 4, an array with upper bound 2 and three
    ''' nulls, which leaves Count at 6.
    ''' </summary>
    Private Sub EnsureIndex(ByVal list As List(Of IGH_Goo), ByVal index As Integer)
        Dim diff As Integer = (index + 1 - list.Count)

        If diff <= 1 Then Exit Sub
        If diff = 2 Then
            list.Add(Nothing)
            Exit Sub
        End If

        Dim rest((diff - 2)) As IGH_Goo

        list.AddRange(rest)
    End Sub
End Class
End Namespace
