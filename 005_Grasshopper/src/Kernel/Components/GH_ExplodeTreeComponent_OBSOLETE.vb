' Copies each branch of an input tree into a separate output, with a variable number of outputs.
' It is hidden from the component tabs and has its own component id. The solve runs once and fills
' outputs in index order until it runs out of either outputs or branches. Outputs are managed
' through the IGH_VarParamComponent interface. Only the output side is variable. ConstructVariable
' makes a generic parameter nicknamed with its index, and ParametersModified renumbers, renames
' and describes every output after a change. Output nicknames show the output index, not the
' branch path.
Imports System

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Summary of GH_ExplodeTreeComponent
  ''' </summary>
  Public Class GH_ExplodeTreeComponent_OBSOLETE
    Inherits GH_Component
    Implements IGH_VarParamComponent

    ''' <summary>
    ''' Initializes a new instance of the GH_ExplodeTreeComponent_OBSOLETE class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Explode Tree", "BANG!", "Extract all the branches from a tree", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to explode", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Branch 0", "0", "First branch in tree", GH_ParamAccess.tree)
      pManager.AddGenericParameter("Branch 1", "1", "Second branch in tree", GH_ParamAccess.tree)

      ' Nicknames stay fixed because they always hold the output index set by ParametersModified.
      pManager(0).MutableNickName = False
      pManager(1).MutableNickName = False
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ExplodeTree_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{8A470A35-D673-4779-A65E-BA95765E59E4}")
      End Get
    End Property

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      ' Only the first iteration does work, so each branch is appended once.
      If DA.Iteration > 0 Then Return

      Dim tree As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      ' An empty or missing tree returns without touching the outputs or their nicknames.
      If tree Is Nothing OrElse tree.IsEmpty Then Return
      If tree.PathCount > Params.Output.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Tree contains more branches than this component has output parameters.")
      End If

      For i As Integer = 0 To Params.Output.Count - 1
        ' Stops at the smaller count: with 3 outputs and 2 branches, outputs 0 and 1 are filled
        ' and output 2 gets nothing.
        If i = tree.PathCount Then Exit For
        Dim branch As GH_Structure(Of IGH_Goo) = Params.Output(i).VolatileData
        ' The branch keeps its original path.
        branch.AppendRange(tree.Branches(i), tree.Path(i))
      Next
    End Sub

#Region "IGH_VarParamComponent"
    Public ReadOnly Property IsInputVariable As Boolean Implements Kernel.IGH_VarParamComponent.IsInputVariable
      Get
        Return False
      End Get
    End Property

    Public ReadOnly Property IsOutputVariable As Boolean Implements Kernel.IGH_VarParamComponent.IsOutputVariable
      Get
        Return True
      End Get
    End Property

    Public Function IsVariableParam(ByVal e As Kernel.GH_VarParamEventArgs) As Boolean Implements Kernel.IGH_VarParamComponent.IsVariableParam
      ' Input-side parameters are never variable; every output parameter is.
      If e.Side = GH_VarParamSide.Input Then Return False
      Return True
    End Function

    Public Function ConstructVariable(ByVal e As Kernel.GH_VarParamEventArgs) As Kernel.IGH_Param Implements Kernel.IGH_VarParamComponent.ConstructVariable
      ' The nickname comes from the insertion index; ParametersModified renumbers all outputs
      ' whenever it runs for the output side.
      Dim par = New Param_GenericObject() With {
          .NickName = e.Index.ToString(),
          .MutableNickName = False
      }
      Return par
    End Function

    Public Sub ManagerConstructed(ByVal side As Kernel.GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements Kernel.IGH_VarParamComponent.ManagerConstructed
    End Sub

    Public Sub ParametersModified(ByVal side As Kernel.GH_VarParamSide) Implements Kernel.IGH_VarParamComponent.ParametersModified
      If side = GH_VarParamSide.Output Then
        For i As Integer = 0 To Params.Output.Count - 1
          Dim par As IGH_Param = Params.Output(i)
          par.MutableNickName = False
          ' Outputs are renumbered by position: after output 1 of three is removed, the old output
          ' 2 becomes "1" and "Branch 1".
          par.NickName = i.ToString()
          par.Name = String.Format("Branch {0}", par.NickName)

          Select Case i
            Case 0 : Params.Output(i).Description = "First branch in tree"
            Case 1 : Params.Output(i).Description = "Second branch in tree"
            Case 2 : Params.Output(i).Description = "Third branch in tree"
            Case 3 : Params.Output(i).Description = "Fourth branch in tree"
            Case 4 : Params.Output(i).Description = "Fifth branch in tree"
            Case 5 : Params.Output(i).Description = "Sixth branch in tree"
            Case 6 : Params.Output(i).Description = "Seventh branch in tree"
            Case 7 : Params.Output(i).Description = "Eighth branch in tree"
            Case 8 : Params.Output(i).Description = "Ninth branch in tree"
            Case 9 : Params.Output(i).Description = "Tenth branch in tree"
            ' Past the tenth output the description uses a 1-based number, so i = 10 gives "Branch
            ' number 11".
            Case Else : Params.Output(i).Description = String.Format("Branch number {0}", i + 1)
          End Select
        Next
      End If
    End Sub
#End Region
  End Class
End Namespace
