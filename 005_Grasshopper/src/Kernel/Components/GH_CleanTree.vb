' Grasshopper components that rework a whole data tree: three generations of a tree cleaner that
' drop null or invalid items and optionally empty branches, an upgrader that swaps the first
' cleaner for the second, a null tester, a branch pruner and a grafter. Each SolveInstance does
' its work only in the first iteration. It casts the input parameter's volatile data to a
' GH_Structure, clears the output parameter's volatile structure, merges the input into it and
' then edits that output structure in place. Control values are read with GetData. Supplying more
' than one value to a control input adds an error message but does not stop the solve.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components

  ''' <summary>
  ''' Component to clean a Data tree of nulls.
  ''' </summary>
  Public Class GH_CleanTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Clean Tree", "Clean", "Remove all null and invalid entries from a Data Tree.", "Sets", "Tree")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this component off the toolbar; GH_CleanComponentUpgrader below
        ' maps its id to GH_CleanTreeComponent_OSBOLETE_AS_WELL.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      Call pManager.AddGenericParameter("Tree", "T", "Data Tree to clean", GH_ParamAccess.item)
      Call pManager.AddBooleanParameter("Invalid", "X", "Remove invalid entries in addition to null entries.", GH_ParamAccess.item, True)

      ' The tree input is registered with item access and then switched to tree access, so the
      ' whole structure is available in one solve.
      pManager(0).Access = GH_ParamAccess.tree
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      Call pManager.AddGenericParameter("Data", "D", "Spotless data", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      ' The whole tree is handled in the first iteration, so any later iteration returns at once
      ' instead of rebuilding the output.
      If DA.Iteration > 0 Then Return
      ' Only a message is added here; the solve still goes on with whatever GetData returns for
      ' input 1.
      If Params.Input(1).VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single input boolean.")

      Dim removeInvalid As Boolean = False
      ' If the boolean cannot be read, the method returns before the output structure is cleared
      ' or filled.
      If Not DA.GetData(1, removeInvalid) Then Return

      ' The output is filled by writing its volatile structure directly rather than through
      ' SetData, so the per-iteration gap handling is switched off.
      DA.DisableGapLogic()

      ' Both casts assume the generic parameters hold GH_Structure(Of IGH_Goo); any other
      ' structure type would make CType throw.
      Dim input As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim target As GH_Structure(Of IGH_Goo) = CType(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      ' Clearing first means the output holds only this solve's paths; MergeStructure then adds
      ' every path and item of the input.
      target.Clear()
      target.MergeStructure(input)

      For Each branch As List(Of IGH_Goo) In target.Branches
        ' Walking each branch from the last index down to 0 keeps the indices still to visit valid
        ' after RemoveAt shifts later items left; e.g. [a, null, b]: i=2 keeps b, i=1 removes null
        ' giving [a, b], i=0 keeps a.
        For i As Integer = branch.Count - 1 To 0 Step -1
          ' Null items are removed whatever X says; IsValid is only called on items that are not
          ' Nothing.
          If branch(i) Is Nothing Then
            branch.RemoveAt(i)
          ElseIf removeInvalid AndAlso Not branch(i).IsValid Then
            branch.RemoveAt(i)
          End If
        Next
      Next
    End Sub

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{70CE4230-DA08-4fce-B29D-63DC42A88585}")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Second cleaner: it cleans items the same way as the first, but adds an E input that also
  ''' deletes branches left without items, and its output has tree access.
  ''' </summary>
  Public Class GH_CleanTreeComponent_OSBOLETE_AS_WELL
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Clean Tree", "Clean", "Removed all null and invalid items from a data tree.", "Sets", "Tree")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to clean", GH_ParamAccess.tree)
      pManager.AddBooleanParameter("Clean Invalid", "X", "Remove invalid items in addition to null items.", GH_ParamAccess.item, True)
      ' E defaults to False, so empty branches are kept unless asked for.
      pManager.AddBooleanParameter("Clean Empty", "E", "Remove empty branches.", GH_ParamAccess.item, False)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Spotless data tree", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      If DA.Iteration > 0 Then Return

      '** INPUT OF CONTROL PARAMETERS ***************************************************************

      If Params.Input(1).VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [X].")
      If Params.Input(2).VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [E].")

      Dim noInvalids As Boolean
      Dim noEmpties As Boolean

      ' If either control cannot be read, the solve stops before the output structure is touched.
      If Not DA.GetData(1, noInvalids) Then Return
      If Not DA.GetData(2, noEmpties) Then Return

      '** PREPARE STRUCTURES ************************************************************************

      DA.DisableGapLogic()

      Dim input As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim target As GH_Structure(Of IGH_Goo) = CType(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      ' The output is rebuilt from scratch on every solve, then cleaned in place below.
      target.Clear()
      target.MergeStructure(input)

      '** CLEAN STRUCTURE **************************************************************************

      For Each branch As List(Of IGH_Goo) In target.Branches
        For i As Integer = branch.Count - 1 To 0 Step -1
          If branch(i) Is Nothing Then
            branch.RemoveAt(i)
          ElseIf noInvalids AndAlso Not branch(i).IsValid Then
            branch.RemoveAt(i)
          End If
        Next
      Next

      ' Empty branches are removed only after item cleaning, so a branch emptied by that cleaning
      ' goes as well as one that was empty to begin with.
      If noEmpties Then
        ' Paths are visited by index from the end because RemovePath shortens the path list; a
        ' forward loop would skip the entry after each removal.
        For i As Integer = target.PathCount - 1 To 0 Step -1
          ' Branches(i) and Path(i) refer to the same entry, so the path removed is the one whose
          ' branch was counted.
          If target.Branches(i).Count = 0 Then target.RemovePath(target.Path(i))
        Next
      End If
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{7991BC5F-8A01-4768-BFB0-A39357AC6B84}")
      End Get
    End Property
    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        Return "Removes all null and invalid entries from a Data tree. Whenever an operation fails, it is possible that a null or invalid Data item will be stored in a Data tree. These nulls and invalids tend to spawn further nulls down stream because they trigger computations on invalid inputs. <BR><BR>" + Environment.NewLine + _
        "With this component you can remove all the null and invalid items from a tree and even remove those branches that no longer carry any data items. <BR><BR>" + Environment.NewLine + _
        "This component will not alter the paths of existing branches, but the indices Data items might change if they are preceded by nulls or invalids."
      End Get
    End Property

  End Class
  ''' <summary>
  ''' Upgrader for saved documents: UpgradeFrom returns the id of GH_CleanTreeComponent_OBSOLETE and
  ''' UpgradeTo returns the id of GH_CleanTreeComponent_OSBOLETE_AS_WELL.
  ''' </summary>
  Public Class GH_CleanComponentUpgrader
    Implements IGH_UpgradeObject

    Public Function Upgrade(ByVal target As Grasshopper.Kernel.IGH_DocumentObject, ByVal document As Grasshopper.Kernel.GH_Document) As Grasshopper.Kernel.IGH_DocumentObject Implements Grasshopper.Kernel.IGH_UpgradeObject.Upgrade


      ' Only components can be swapped; any other document object gives Nothing.
      Dim _target As IGH_Component = TryCast(target, IGH_Component)
      If _target Is Nothing Then Return Nothing


      ' SwapComponents puts the component with the UpgradeTo id in place of the old one; a Nothing
      ' result ends the upgrade without further changes.
      Dim _new As IGH_Component = GH_UpgradeUtil.SwapComponents(_target, UpgradeTo)
      If _new Is Nothing Then Return Nothing


      'Inject new control.
      Dim EmptyCull As New Param_Boolean
      EmptyCull.Name = "Clean Empty"
      EmptyCull.NickName = "E"
      EmptyCull.Description = "Remove empty branches"
      ' The persistent value False matches the E default of the newer component, so an upgraded
      ' document still keeps empty branches as it did before.
      EmptyCull.SetPersistentData(False)

      ' The injected E input is registered on the swapped component; its SolveInstance reads E
      ' from input index 2.
      _new.Params.RegisterInputParam(EmptyCull)

      Return _new
    End Function

    Public ReadOnly Property UpgradeFrom As Guid Implements IGH_UpgradeObject.UpgradeFrom
      Get
        Return New Guid("{70CE4230-DA08-4fce-B29D-63DC42A88585}")
      End Get
    End Property

    Public ReadOnly Property UpgradeTo As Guid Implements IGH_UpgradeObject.UpgradeTo
      Get
        Return New Guid("{7991BC5F-8A01-4768-BFB0-A39357AC6B84}")
      End Get
    End Property

    Public ReadOnly Property Version As Date Implements IGH_UpgradeObject.Version
      Get
        Return New Date(2011, 12, 5, 20, 45, 0)
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Current cleaner. N, X and E are inputs 0–2, T is input 3 and output 0. Further pairs S1, S2…
  ''' may be added, where input i+3 pairs with output i. Every item removed from a branch of T at
  ''' index i is also removed at index i from the branch with the same path in each S tree, so the
  ''' trees stay aligned item for item.
  ''' </summary>
  Public Class GH_CleanTreeComponent
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

    Public Sub New()
      MyBase.New("Clean Tree", "Clean", "Removed all null and invalid items from a data tree.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddBooleanParameter("Remove Nulls", "N", "Remove null items from the tree.", GH_ParamAccess.item, True)
      pManager.AddBooleanParameter("Remove Invalid", "X", "Remove invalid items from the tree.", GH_ParamAccess.item, True)
      pManager.AddBooleanParameter("Remove Empty", "E", "Remove empty branches from the tree.", GH_ParamAccess.item, False)
      ' T must stay at index 3: SolveInstance, the insert and remove rules and
      ' VariableParameterMaintenance all count synchronous inputs from index 4.
      pManager.AddGenericParameter("Tree", "T", "Data tree to clean", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Spotless data tree", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      '** STEP 1: Disable GAP logic which will completely screw us over.
      DA.DisableGapLogic()
      ' Gap logic is turned off before the iteration check, so it is disabled for every iteration,
      ' not only the first.
      If DA.Iteration > 0 Then Return

      '** STEP 2: Input Retrieval
      For i As Integer = 0 To 2
        Dim p As IGH_Param = Params.Input(i)
        ' The nickname is put into the message, so it names N, X or E, whichever got several
        ' values.
        If p.VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("This component only accepts a single value for [{0}].", p.NickName))
      Next

      Dim nullCull As Boolean
      Dim invCull As Boolean
      Dim empCull As Boolean
      If Not DA.GetData(0, nullCull) Then Return
      If Not DA.GetData(1, invCull) Then Return
      If Not DA.GetData(2, empCull) Then Return

      '** STEP 3: Setup internal structures
      Dim OutTrees As New List(Of GH_Structure(Of IGH_Goo))

      ' One entry per output, taken from input i+3; OutTrees(0) is the copy of T and OutTrees(w)
      ' the copy of Sw, e.g. with S1 and S2 there are 3 outputs fed by inputs 3, 4 and 5.
      For i As Integer = 0 To Params.Output.Count - 1
        Dim inp As IGH_Param = Params.Input(i + 3)
        Dim outp As IGH_Param = Params.Output(i)

        Dim source As GH_Structure(Of IGH_Goo) = CType(inp.VolatileData, GH_Structure(Of IGH_Goo))
        Dim target As GH_Structure(Of IGH_Goo) = CType(outp.VolatileData, GH_Structure(Of IGH_Goo))

        target.Clear()
        target.MergeStructure(source)

        OutTrees.Add(target)
      Next

      '** STEP 4: Process CLEAN logic. 
      If nullCull OrElse invCull Then
        ' Only T's items decide what is removed; its paths and branches drive the loop.
        For q As Integer = 0 To OutTrees(0).PathCount - 1
          Dim pth As GH_Path = OutTrees(0).Path(q)
          Dim bnch As List(Of IGH_Goo) = OutTrees(0).Branches(q)

          Dim otherbranches As New List(Of IList)
          For w As Integer = 1 To OutTrees.Count - 1
            ' An S tree without T's path gets Nothing here and is left alone for this branch.
            Dim otherBranch As IList = OutTrees(w).Branch(pth)
            If otherBranch IsNot Nothing Then
              otherbranches.Add(otherBranch)
            End If
          Next

          ' Reverse order keeps i valid in T and in every collected S branch after each RemoveAt.
          For i As Integer = bnch.Count - 1 To 0 Step -1
            Dim dealWithIt As Boolean = False

            ' A null item is removed only when N is True; a non-null item only when X is True and
            ' IsValid returns False.
            If bnch(i) Is Nothing Then
              dealWithIt = nullCull
            Else
              If invCull Then
                dealWithIt = Not bnch(i).IsValid
              End If
            End If

            If dealWithIt Then
              bnch.RemoveAt(i)
              For Each otherBranch As IList In otherbranches
                ' Indices past the end of a shorter S branch are skipped; e.g. T [a, null, c] with
                ' S [1, 2]: i=1 is removed from both, giving [a, c] and [1]; had the null sat at
                ' i=2, S would stay [1, 2].
                If i >= otherBranch.Count Then Continue For
                otherBranch.RemoveAt(i)
              Next
            End If
          Next
        Next
      End If

      '** STEP 5: Process EMPTY logic.
      If empCull Then
        ' Reverse order again because RemovePath shrinks T's path list while it is indexed.
        For i As Integer = OutTrees(0).PathCount - 1 To 0 Step -1
          Dim pth As GH_Path = OutTrees(0).Path(i)
          ' Only T's emptiness counts: an S path goes only when T's branch at that path is empty,
          ' and an empty S branch beside a filled T branch is kept.
          If OutTrees(0).Branches(i).Count <= 0 Then
            OutTrees(0).RemovePath(pth)
            For q As Integer = 1 To OutTrees.Count - 1
              If OutTrees(q).PathExists(pth) Then OutTrees(q).RemovePath(pth)
            Next
          End If
        Next
      End If
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{071C3940-A12D-4B77-BB23-42B5D3314A0D}")
      End Get
    End Property

#Region "IGH_VariableParameterComponent implementation"
    ''' <summary>
    ''' Inputs 0–3 (N, X, E, T) and output 0 (T) are fixed; only positions after them accept new or
    ''' removed parameters.
    ''' </summary>
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
      If side = GH_ParameterSide.Input Then
        Return (index > 3)
      Else
        Return (index > 0)
      End If
    End Function
    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
      If side = GH_ParameterSide.Input Then
        Return (index > 3)
      Else
        Return (index > 0)
      End If
    End Function
    ''' <summary>
    ''' Both an input and an output are created, but only the one for the requested side is
    ''' returned. The other is registered here at the mirrored index (input i+3 ↔ output i), e.g.
    ''' inserting an input at 5 registers an output at 2.
    ''' </summary>
    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
      Dim inp As New Param_GenericObject
      Dim otp As New Param_GenericObject


      If side = GH_ParameterSide.Input Then
        Params.RegisterOutputParam(otp, index - 3)
        Return inp
      Else
        Params.RegisterInputParam(inp, index + 3)
        Return otp
      End If
    End Function
    ''' <summary>
    ''' Only the partner at the mirrored index is unregistered here, e.g. removing output 2
    ''' unregisters input 5; True is returned in every case.
    ''' </summary>
    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
      If side = GH_ParameterSide.Input Then
        Params.UnregisterOutputParameter(Params.Output(index - 3), True)
      Else
        Params.UnregisterInputParameter(Params.Input(index + 3), True)
      End If
      Return True
    End Function
    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
      ' Renames every synchronous pair so numbering stays contiguous. The loop starts at 1 because
      ' output 0 and input 3 are T, and it exits at the first index where either list runs out.
      ' Example: inputs N,X,E,T,A,B and outputs T,C,D make A/C S1 and B/D S2, then stop at i=3.
      For i As Integer = 1 To Integer.MaxValue
        Dim pos As Integer = i + 3
        Dim neg As Integer = i

        If pos >= Params.Input.Count OrElse neg >= Params.Output.Count Then Exit For

        Dim Ip As IGH_Param = Params.Input(pos)
        Dim Op As IGH_Param = Params.Output(neg)

        ' Nicknames are locked and rewritten to S1, S2… on both sides, so a pair always shares one
        ' name.
        Ip.MutableNickName = False
        Ip.NickName = "S" & i
        Ip.Name = "Synchronous Tree " & i
        Ip.Description = "Tree to clean synchronously with T"
        Ip.Access = GH_ParamAccess.tree
        ' Synchronous inputs are optional, so an unconnected S input does not hold up the solve.
        Ip.Optional = True

        Op.MutableNickName = False
        Op.NickName = "S" & i
        Op.Name = "Synchronous Tree " & i
        Op.Description = "Tree cleaned synchronously with T"
        Op.Access = GH_ParamAccess.tree
      Next
    End Sub
#End Region
  End Class

  ''' <summary>
  ''' Tester component that returns whether or not an item in a data tree is null.
  ''' </summary>
  Public Class GH_IsNullDataComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Null Check", "Null", "Test all items in a data tree for null.", "Sets", "Tree")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      Call pManager.AddGenericParameter("Data", "D", "Data tree to test", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      Call pManager.AddBooleanParameter("Null", "N", "True if corresponding item is null", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Yields one boolean per input item at the same path and index, True only where the item is
    ''' Nothing; invalid items that are not Nothing still give False.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      If DA.Iteration > 0 Then Return

      DA.DisableGapLogic()

      Dim input As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      ' The output is cast to a GH_Boolean structure, matching the boolean parameter registered as
      ' output.
      Dim output As GH_Structure(Of GH_Boolean) = CType(Params.Output(0).VolatileData, GH_Structure(Of GH_Boolean))

      output.Clear()
      For i As Integer = 0 To input.PathCount - 1
        Dim pth As GH_Path = input.Path(i)
        Dim branch As IList = input.Branch(i)

        Dim nulls As New List(Of GH_Boolean)
        For j As Integer = 0 To branch.Count - 1
          If branch(j) Is Nothing Then
            nulls.Add(New GH_Boolean(True))
          Else
            nulls.Add(New GH_Boolean(False))
          End If
        Next

        output.AppendRange(nulls, pth)
      Next
    End Sub

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_IsNull_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{E6859D1E-2B3D-4704-93EA-32714ACAE176}")
      End Get
    End Property
  End Class

  Public Class GH_PruneTreeComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Prune Tree", "Prune", "Remove small branches from a Data Tree.", "Sets", "Tree")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to prune", GH_ParamAccess.tree)
      pManager.AddIntegerParameter("Minimum", "N0", "Remove branches with fewer than N0 items.", GH_ParamAccess.item, 0)
      ' Both limits default to 0, and a maximum of 0 means no upper limit.
      pManager.AddIntegerParameter("Maximum", "N1", "Remove branches with more than N1 items (use zero to ignore upper limit).", GH_ParamAccess.item, 0)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Pruned tree", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      DA.DisableGapLogic()

      If DA.Iteration > 0 Then Return
      If Params.Input(1).VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [N0].")
      If Params.Input(2).VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [N1].")

      Dim minimum As Integer
      Dim maximum As Integer

      If Not DA.GetData(1, minimum) Then Return
      If Not DA.GetData(2, maximum) Then Return

      ' A maximum of zero or less becomes Integer.MaxValue, which no branch Count can exceed.
      If maximum <= 0 Then maximum = Integer.MaxValue

      Dim input As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim output As GH_Structure(Of IGH_Goo) = CType(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      output.Clear()
      output.MergeStructure(input)

      ' Reverse order because RemovePath shortens the path list. Example: minimum 2, maximum 0
      ' removes branches with 0 or 1 items; minimum 0, maximum 3 removes branches with more than 3
      ' items; with both at 0 neither test can be met.
      For i As Integer = output.PathCount - 1 To 0 Step -1
        Dim length As Integer = output.Branches(i).Count
        Dim path As GH_Path = output.Paths(i)

        If length < minimum Then
          output.RemovePath(path)
          Continue For
        End If
        If length > maximum Then
          output.RemovePath(path)
          Continue For
        End If
      Next
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_PruneTree_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{FE769F85-8900-45dd-BA11-EC9CD6C778C6}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        Return "Removes all branches from a Tree that carry a special number of Data items. You can supply both a lower and an upper limit for branch pruning. <BR><BR>" + Environment.NewLine + _
        "By default, both limits are set to zero, which indicates that only empty branches will be pruned. If you raise the upper limit to 3, then all branches which contain 3 items or less will be pruned. <BR><BR>" + Environment.NewLine + _
        "Similary, if (lower=5 & upper=9) then all branches that contain between (and including) 5 and 9 items will be removed. <BR><BR>" + Environment.NewLine + _
        "If the upper limit is set to a negative value, it will not be taken into account. Hence, a limit setting of (lower=6 & upper=-1) will remove all branches which contain more than 5 items."
      End Get
    End Property

  End Class

  Public Class GH_GraftTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Graft Tree", "Graft", "Graft a tree by adding an extra branch for every data item.", "Sets", "Tree")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data to graft", GH_ParamAccess.tree)
      ' S defaults to False, so null items get a branch of their own unless stripping is asked
      ' for.
      pManager.AddBooleanParameter("Strip", "S", "Do not create branches for null items", GH_ParamAccess.item, False)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Graft result", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      If DA.Iteration > 0 Then Return
      If Params.Input(1).VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [S].")

      Dim skip As Boolean = False
      ' If S cannot be read, the solve ends before the output is cleared.
      If Not DA.GetData(1, skip) Then Return

      DA.DisableGapLogic()

      Dim input As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim output As GH_Structure(Of IGH_Goo) = CType(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      output.Clear()
      ' The output starts as a merge of the whole input, then each of its branches is grafted in
      ' the loop below.
      output.MergeStructure(input)

      ' Paths are taken from input because each Graft call changes the paths of output.
      ' Null items get a branch of their own unless S asks to strip them.
      For Each path As GH_Path In input.Paths
        output.Graft(If(skip, GH_GraftMode.None, GH_GraftMode.GraftNullItems), path)
      Next
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Graft_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{10A8674B-F4BB-4fdf-A56E-94DC606ECF33}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        Return "Typically, data items are stored in branches at specific index values (0 for the first item, 1 for the second item, and so on and so forth) and branches are stored in trees at specific branch paths, for example: {0;1}, which indicates the second sub-branch of the first main branch. <BR><BR>" + Environment.NewLine + _
        "By Flattening a tree, all branching information is removed and all the Data items in that tree are appended to a single branch. Grafting is somewhat like the opposite of this operation; it creates a new branch for every single data item. For example, imagine we have a tree with 2 branches: <BR><BR>" + Environment.NewLine + _
        "A = {0;0}<BR>" + Environment.NewLine + _
        "B = {0;1}<BR><BR>" + Environment.NewLine + _
        "Each branch contains 3 data items (index from 0 to 2). <BR><BR> " + Environment.NewLine + _
        "When we graft this tree, we end up with 6 branches, each of which contains only a single item: <BR><BR>" + Environment.NewLine + _
        "Aa = {0;0;0}<BR>" + Environment.NewLine + _
        "Ab = {0;0;1}<BR>" + Environment.NewLine + _
        "Ac = {0;0;2}<BR>" + Environment.NewLine + _
        "Ba = {0;1;0}<BR>" + Environment.NewLine + _
        "Bb = {0;1;1}<BR>" + Environment.NewLine + _
        "Bc = {0;1;2}"
      End Get
    End Property
  End Class

End Namespace
