' Removes every branch whose item count falls below N0 or above N1, where an N1 of zero or less
' means there is no upper limit. SolveInstance works only on the first iteration. It merges the
' input into the output's volatile data, then walks the output's branches from the last to the
' first and removes the ones that fall outside the limits. A branch survives only if its count is
' between N0 and N1, both included.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component that allows removing small branches from a tree.
  ''' </summary>
  Public Class GH_PruneTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Public constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New("删除分支", "删除分支", "从树中删除小分支.", "集合", "树")
    End Sub

#Region "Custom UI"

#End Region

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要删除分支的树", "T", "要删除分支的树", GH_ParamAccess.tree)
      ' N0 and N1 both default to 0, and an N1 of 0 is turned into "no upper limit" in
      ' SolveInstance.
      pManager.AddIntegerParameter("小分支", "N0", "删除项目数少于N0的分支.", GH_ParamAccess.item, 0)
      pManager.AddIntegerParameter("大分支", "N1", "删除项目数大于N1的分支.", GH_ParamAccess.item, 0)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("删除后的树", "T", "删除后的树", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Gap logic is switched off before the iteration check because the output tree is built by
      ' hand.
      DA.DisableGapLogic()

      ' N0 and N1 have item access, so several values can cause several iterations. Only the first
      ' iteration prunes.
      If DA.Iteration > 0 Then
        Return
      End If

      Dim N0 As Integer, N1 As Integer

      ' These errors do not stop the solve; the first value that DA reads is still used.
      If Params.Input(1).VolatileDataCount > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [N0].")
      End If
      If Params.Input(2).VolatileDataCount > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [N1].")
      End If
      If DA.GetData(1, N0) AndAlso DA.GetData(2, N1) Then
        ' An N1 of zero or less becomes Int32.MaxValue, so only N0 limits the count. With both
        ' inputs left at 0, no count is below 0 or above Int32.MaxValue, so every branch is kept.
        ' With N0 = 2 and N1 = 4, branches of 1 or 5 items are removed and a branch of 3 stays.
        If N1 <= 0 Then N1 = Int32.MaxValue

        Dim T As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
        Dim O As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

        O.Clear()
        O.MergeStructure(T)

        ' Walking from the last index down means that removing a branch cannot shift the branches
        ' not yet visited.
        For i As Integer = O.PathCount - 1 To 0 Step -1
          Dim esize As Integer = O.Branches(i).Count
          ' The path is read before any removal because RemovePath works by path and not by index.
          Dim epath As GH_Path = O.Paths(i)

          If esize < N0 Then
            O.RemovePath(epath)
          ElseIf esize > N1 Then
            O.RemovePath(epath)
          End If
        Next
      End If
    End Sub


    ''' <summary>
    ''' Exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The dropdown flag groups this component with others in a dropdown on the primary panel.
        Return GH_Exposure.primary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_PruneTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{FE769F85-8900-45dd-BA11-EC9CD6C778C6}")
      End Get
    End Property

    ''' <summary>
    ''' Gets the detailed description of this component.
    ''' </summary>
    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Removes all branches from a Tree that carry a special number of Data items. " + _
               "You can supply both a lower and an upper limit for branch pruning. <BR><BR>" + Environment.NewLine + _
               "By default, both limits are set to zero, which indicates that only empty branches will be pruned. " + _
               "If you raise the upper limit to 3, then all branches which contain 3 items or less will be pruned. <BR><BR>" + Environment.NewLine + _
               "Similary, if (lower=5 & upper=9) then all branches that contain between (and including) 5 and 9 items will be removed. <BR><BR>" + Environment.NewLine + _
               "If the upper limit is set to a negative value, it will not be taken into account. " + _
               "Hence, a limit setting of (lower=6 & upper=-1) will remove all branches which contain more than 5 items."
      End Get
    End Property
  End Class
End Namespace
