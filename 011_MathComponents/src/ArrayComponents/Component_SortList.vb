' Sorts a list of numeric keys and reorders any number of companion value lists so that each value
' stays paired with its key. SolveInstance reads the keys once, and SortList sorts each value list
' against its own copy of the unsorted keys before the keys themselves are sorted and output. The
' inputs after the keys can be added or removed by the user. ParametersModified keeps a matching
' output for every such input, lettered and named after it, and drops surplus outputs.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI

Namespace ArrayComponents
    Public Class Component_SortList
        Inherits GH_Component
        Implements IGH_VarParamComponent


#Region " Constructor "
        Public Sub New()
            MyBase.New("Sort List", "Sort", "Sort a list of numeric keys.", "Sets", "List")
        End Sub
        Public Overrides Sub CreateAttributes()
            m_attributes = New Component_SortListAttributes(Me)
        End Sub
#End Region

#Region " Registration "
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.Register_DoubleParam("Keys", "K", "List of sortable keys", GH_ParamAccess.list)
            pManager.Register_GenericParam("Values A", "A", "Optional list of values to sort synchronously", GH_ParamAccess.list)
            ' Optional, so the component still solves with only keys connected; only the keys are
            ' then sorted.
            pManager(1).Optional = True
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("List", "L", "Sorted keys")
            pManager.Register_GenericParam("Values A", "A", "Synchronous values in A")
            ' Output nicknames are copied from the matching input in ParametersModified, so users
            ' must not edit them here.
            pManager(1).MutableNickName = False
        End Sub
#End Region

#Region " Solution "
        ''' <summary>
        ''' Returns with no output when the keys cannot be read or the key list is empty.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

            Dim cKeys As New List(Of GH_Number)
            If Not DA.GetDataList(Of GH_Number)(0, cKeys) Then Return
            If (cKeys.Count = 0) Then Return

            Dim cDoubles(cKeys.Count - 1) As Double
            For i As Integer = 0 To cKeys.Count - 1
                ' Null keys become NaN. Double comparison ranks NaN below every number, so those
                ' entries sort to the front.
                If (cKeys(i) Is Nothing) Then cDoubles(i) = Double.NaN Else cDoubles(i) = cKeys(i).Value
            Next

            ' Index 0 is the keys, so value lists start at 1, and input k writes to output k,
            ' which ParametersModified keeps in step.
            For k As Integer = 1 To Params.Input.Count - 1
                Dim cValues As New List(Of IGH_Goo)
                DA.GetDataList(Of IGH_Goo)(k, cValues)
                ' An empty or unread value list leaves its output unset rather than raising an
                ' error.
                If (cValues.Count > 0) Then SortList(DA, cDoubles, cValues, k)
            Next

            ' The keys must be sorted only after the loop, because every SortList call needs them
            ' in their original order.
            Array.Sort(cDoubles)
            DA.SetDataList(0, cDoubles)

        End Sub

        ''' <summary>
        ''' Sorts one value list by the keys and writes it to the output with the same index. The
        ''' caller's key array is left unchanged.
        ''' </summary>
        Protected Sub SortList(ByVal DA As IGH_DataAccess, ByVal k() As Double, ByVal s As List(Of IGH_Goo), ByVal param_index As Integer)
            ' Pairing is only defined one-to-one, so a length mismatch reports an error and leaves
            ' this output unset.
            If (k.Length <> s.Count) Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Key and Value lists have different lengths, synchronous sorting is impossible")
                Return
            End If

            ' The keys are copied because Array.Sort reorders the key array in place, and the
            ' later value lists and the final key output still need the original order.
            Dim cCopy(k.Length - 1) As Double
            Array.Copy(k, cCopy, k.Length)

            Dim cGoo As IGH_Goo() = s.ToArray()
            ' Reorders cGoo in step with cCopy. For example, keys {25, 1, 10} with values {L, XS,
            ' M} give {1, 10, 25} and {XS, M, L}. Array.Sort is not stable, so values under equal
            ' keys may change their relative order.
            Array.Sort(cCopy, cGoo)

            Dim cSortedGoo As New List(Of IGH_Goo)
            cSortedGoo.AddRange(cGoo)

            DA.SetDataList(param_index, cSortedGoo)
        End Sub
#End Region

#Region " Properties "
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_ArraySort
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{CACB2C64-61B5-46db-825D-C61D5D09CC08}")
            End Get
        End Property
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Return MyBase.Description & " In order for something to be sorted, it must first be comparable. " & _
                "Most types of data are not comparable, Numbers and Strings being pretty much the sole " & _
                "exceptions. If you want to sort other types of data, such as curves, you'll need to create a list of keys " & _
                "first.<BR><BR>" & _
                ControlChars.CrLf & _
                "Let's say we want to sort a list of curves by length. " & _
                "The first thing we need to do is create a new list of numbers which represents the length of each curve:<BR><BR>" & _
                ControlChars.CrLf & _
                "Curves = {<i>L, XS, M, XXL, S, XL</i>} <BR>" & ControlChars.CrLf & _
                "Lengths = {<i>25, 1, 10, 65, 3, 40</i>}" & _
                "<BR><BR>" & _
                ControlChars.CrLf & _
                "We can now sort the numbers, while synchronously sorting the curves:<BR><BR>" & _
                ControlChars.CrLf & _
                "Lengths = {<i>1, 3, 10, 25, 40, 65</i>}<BR>" & ControlChars.CrLf & _
                "Curves = {<i>XS, S, M, L, XL, XXL</i>}"
            End Get
        End Property
#End Region

#Region " IGH_VarParamComponent "
        Public ReadOnly Property IsInputVariable() As Boolean Implements IGH_VarParamComponent.IsInputVariable
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsOutputVariable() As Boolean Implements IGH_VarParamComponent.IsOutputVariable
            Get
                Return False
            End Get
        End Property
        Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements IGH_VarParamComponent.IsVariableParam
            If (e.Side = GH_VarParamSide.Output) Then Return False
            ' The keys input at index 0 can never be inserted over or removed, and no output can
            ' be changed directly.
            If (e.Index < 1) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Used both for new inputs and for every existing input on each change. A nickname "B"
        ''' gives the name "Values B".
        ''' </summary>
        Private Sub FixParameterFields(ByVal param As IGH_Param)
            param.Optional = True
            param.Access = GH_ParamAccess.list
            param.Name = String.Format("Values {0}", param.NickName)
            param.Description = String.Format("Optional list of values to sort synchronously")
        End Sub
        Public Function ConstructVariable(ByVal e As Grasshopper.Kernel.GH_VarParamEventArgs) As Grasshopper.Kernel.IGH_Param Implements Grasshopper.Kernel.IGH_VarParamComponent.ConstructVariable
            Dim param As New Grasshopper.Kernel.Parameters.Param_GenericObject
            FixParameterFields(param)
            Return param
        End Function
        Public Sub ManagerConstructed(ByVal side As Grasshopper.Kernel.GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements Grasshopper.Kernel.IGH_VarParamComponent.ManagerConstructed
            ' New inputs get their nicknames from this letter pattern, which FixParameterFields
            ' and ParametersModified then turn into names.
            Dim char_pattern_constructor As New GH_CharPatternParamNameConstructor("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 3)
            manager.NameConstructor = char_pattern_constructor
        End Sub

        ''' <summary>
        ''' Rebuilds the outputs so that output i matches input i for every i of 1 or more.
        ''' </summary>
        Public Sub ParametersModified(ByVal side As Grasshopper.Kernel.GH_VarParamSide) Implements Grasshopper.Kernel.IGH_VarParamComponent.ParametersModified

            If side = GH_VarParamSide.Output Then Return

            Dim modified As Boolean = False

            ' Captured before any outputs are added or removed and passed to Params.Sync at the
            ' end.
            Dim sync As GH_ComponentParamServer.IGH_SyncObject = Params.EmitSyncObject
            For index As Integer = 1 To Params.Input.Count - 1
                FixParameterFields(Params.Input(index))

                'Create output
                Dim output As IGH_Param = Nothing
                ' Reuses an existing output at this index, or appends a new generic one when the
                ' inputs have outgrown the outputs.
                If index < Params.Output.Count Then
                    output = Params.Output(index)
                Else
                    modified = True
                    output = New Param_GenericObject
                    Params.Output.Add(output)
                End If

                output.NickName = Params.Input(index).NickName
                output.Name = String.Format("Values {0}", output.NickName)
                output.Description = String.Format("Synchronous values in {0}", output.NickName)
                output.MutableNickName = False

            Next
            ' After the loop there are at least as many outputs as inputs, so this is the surplus.
            ' For example, 3 inputs (K, A, B) and 4 outputs remove one output from the end.
            Dim num_removed As Integer = Params.Output.Count - Params.Input.Count
            For j As Integer = 1 To num_removed
                modified = True
                Params.Output.RemoveAt(Params.Output.Count - 1)
            Next
            Params.Sync(sync)

            ' The change notice is raised only when outputs were added or removed, not when they
            ' were only renamed.
            If modified Then
                Params.OnParametersChanged()
            End If

        End Sub
#End Region

    End Class

End Namespace
