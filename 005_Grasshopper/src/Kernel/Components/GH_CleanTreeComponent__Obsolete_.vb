' Three Clean Tree components each copy the data tree on their tree input into an output tree and
' then delete items from the output's branches in place. Each SolveInstance does all of its work
' on the first iteration: it reads the boolean options, empties the output's VolatileData, and
' merges the input structure into it. The two hidden classes remove nulls, and also invalid items
' when X is true; the second one can also drop branches that end up empty. The third class puts
' its three options first and the main tree at input 3. Inputs 4 and up pair with outputs 1 and up
' as synchronous trees, whose items and branches are removed wherever the main tree's are. Its
' IGH_VariableParameterComponent members keep that input/output pairing by adding or removing a
' partner parameter on the other side whenever one is added or removed.
Imports System.Collections.Generic
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components
    ''' <summary>
    ''' Obsoleted: Use GH_CleanTreeComponent instead.
    ''' </summary>
    Public Class GH_CleanTreeComponent_OBSOLETE
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the GH_CleanTreeComponent_OBSOLETE class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Clean Tree", "Clean", "Remove all null and invalid entries from a Data Tree.", "Sets", "Tree")
        End Sub

        ''' <summary>
        ''' Hidden exposure keeps this component out of the toolbar, while its fixed ComponentGuid
        ''' lets existing documents still find it.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("Tree", "T", "Data Tree to clean", GH_ParamAccess.item)
            pManager.AddBooleanParameter("Invalid", "X", "Remove invalid entries in addition to null entries.", GH_ParamAccess.item, True)
            ' The tree input is registered with item access and then switched to tree access, so
            ' SolveInstance receives the whole structure rather than single items.
            pManager(0).Access = GH_ParamAccess.tree
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            ' Although this output is registered with item access, SolveInstance writes straight
            ' into its VolatileData, so the output keeps the input's paths.
            pManager.AddGenericParameter("Data", "D", "Spotless data", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            ' The whole tree is processed at once, so the extra iterations caused by more than one
            ' X value would only redo the same work.
            If DA.Iteration > 0 Then Return

            ' The error is reported but solving continues, so only the first boolean is used.
            If Params.Input(1).VolatileDataCount > 1 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single input boolean.")
            End If

            Dim invalid As Boolean = False
            ' Without a boolean the method returns before the output is cleared or filled.
            If Not DA.GetData(1, invalid) Then Return

            ' Results are written directly into VolatileData rather than through DA.SetData, so
            ' the per-iteration gap handling is switched off.
            DA.DisableGapLogic()

            ' These casts rely on generic parameters holding a GH_Structure(Of IGH_Goo).
            Dim source = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
            Dim target = CType(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

            ' Clearing first keeps results from an earlier solution from piling up when the input
            ' is merged in.
            target.Clear()
            target.MergeStructure(source)

            For Each branch As List(Of IGH_Goo) In target.Branches
                ' Walking backwards keeps RemoveAt from shifting items that have not been visited
                ' yet. For [a, null, null], a forward walk would remove index 1 and then step past
                ' the second null, which has moved to index 1.
                For i As Integer = branch.Count - 1 To 0 Step -1
                    ' The null test comes first because IsValid cannot be called on Nothing. Nulls
                    ' are always removed, and invalid items only when X is true.
                    If branch(i) Is Nothing Then
                        branch.RemoveAt(i)
                    ElseIf invalid AndAlso Not branch(i).IsValid Then
                        branch.RemoveAt(i)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Provides an Icon for every component that will be visible in the User Interface.
        ''' Icons need to be 24x24 pixels.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
            End Get
        End Property

        ''' <summary>
        ''' Each component must have a unique Guid to identify it.
        ''' It is vital this Guid doesn't change otherwise old ghx files
        ''' that use the old ID will partially fail during loading.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{70CE4230-DA08-4fce-B29D-63DC42A88585}")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same cleaning as above, plus an E option that deletes branches left with no items after
    ''' cleaning.
    ''' </summary>
    Public Class GH_CleanTreeComponent_OSBOLETE_AS_WELL
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Clean Tree", "Clean", "Removed all null and invalid items from a data tree.", "Sets", "Tree")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("Tree", "T", "Data tree to clean", GH_ParamAccess.tree)
            pManager.AddBooleanParameter("Clean Invalid", "X", "Remove invalid items in addition to null items.", GH_ParamAccess.item, True)
            ' E defaults to False, so empty branches stay unless asked for.
            pManager.AddBooleanParameter("Clean Empty", "E", "Remove empty branches.", GH_ParamAccess.item, False)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.AddGenericParameter("Tree", "T", "Spotless data tree", GH_ParamAccess.tree)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            If DA.Iteration > 0 Then Exit Sub

            ' As above, a list of more than one value raises an error, and solving still continues
            ' with the first value.
            If Params.Input(1).VolatileDataCount > 1 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [X].")
            End If
            If Params.Input(2).VolatileDataCount > 1 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [E].")
            End If

            Dim invalid As Boolean, empty As Boolean
            If Not DA.GetData(1, invalid) Then Exit Sub
            ' Both options must resolve; if either is missing, the output is left untouched.
            If Not DA.GetData(2, empty) Then Exit Sub

            DA.DisableGapLogic()

            Dim source = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
            Dim target = CType(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

            target.Clear()
            target.MergeStructure(source)

            For Each X As List(Of IGH_Goo) In target.Branches
                For h As Integer = X.Count - 1 To 0 Step -1
                    If X(h) Is Nothing Then
                        X.RemoveAt(h)
                    ElseIf invalid AndAlso Not X(h).IsValid Then
                        X.RemoveAt(h)
                    End If
                Next
            Next

            ' Clean empty branches if required.
            If empty Then
                ' Paths are walked backwards because RemovePath shrinks PathCount and shifts later
                ' indices, and Branches(i) has to match Path(i) at the same index.
                For i As Integer = target.PathCount - 1 To 0 Step -1
                    If target.Branches(i).Count = 0 Then
                        target.RemovePath(target.Path(i))
                    End If
                Next
            End If
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{7991bc5f-8a01-4768-bfb0-a39357ac6b84}")
            End Get
        End Property
        Protected Overrides ReadOnly Property HelpDescription As String
            Get
                ' The text uses <BR> tags, which appear as line breaks when the help is shown.
                Return "Removes all null and invalid entries from a Data tree. Whenever an operation fails, it is possible " + _
               "that a null or invalid Data item will be stored in a Data tree. These nulls and invalids tend to spawn " + _
               "further nulls down stream because they trigger computations on invalid inputs. <BR><BR>" + Environment.NewLine + _
               "With this component you can remove all the null and invalid items from a tree and even remove those " + _
               "branches that no longer carry any data items. <BR><BR>" + Environment.NewLine + _
               "This component will not alter the paths of existing branches, but the indices Data items might " + _
               "change if they are preceded by nulls or invalids."
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Current version. Nulls, invalid items and empty branches each have their own switch, and any
    ''' number of extra trees can be cleaned in step with the main tree T.
    ''' </summary>
    Public Class GH_CleanTreeComponent
        Inherits GH_Component
        Implements IGH_VariableParameterComponent

        Public Sub New()
            MyBase.New("Clean Tree", "Clean", "Removed all null and invalid items from a data tree.", "Sets", "Tree")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            ' Unlike the older versions, removing nulls can be turned off here.
            pManager.AddBooleanParameter("Remove Nulls", "N", "Remove null items from the tree.", GH_ParamAccess.item, True)
            pManager.AddBooleanParameter("Remove Invalid", "X", "Remove invalid items from the tree.", GH_ParamAccess.item, True)
            pManager.AddBooleanParameter("Remove Empty", "E", "Remove empty branches from the tree.", GH_ParamAccess.item, False)
            pManager.AddGenericParameter("Tree", "T", "Data tree to clean", GH_ParamAccess.tree)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.AddGenericParameter("Tree", "T", "Spotless data tree", GH_ParamAccess.tree)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            ' Gap logic is disabled before the iteration check, so later iterations also run with
            ' it off before they return.
            DA.DisableGapLogic()

            ' Check configuration
            If DA.Iteration > 0 Then Return
            ' Only the three option inputs are checked. Tree inputs at index 3 and up may hold
            ' many values.
            For i As Integer = 0 To 2
                Dim param = Params.Input(i)
                If param.VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("This component only accepts a single value for [{0}].", param.NickName))
            Next

            ' Get options.
            Dim cleanNulls As Boolean, cleanInvalid As Boolean, cleanEmpty As Boolean
            If Not DA.GetData(0, cleanNulls) Then Return
            If Not DA.GetData(1, cleanInvalid) Then Return
            If Not DA.GetData(2, cleanEmpty) Then Return

            ' Despite its name, this list holds the output structures after they are filled with
            ' copies of their inputs. Entry 0 is the main tree, and later entries are the
            ' synchronous trees.
            Dim sources As New List(Of GH_Structure(Of IGH_Goo))
            ' Output i is paired with input i + 3. With two synchronous trees, outputs 0, 1 and 2
            ' take inputs 3, 4 and 5.
            For ielement As Integer = 0 To Params.Output.Count - 1
                Dim sourc = Params.Input(ielement + 3)
                Dim targe = Params.Output(ielement)

                Dim source = CType(sourc.VolatileData, GH_Structure(Of IGH_Goo))
                Dim target = CType(targe.VolatileData, GH_Structure(Of IGH_Goo))

                target.Clear()
                target.MergeStructure(source)
                sources.Add(target)
            Next

            ' Remove nulls and invalids
            If cleanNulls OrElse cleanInvalid Then
                ' Only paths in the main tree are visited, so a branch that exists only in a
                ' synchronous tree is never cleaned.
                For ipath As Integer = 0 To sources(0).PathCount - 1
                    Dim path = sources(0).Path(ipath)
                    Dim branch = sources(0).Branches(ipath)

                    ' Find all synced branches
                    Dim synced = New List(Of IList)
                    For isource As Integer = 1 To sources.Count - 1
                        ' A synchronous tree with no branch at this path is skipped for this path.
                        Dim otherBranch = sources(isource).Branch(path)
                        If otherBranch IsNot Nothing Then
                            synced.Add(otherBranch)
                        End If
                    Next

                    ' Clean primary branch
                    For i As Integer = branch.Count - 1 To 0 Step -1
                        Dim remove = False
                        ' A null is removed only when cleanNulls is set. A non-null item is
                        ' removed only when cleanInvalid is set and it fails IsValid. With nulls
                        ' off and invalid on, nulls are kept.
                        If branch(i) Is Nothing Then
                            remove = cleanNulls
                        ElseIf cleanInvalid Then
                            remove = Not branch(i).IsValid
                        End If

                        If remove Then
                            branch.RemoveAt(i)

                            ' Remove same item from synced branches
                            For Each otherBranch As IList In synced
                                If (i < otherBranch.Count) Then
                                    otherBranch.RemoveAt(i)
                                End If
                            Next
                        End If
                    Next
                Next
            End If

            ' Remove empty branches
            If cleanEmpty Then
                ' Emptiness is judged only by the main tree. The matching path is removed from
                ' every synchronous tree that has it, even if that branch still holds items.
                For ipath As Integer = sources(0).PathCount - 1 To 0 Step -1
                    Dim path = sources(0).Path(ipath)
                    If sources(0).Branches(ipath).Count > 0 Then Continue For

                    ' Remove path from all sources
                    sources(0).RemovePath(path)
                    For isource As Integer = 1 To sources.Count - 1
                        If sources(isource).PathExists(path) Then sources(isource).RemovePath(path)
                    Next
                Next
            End If
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Primary exposure with a dropdown.
                Return GH_Exposure.primary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{071C3940-A12D-4B77-BB23-42B5D3314A0D}")
            End Get
        End Property

#Region " IGH_VariableParameterComponent Members"
        Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
            ' Inputs 0 to 3 (three options and T) are fixed, so an input can only be added from
            ' index 4. Outputs can be added from index 1, after T.
            If side = GH_ParameterSide.Input Then Return index > 3
            Return index > 0
        End Function

        Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
            If side = GH_ParameterSide.Input Then Return index > 3
            Return index > 0
        End Function

        ''' <summary>
        ''' A pair of generic parameters is made each time. The one for the requested side is
        ''' returned for the framework to insert, and its partner is registered here on the other
        ''' side.
        ''' </summary>
        Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
            Dim sourc = New Param_GenericObject()
            Dim targe = New Param_GenericObject()

            If side = GH_ParameterSide.Input Then
                ' Inserting input 4 registers the partner output at 1, matching the pairing used
                ' in SolveInstance.
                Params.RegisterOutputParam(targe, index - 3)
                Return sourc
            End If

            ' Inserting output k puts its partner input at k + 3.
            Params.RegisterInputParam(sourc, index + 3)
            Return targe
        End Function

        Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
            If side = GH_ParameterSide.Input Then
                ' The partner on the opposite side is removed here. Returning True lets the
                ' framework remove the parameter it asked about.
                Params.UnregisterOutputParameter(Params.Output(index - 3), True)
            Else
                Params.UnregisterInputParameter(Params.Input(index + 3), True)
            End If
            Return True
        End Function
        Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
            ' The loop has no fixed upper bound. It ends at the check below once either side runs
            ' out of paired parameters.
            For i As Integer = 1 To Integer.MaxValue
                Dim insourceidx As Integer = i + 3
                Dim outsourceidx As Integer = i
                ' With inputs 0 to 5 and outputs 0 to 2, i runs 1 and 2, naming inputs 4 and 5 and
                ' outputs 1 and 2 S1 and S2. At i = 3, input index 6 is out of range.
                If insourceidx >= Params.Input.Count OrElse outsourceidx >= Params.Output.Count Then Exit For
                Dim sourc = Params.Input(insourceidx)
                Dim targe = Params.Output(outsourceidx)

                sourc.MutableNickName = False
                ' Paired parameters share the same nickname, so each input's matching output is
                ' easy to find. Nicknames are locked because they are rebuilt from the index every
                ' time.
                sourc.NickName = "S" & i
                sourc.Name = "Synchronous Tree " & i
                sourc.Description = "Tree to clean synchronously with T"
                sourc.Access = GH_ParamAccess.tree
                ' The synced inputs are marked Optional, so one left unconnected does not count as
                ' missing data.
                sourc.Optional = True

                targe.MutableNickName = False
                targe.NickName = "S" & i
                targe.Name = "Synchronous Tree " & i
                targe.Description = "Tree cleaned synchronously with T"
                targe.Access = GH_ParamAccess.tree
            Next
        End Sub
#End Region
    End Class
End Namespace
