' Splits one input data tree into separate outputs, one output per branch, and lets the user add
' or remove outputs. SolveInstance reads the whole input tree from the parameter's volatile data
' during the first iteration. It writes each branch straight into the volatile data of the output
' at the same index and sets that output's nickname to the branch path. The "Match outputs" menu
' item resizes the output list to the input's branch count, then calls
' VariableParameterMaintenance to rename every output, then expires the solution so the new
' outputs get filled.
Imports System
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Summary of GH_ExplodeTreeComponent
  ''' </summary>
  Public Class GH_ExplodeTreeComponent
    Inherits GH_Component
    Implements IGH_VariableParameterComponent
    ''' <summary>
    ''' Initializes a new instance of the GH_ExplodeTreeComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Explode Tree", "BANG!", "Extract all the branches from a tree", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data to explode", GH_ParamAccess.tree)
      ' Optional, so a missing input still reaches SolveInstance, which then labels every output
      ' as empty.
      pManager(0).Optional = True
    End Sub


    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      ' Names, nicknames and descriptions for outputs are set by VariableParameterMaintenance, not
      ' here.
      pManager.AddGenericParameter("", "", "", GH_ParamAccess.tree)
      pManager.AddGenericParameter("", "", "", GH_ParamAccess.tree)
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ExplodeTree_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{74CAD441-2264-45fe-A57D-85034751208A}")
      End Get
    End Property


    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">
    '''   The DA object can be used to retrieve data from input parameters and
    '''   to store data in output parameters.
    ''' </param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      ' The whole tree is handled in the first iteration; later iterations return at once so
      ' branches are not appended twice.
      If DA.Iteration > 0 Then Return

      Dim tree As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      ' An empty or missing tree marks every output as empty and ends the solve.
      If tree Is Nothing OrElse tree.IsEmpty Then
        For i = 0 To Params.Output.Count - 1
          Params.Output(i).NickName = "{ }"
        Next
        Return
      End If

      ' Extra branches are dropped with only a warning: a tree of 5 branches on 2 outputs fills
      ' outputs 0 and 1 only.
      If tree.PathCount > Params.Output.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Tree contains more branches than this component has output parameters.")
      End If

      For i = 0 To Params.Output.Count - 1
        Dim branch As GH_Structure(Of IGH_Goo) = Params.Output(i).VolatileData
        ' Output structures are written directly rather than through DA, so each one is cleared
        ' first to drop data from the previous solve.
        branch.Clear()

        ' Surplus outputs stay empty: with 3 branches and 5 outputs, outputs 3 and 4 show "{ }".
        If i >= tree.PathCount Then
          'Output an empty branch
          Params.Output(i).NickName = "{ }"
        Else
          'Output the actual branch
          Params.Output(i).NickName = tree.Path(i).ToString()
          ' The branch keeps its original path, so output 1 of a tree with paths {0;0} and {0;1}
          ' holds its data under {0;1}.
          branch.AppendRange(tree.Branches(i), tree.Path(i))
        End If
      Next
    End Sub

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
      Menu_AppendItem(menu, "Match outputs", AddressOf Menu_AutoCreateTree_Clicked)
    End Sub

    Private Sub Menu_AutoCreateTree_Clicked(sender As Object, e As EventArgs)
      ' The target is the input's current branch count; an empty input gives 0, and every output
      ' is then removed.
      Dim req_count As Integer = Params.Input(0).VolatileData.PathCount
      If Params.Output.Count = req_count Then Return

      ' Recorded before any change so the whole resize undoes as one step.
      RecordUndoEvent("Explode Match")

      If Params.Output.Count < req_count Then
        While Params.Output.Count < req_count
          ' New outputs are always appended at the end, at an index equal to the current count.
          Dim param = CreateParameter(GH_ParameterSide.Output, Params.Output.Count)
          Params.RegisterOutputParam(param)
        End While
      ElseIf Params.Output.Count > req_count Then
        While Params.Output.Count > req_count
          ' Outputs are removed from the end, so the outputs at lower indices remain.
          Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
        End While
      End If

      ' After resizing, the outputs are renamed by maintenance, and the solution is expired so the
      ' outputs are recomputed.
      Params.OnParametersChanged()
      VariableParameterMaintenance()
      ExpireSolution(True)
    End Sub

    Public Function CanInsertParameter(ByVal side As Kernel.GH_ParameterSide, ByVal index As Int32) As Boolean Implements Kernel.IGH_VariableParameterComponent.CanInsertParameter
      ' Only outputs may be inserted or removed; the single input is fixed.
      Return side = GH_ParameterSide.Output
    End Function

    Public Function CanRemoveParameter(ByVal side As Kernel.GH_ParameterSide, ByVal index As Int32) As Boolean Implements Kernel.IGH_VariableParameterComponent.CanRemoveParameter
      Return side = GH_ParameterSide.Output
    End Function

    Public Function CreateParameter(ByVal side As Kernel.GH_ParameterSide, ByVal index As Int32) As Kernel.IGH_Param Implements Kernel.IGH_VariableParameterComponent.CreateParameter
      Return New Param_GenericObject()
    End Function

    Public Function DestroyParameter(ByVal side As Kernel.GH_ParameterSide, ByVal index As Int32) As Boolean Implements Kernel.IGH_VariableParameterComponent.DestroyParameter
      Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements Kernel.IGH_VariableParameterComponent.VariableParameterMaintenance
      ' Re-applies the input's optional flag and tree access to match RegisterInputParams.
      Params.Input.Item(0).Optional = True
      Params.Input.Item(0).Access = GH_ParamAccess.tree

      For i = 0 To Params.Output.Count - 1
        Params.Output(i).Name = String.Format("Branch {0}", i)
        ' The nickname is reset to "-" until the next solve writes the branch path. It is made
        ' immutable because the solve overwrites it.
        Params.Output(i).NickName = "-"
        Params.Output(i).Description = String.Format("All data inside the branch at index: {0}", i)
        Params.Output(i).MutableNickName = False
        Params.Output(i).Access = GH_ParamAccess.tree
      Next
    End Sub


  End Class
End Namespace
