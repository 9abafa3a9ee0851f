' Grasshopper components that treat input lists as sets and compare items through the
' IGH_QuickCast interface. IGH_QuickCastTable is the shared lookup. A component fills a fresh
' table from one input, then walks another input and keeps, drops or reports each item according
' to whether the table already holds an equal item. Nothing items are skipped before any table
' call, and output order follows the order in which items are met in the inputs. Tables are
' created inside SolveInstance, so no state carries over between solutions. The Cartesian product
' component instead reads plain IGH_Goo lists and pairs items by index into a data tree.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry


Namespace SetComponents

''' <summary>
''' Lookup of IGH_QuickCast values grouped into lists keyed by QC_Hash. Two items count as equal
''' only when they share a bucket and QC_CompareTo returns 0, so items whose hashes collide but
''' compare unequal sit side by side in one bucket without being confused.
''' </summary>
Friend Class IGH_QuickCastTable
    ''' <summary>
    ''' Maps each QC_Hash value to every item added with that hash, in insertion order; buckets are
    ''' created on first use and never removed.
    ''' </summary>
    Dim m_table As Dictionary(Of Integer, List(Of IGH_QuickCast))
    Public Sub New()
        m_table = New Dictionary(Of Integer, List(Of IGH_QuickCast))
    End Sub
    ''' <summary>
    ''' The hash narrows the search to one bucket, then each entry in it is compared with
    ''' QC_CompareTo; a missing bucket and a bucket with no zero comparison both give False.
    ''' qc.QC_Hash is read on the argument straight away, which is why every caller skips Nothing
    ''' items before calling.
    ''' </summary>
    Public Function IsDefined(ByVal qc As IGH_QuickCast) As Boolean
        Dim qc_hash As Integer = qc.QC_Hash
        If m_table.ContainsKey(qc_hash) Then
            Dim list As List(Of IGH_QuickCast) = m_table(qc_hash)
            Dim v As IGH_QuickCast
            For Each v In list
                ' Only a comparison result of exactly 0 counts as a match; a shared hash alone is
                ' not enough.
                If v.QC_CompareTo(qc) = 0 Then
                    Return True
                End If
            Next
            Return False
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Appends qc to the bucket for its hash, creating a bucket when the hash is new. No equality
    ''' check is made here, so callers that want distinct entries call IsDefined first; adding an
    ''' equal item again just lengthens the bucket.
    ''' </summary>
    Public Sub AddItem(ByVal qc As IGH_QuickCast)
        Dim qc_hash As Integer = qc.QC_Hash
        If m_table.ContainsKey(qc_hash) Then
            Dim list As List(Of IGH_QuickCast) = m_table(qc_hash)
            list.Add(qc)
        Else
            Dim list As New List(Of IGH_QuickCast)(1)
            list.Add(qc)
            ' The new bucket is stored only after it holds qc, so every bucket in the table has at
            ' least one entry.
            m_table.Add(qc_hash, list)
        End If
    End Sub
End Class

''' <summary>
''' Removes repeats from a single list, keeping the first occurrence of each value in its original
''' order.
''' </summary>
Public Class Component_CreateSet : Inherits GH_Component

#Region "Standard Component Outline"
    ''' <summary>
    ''' The base constructor takes the name, nickname, description, category and subcategory shown
    ''' in the Grasshopper interface.
    ''' </summary>
    Public Sub New()
        MyBase.New( _
            "Create Set", _
            "CSet", _
            "Creates the valid set from a list of items (a valid set only contains distinct elements).", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Grasshopper identifies this component in saved files by this Guid, so it has to stay
            ' fixed and distinct from every other component's Guid.
            Return New System.Guid("{2CB4BF85-A282-464c-B42C-8E735D2A0A74}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_CreateSet
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        ' List access delivers the whole input list to one SolveInstance call rather than one item
        ' at a time.
        pManager.Register_GenericParam("List", "L", _
            "List of data.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Set", "S", _
            "A set of all the distincts values in L." _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' A single table records the values already emitted, and a non-Nothing item is output only
    ''' when no equal item came before it. For example, if a and c are distinct, input [a, c, a,
    ''' Nothing] gives [a, c]. If the input cannot be read, the method exits and no output is set.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        ' Sized to the input count, the most the result can hold.
        Dim result As List(Of IGH_QuickCast) = _
            New List(Of IGH_QuickCast)(list.Count)
        For i As Integer = 0 To list.Count - 1
            If list(i) Is Nothing Then Continue For
            ' This check has to come before AddItem: adding first would make every item find
            ' itself, and the output would be empty.
            If table.IsDefined(list(i)) Then Continue For
            table.AddItem(list(i))
            result.Add(list(i))
        Next

        'Set output
        DA.SetDataList(0, result)
    End Sub
#End Region

End Class


''' <summary>
''' Merges two lists into one: values from A first, then values from B that were not already seen,
''' each group in input order.
''' </summary>
Public Class Component_SetUnion : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "Set Union", _
            "SUnion", _
            "Creates the union of two sets (the collection of unique objects present in either set).", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{AB34845D-4AB9-4ff4-8870-EEDD0C5594CB}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SetUnion
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "First set for Union.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Second set for Union.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Union", "U", _
            "The Set Union of A and B." _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' Both inputs must be read; if either read fails, the method exits with no output. One table
    ''' serves both loops, so a B value equal to any A value, or to an earlier B value, is dropped.
    ''' For A = [a, b] and B = [b, c] the result is [a, b, c].
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_QuickCast)
        Dim list2 As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        Dim result As List(Of IGH_QuickCast) = _
            New List(Of IGH_QuickCast)(list1.Count + list2.Count)
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            If table.IsDefined(list1(i)) Then Continue For
            table.AddItem(list1(i))
            result.Add(list1(i))
        Next
        ' This loop reuses the table filled from A, which is what keeps shared values from
        ' appearing twice.
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            If table.IsDefined(list2(i)) Then Continue For
            table.AddItem(list2(i))
            result.Add(list2(i))
        Next

        'Set output
        DA.SetDataList(0, result)
    End Sub
#End Region

End Class

''' <summary>
''' Keeps the values of B that also occur in A, in the order they occur in B.
''' </summary>
Public Class Component_SetIntersection : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "Set Intersection", _
            "Intersection", _
            "Creates the intersection of two sets (the collection of unique objects present in both sets).", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{8A55F680-CF53-4634-A486-B828DE92B71D}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SetIntersection
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "First set for Intersection", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Second set for Intersection", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Union", "U", _
            "The Set Union of A and B" _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' A is loaded into the table first. The second loop keeps a B item only when the table already
    ''' holds an equal value, and it never adds to the table. For A = [a, b] and B = [b, c] the
    ''' result is [b].
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_QuickCast)
        Dim list2 As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        Dim result As List(Of IGH_QuickCast) = _
            New List(Of IGH_QuickCast)(Math.Min(list1.Count, list2.Count))
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            If table.IsDefined(list1(i)) Then Continue For
            table.AddItem(list1(i))
        Next
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            ' The test is the reverse of the union loops: an item unknown to A is skipped rather
            ' than kept.
            If Not table.IsDefined(list2(i)) Then Continue For
            result.Add(list2(i))
        Next

        'Set output
        DA.SetDataList(0, result)
    End Sub
#End Region

End Class

''' <summary>
''' Keeps the values of A that do not occur in B, in the order they occur in A.
''' </summary>
Public Class Component_SetDifference : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "Set Difference", _
            "Difference", _
            "Create the difference of two sets (the collection of objects present in A but not in B).", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{E3B1A10C-4D49-4140-B8E6-0B5732A26C31}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SetDifference
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "Set to subtract from.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Substraction set.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Union", "U", _
            "The Set Difference of A minus B" _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' The roles are swapped compared with the intersection: B fills the table, then A is filtered
    ''' against it. For A = [a, b, c] and B = [b], the table holds b and the result is [a, c].
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_QuickCast)
        Dim list2 As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        Dim result As List(Of IGH_QuickCast) = _
            New List(Of IGH_QuickCast)(Math.Min(list1.Count, list2.Count))
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            If table.IsDefined(list2(i)) Then Continue For
            table.AddItem(list2(i))
        Next
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            ' A items are checked against the table but never added to it, so the table holds only
            ' B values throughout this loop.
            If table.IsDefined(list1(i)) Then Continue For
            result.Add(list1(i))
        Next

        'Set output
        DA.SetDataList(0, result)
    End Sub
#End Region

End Class

''' <summary>
''' Outputs values found in only one of the two inputs by running two differences, A minus B and
''' then B minus A, into one result list.
''' </summary>
Public Class Component_SetSymmetricDifference : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "Set Difference (S)", _
            "ExDiff", _
            "Create the symmetric difference of two sets (the collection of objects present in A or B but not both).", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' The two flags are combined, so the component sits in the primary section and also
            ' carries the obscure flag.
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{D2461702-3164-4894-8C10-ED1FC4B52965}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SetSymmetricDifference
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "First set for symmetric difference.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Second set for symmetric difference.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("ExDifference", "X", _
            "The symmetric difference between A and B." _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' The first half builds a table from B and emits the A items missing from it; the second half
    ''' swaps the roles. For A = [a, b] and B = [b, c], the first pass gives [a] and the second adds
    ''' c, so the result is [a, c].
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_QuickCast)
        Dim list2 As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        Dim result As List(Of IGH_QuickCast) = _
            New List(Of IGH_QuickCast)(Math.Min(list1.Count, list2.Count))
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            If table.IsDefined(list2(i)) Then Continue For
            table.AddItem(list2(i))
        Next
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            If table.IsDefined(list1(i)) Then Continue For
            result.Add(list1(i))
        Next
        ' A fresh table is needed here: reusing the B table would leave B values in it, and the
        ' second pass would then drop every B item.
        table = New IGH_QuickCastTable
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            If table.IsDefined(list1(i)) Then Continue For
            table.AddItem(list1(i))
        Next
        ' B items are tested against A values only, and they are appended after all the items from
        ' the first pass.
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            If table.IsDefined(list2(i)) Then Continue For
            result.Add(list2(i))
        Next


        'Set output
        DA.SetDataList(0, result)
    End Sub
#End Region

End Class

''' <summary>
''' Reports whether every non-Nothing value of B occurs in A.
''' </summary>
Public Class Component_IsSubset : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "SubSet", _
            "SubSet", _
            "Test two sets for inclusion.", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{4CFC0BB0-0745-4772-A520-39F9BF3D99BC}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SubSet
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "Super set.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Sub set.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Result", "R", _
            "True if all items in B are present in A." _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' A fills the table, then B is scanned, and the first value not found sets False and ends the
    ''' method at once. If the scan finishes, True is set, so an empty B, or one holding only
    ''' Nothing items, gives True. For A = [a, b], B = [b, a] gives True and B = [c] gives False.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_QuickCast)
        Dim list2 As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            If table.IsDefined(list1(i)) Then Continue For
            table.AddItem(list1(i))
        Next
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            If Not table.IsDefined(list2(i)) Then
                ' Exiting here means the later SetData(0, True) is never reached, so the False
                ' result stands.
                DA.SetData(0, False)
                Exit Sub
            End If
        Next
        DA.SetData(0, True)

    End Sub
#End Region

End Class

''' <summary>
''' Reports whether the two inputs share no value.
''' </summary>
Public Class Component_IsDisjoint : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "Disjoint", _
            "Disjoint", _
            "Test whether two sets are disjoint.", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{81800098-1060-4e2b-80D4-17F835CC825F}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_DisjointSets
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "First set.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Second set.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Result", "R", _
            "True if none of the items in A occur in B." _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' A fills the table, and the first B value found in it gives False; if none is found the
    ''' result is True. This includes the case where A or B holds no non-Nothing items after both
    ''' reads succeed. A = [a] with B = [c] gives True, while B = [c, a] gives False.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_QuickCast)
        Dim list2 As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            If table.IsDefined(list1(i)) Then Continue For
            table.AddItem(list1(i))
        Next
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            If table.IsDefined(list2(i)) Then
                DA.SetData(0, False)
                Exit Sub
            End If
        Next
        DA.SetData(0, True)

    End Sub
#End Region

End Class

''' <summary>
''' Pairs the items of A and B by index into a tree, with one two-item branch per index.
''' </summary>
Public Class Component_SetCarthesianProduct : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "Carthesian Product", _
            "CProd", _
            "Create the Carthesian product for two sets of identical cardinality.", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{DEFFAF1E-270A-4c15-A693-9216B68AFD4A}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SetCarthesianProduct
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "First set for carthesian product.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Second set for carthesian product.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Product", "P", _
            "Carthesian product of A and B." _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' The lists are read as IGH_Goo, so no equality test is involved and items pass through
    ''' without filtering.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_Goo)
        Dim list2 As New List(Of IGH_Goo)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub

        ' Pairing by index needs equal counts; otherwise an error message is raised and no output
        ' is set.
        If list1.Count <> list2.Count Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "A and B must have the same cardinality")
            Exit Sub
        End If

        'Compute result  
        Dim result As New GH_Structure(Of IGH_Goo)
        ' The target path for output 0 is the base under which each pair gets its own branch.
        Dim path0 As GH_Path = DA.ParameterTargetPath(0)
        For i As Integer = 0 To list1.Count - 1
            ' AppendElement adds the index as the last path element. With base path {0}, A = [x,
            ' y] and B = [p, q], branch {0;0} holds x, p and branch {0;1} holds y, q.
            Dim localpath As GH_Path = path0.AppendElement(i)
            Dim datacell As New List(Of IGH_Goo)(2)
            datacell.Add(list1(i))
            datacell.Add(list2(i))
            ' Both items go into the branch at localpath, with A's item first.
            result.AppendRange(datacell, localpath)
        Next

        ' The output is set as a whole tree rather than a list, so the per-index branches reach
        ' the output.
        DA.SetDataTree(0, result)


    End Sub
#End Region

End Class

''' <summary>
''' Outputs each value that occurs in at least two of the three inputs, once, in the order its
''' qualifying occurrence is met.
''' </summary>
Public Class Component_SetTripleMajority : Inherits GH_Component

#Region "Standard Component Outline"
    Public Sub New()
        MyBase.New( _
            "Set Majority", _
            "Majority", _
            "Determine majority member presence amongst three sets.", _
            "Sets", _
            "Sets" _
        )
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New System.Guid("{D4136A7B-7422-4660-9404-640474BD2725}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SetMajority
        End Get
    End Property
#End Region

#Region "Component Parameters"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Set A", "A", _
            "First set.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set B", "B", _
            "Second set.", _
            GH_ParamAccess.list _
        )
        pManager.Register_GenericParam("Set C", "C", _
            "Third set.", _
            GH_ParamAccess.list _
        )
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Result", "R", _
            "Set containing all unique elements in that occur in at least two of the input sets." _
        )
    End Sub
#End Region

#Region "Solve Instance"
    ''' <summary>
    ''' A fills table; each B item found there is emitted, and each C item found in either table is
    ''' emitted after that. For A = [a, b], B = [b, c] and C = [c, d, a], b is emitted while B is
    ''' scanned, then c (through tableB) and a (through table) while C is scanned, giving [b, c, a].
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Input Variables
        Dim list1 As New List(Of IGH_QuickCast)
        Dim list2 As New List(Of IGH_QuickCast)
        Dim list3 As New List(Of IGH_QuickCast)

        'Get data
        If Not DA.GetDataList(0, list1) Then Exit Sub
        If Not DA.GetDataList(1, list2) Then Exit Sub
        ' All three reads must succeed, otherwise the method exits with no output.
        If Not DA.GetDataList(2, list3) Then Exit Sub

        'Compute result
        Dim table As New IGH_QuickCastTable
        ' table records the values of A and tableB those of B that are not in A; sect1 records values
        ' already emitted, so no value is output twice.
        Dim tableB As New IGH_QuickCastTable
        Dim sect1 As New IGH_QuickCastTable
        Dim result As New List(Of IGH_QuickCast)
        For i As Integer = 0 To list1.Count - 1
            If list1(i) Is Nothing Then Continue For
            If table.IsDefined(list1(i)) Then Continue For
            table.AddItem(list1(i))
        Next
        For i As Integer = 0 To list2.Count - 1
            If list2(i) Is Nothing Then Continue For
            ' A B value that matches A already has two occurrences across A and B, so it qualifies
            ' without waiting for C.
            If table.IsDefined(list2(i)) Then
                ' sect1 is checked before adding, so repeated B values that match A are emitted
                ' only once.
                If Not sect1.IsDefined(list2(i)) Then
                    sect1.AddItem(list2(i))
                    result.Add(list2(i))
                End If
            Else
                ' B values not in A are added to tableB, so a C item that matches only B is still
                ' found in the next loop.
                tableB.AddItem(list2(i))
            End If
        Next
        For i As Integer = 0 To list3.Count - 1
            If list3(i) Is Nothing Then Continue For
            ' C is checked against the values from both A and B held in table and tableB.
            If table.IsDefined(list3(i)) OrElse tableB.IsDefined(list3(i)) Then
                ' A value emitted while B was scanned is already in sect1, so a further occurrence
                ' in C is not output again.
                If Not sect1.IsDefined(list3(i)) Then
                    sect1.AddItem(list3(i))
                    result.Add(list3(i))
                End If
            End If
        Next

        'Set output
        DA.SetDataList(0, result)
    End Sub
#End Region

End Class

End Namespace
