' Grasshopper components in the Sets category work on a list S of generic items through the
' IGH_QuickCast interface, where QC_CompareTo returning 0 counts as equality and QC_Distance as
' closeness. Each SolveInstance reads its inputs through IGH_DataAccess and returns without
' setting outputs when a required input cannot be read. Otherwise it builds a new list or index
' list without changing S and writes it to the outputs. Members are replaced or removed, located
' by index, merged with equal neighbours, or matched to the nearest of a given item. No state is
' shared between components or kept between solutions.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace SetComponents
    ''' <summary>
    ''' Removes or substitutes the members of S that match any item in F, depending on whether R
    ''' holds any items.
    ''' </summary>
    Public Class Component_ReplaceSetMembers
        Inherits GH_Component
        Public Sub New()
            MyBase.New("Replace Members", "Replace", "Replace members in a set.", "Sets", "Sets")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{BAFAC914-EDE4-4a59-A7B2-CC41BC3DE961}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_SetReplace
            End Get
        End Property
#Region "Params"
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.Register_GenericParam("Set", "S", "Set to operate on.", GH_ParamAccess.list)
            pManager.Register_GenericParam("Find", "F", "Item(s) to replace.", GH_ParamAccess.list)
            pManager.Register_GenericParam("Replace", "R", "Item(s) to replace with.", GH_ParamAccess.list)
            ' Making R optional lets the component run with no replacements, which switches
            ' SolveInstance into removal mode.
            pManager.Param(2).Optional = True
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_GenericParam("Result", "R", "Sets with replaced members.")
        End Sub
#End Region

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim set_ = New List(Of IGH_QuickCast)()
            Dim find = New List(Of IGH_QuickCast)()
            Dim replace = New List(Of IGH_QuickCast)()

            'Get set to work with
            If DA.GetDataList(0, set_) = False Then Return
            If DA.GetDataList(1, find) = False Then Return
            ' The result is ignored, so an absent or unreadable R leaves replace empty and selects
            ' removal below.
            DA.GetDataList(2, replace)

            ' An empty set produces no output at all, while an empty F passes S through unchanged.
            If set_.Count = 0 Then
                'Can't replace anything in an empty set...
                Return
            ElseIf find.Count = 0 Then
                'Nothing to find, so nothing will be replaced
                DA.SetDataList(0, set_)
                Return
            End If

            ' Both branches fill this fresh list, so S itself is never modified.
            Dim result = New List(Of IGH_QuickCast)()


            If replace.Count = 0 Then
                'Empty replacements
                'Remove specified elements in 'set'
                For i = 0 To set_.Count - 1
                    ' found starts True and flips to False on the first match, so it really means
                    ' keep; e.g. S = {1,2,3,2}, F = {2} gives {1,3}.
                    Dim found As Boolean = True
                    For o = 0 To find.Count - 1
                        If set_(i).QC_CompareTo(find(o)) = 0 Then
                            found = Not found
                            Exit For
                        End If
                    Next
                    If found Then
                        result.Add(set_(i))
                    End If
                Next

            Else
                'replacements
                If find.Count <> replace.Count Then
                    ' F and R pair up by index, so their counts must match; on this error the
                    ' output is left unset.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You must supply equal numbers of F and R items")
                    Exit Sub
                End If

                For i = 0 To set_.Count - 1
                    Dim value As IGH_QuickCast = set_(i)

                    ' The first F item that matches wins, and its partner in R takes the member's
                    ' place; e.g. S = {1,2,3,2}, F = {2}, R = {9} gives {1,9,3,9}, and unmatched
                    ' members are kept as they are.
                    For o = 0 To find.Count - 1
                        If value.QC_CompareTo(find(o)) = 0 Then
                            value = replace(o)
                            Exit For
                        End If
                    Next
                    result.Add(value)
                Next

            End If

            DA.SetDataList(0, result)
        End Sub
    End Class

    ''' <summary>
    ''' Reports every position in S whose member compares equal to M, plus how many such positions
    ''' there were.
    ''' </summary>
    Public Class Component_SetMemberIndex
        Inherits GH_Component
        Public Sub New()
            MyBase.New("Member Index", "MIndex", "Find the occurences of a specific member in a set.", "Sets", "Sets")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{3FF27857-B988-417a-B495-B24C733DBD00}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_SetMemberIndex
            End Get
        End Property
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.Register_GenericParam("Set", "S", "Set to operate on.", GH_ParamAccess.list)
            pManager.Register_GenericParam("Member", "M", "Member to search for.")
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_IntegerParam("Index", "I", "Indices of member.")
            pManager.Register_IntegerParam("Count", "N", "Number of occurences of the member.")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim set_ = New List(Of IGH_QuickCast)
            Dim member As IGH_QuickCast = Nothing

            'Get set to work with
            If DA.GetDataList(0, set_) = False Then Return
            If DA.GetData(1, member) = False Then Return

            Dim indices = New List(Of Integer)()
            For index As Integer = 0 To set_.Count - 1
                ' Null entries are skipped, so they never match and are never passed to
                ' QC_CompareTo.
                If set_(index) Is Nothing Then
                    Continue For
                End If

                ' Indices are collected in ascending order; e.g. S = {a,b,a}, M = a yields I =
                ' {0,2} and N = 2.
                If member.QC_CompareTo(set_(index)) = 0 Then
                    indices.Add(index)
                End If
            Next

            DA.SetDataList(0, indices)
            DA.SetData(1, indices.Count)
        End Sub
    End Class

    ''' <summary>
    ''' Collapses each run of equal members into a single member and counts how many were dropped.
    ''' </summary>
    Public Class Component_RemoveConsecutive
        Inherits GH_Component
        Public Sub New()
            MyBase.New("Delete Consecutive", "DCon", "Delete consecutive similar members in a set.", "Sets", "Sets")
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.tertiary Or GH_Exposure.obscure
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{190D042C-2270-4bc1-81C0-4F90C170C9C9}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_SetRemoveConsecutive
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.Register_GenericParam("Set", "S", "Set to operate on.", GH_ParamAccess.list)
            pManager.Register_BooleanParam("Wrap", "W", "If true, the last and first member are considered to be adjacent.", False)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_GenericParam("Set", "S", "Set with consecutive identical members removed.")
            pManager.Register_IntegerParam("Count", "N", "Number of members removed.")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim set_ As New List(Of IGH_QuickCast)()
            Dim wrap As Boolean = False

            If DA.GetDataList(0, set_) = False Then Return
            If DA.GetData(1, wrap) = False Then Return

            Dim result = New List(Of IGH_QuickCast)()
            Dim count_removed As Integer = 0

            For i As Integer = 0 To set_.Count - 1
                ' Nulls are dropped without being counted, so equal members separated only by
                ' nulls still merge into one run.
                If set_(i) Is Nothing Then Continue For
                If result.Count = 0 Then
                    result.Add(set_(i))
                ElseIf result(result.Count - 1).QC_CompareTo(set_(i)) = 0 Then
                    count_removed += 1
                Else
                    result.Add(set_(i))
                End If
            Next

            ' With Wrap, equal first and last members form one run across the end, so the last is
            ' dropped; the example above becomes {1,2} with 4 removed. At most one member is
            ' removed here, and a single-member result is left alone.
            If wrap AndAlso result.Count > 1 Then
                If result(0).QC_CompareTo(result(result.Count - 1)) = 0 Then
                    result.RemoveAt(result.Count - 1)
                    count_removed += 1
                End If
            End If


            DA.SetDataList(0, result)
            DA.SetData(1, count_removed)
        End Sub
    End Class

    ''' <summary>
    ''' Scans S for the member with the smallest QC_Distance from D and reports it with its index.
    ''' </summary>
    Public Class Component_FindNearest
        Inherits GH_Component
        Public Sub New()
            MyBase.New("Find similar member", "FSim", "Find the most similar member in a set.", "Sets", "Sets")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.tertiary Or GH_Exposure.obscure
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{B4D4235F-14FF-4d4e-A29A-B358DCD2BAF4}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_FindNearestMember
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.Register_GenericParam("Data", "D", "Data to search for.")
            pManager.Register_GenericParam("Set", "S", "Set to search.", GH_ParamAccess.list)
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_GenericParam("Hit", "H", "Member in S closest to D.")
            pManager.Register_IntegerParam("Index", "i", "Index of H in set.")
        End Sub
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim data As IGH_QuickCast = Nothing
            Dim members = New List(Of IGH_QuickCast)()

            If DA.GetData(0, data) = False Then Return
            If DA.GetDataList(1, members) = False Then Return

            Dim best_index = -1
            ' Starting at Double.MaxValue with index -1 marks that nothing has been measured yet.
            Dim best_score As Double = Double.MaxValue
            For i As Integer = 0 To members.Count - 1
                If members(i) Is Nothing Then Continue For

                ' A member whose distance call throws is skipped, as are nulls, so neither can
                ' become the hit.
                Try
                    Dim score As Double = data.QC_Distance(members(i))
                    ' The strict comparison keeps the earliest member on ties; e.g. distances
                    ' {3,1,1} give index 1.
                    If score < best_score Then
                        best_score = score
                        best_index = i

                        If best_score = 0 Then
                            'a score of 0 guarantees we have the best set member
                            'ever, so stop the search
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    'ignore exeptions thrown from QC_Distance... 
                    'it's their fault!
                End Try
            Next

            ' If every member was null or threw, H is set to Nothing and i to -1 alongside a
            ' warning.
            If best_index < 0 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "None of the members in S could be measured")
                DA.SetData(0, Nothing)
                DA.SetData(1, best_index)
            Else
                DA.SetData(0, members(best_index))
                DA.SetData(1, best_index)
            End If
        End Sub
    End Class
End Namespace
