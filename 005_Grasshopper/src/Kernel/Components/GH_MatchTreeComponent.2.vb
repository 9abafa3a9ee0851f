Imports System

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' A component which matches two trees with an equal number of paths
  ''' </summary>
  Public Class GH_MatchTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_MatchTreeComponent class.
    ''' </summary>
    Public Sub New()
      ' Branch contents and branch order come from T. Only the paths come from G.
      MyBase.New("Match Tree", "Match", "Match one data tree with another.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to modify", GH_ParamAccess.tree)
      pManager.AddGenericParameter("Guide", "G", "Data tree to match", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Matched data tree containing the data of T but the layout of G", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Branches are paired by position, not by path. Branch i of T is stored under path i of G.
    ''' Example: T paths {0},{1} with G paths {2;0},{2;1} put T's first branch at {2;0} and its
    ''' second at {2;1}.
    ''' </summary>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      ' Both trees are read whole from VolatileData rather than through DA.
      DA.DisableGapLogic()

      Dim tree As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      Dim guide As GH_Structure(Of IGH_Goo) = Params.Input(1).VolatileData
      Dim output As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

      ' Results are appended straight into the output's volatile data, so whatever is already
      ' there must be removed first.
      output.Clear()

      'Make sure the two trees have the same number of paths
      If tree.PathCount <> guide.PathCount Then
        ' The output was cleared above, so on this error it stays empty.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input trees must have equal number of paths")
        Return
      End If

      For i As Integer = 0 To tree.PathCount - 1
        output.AppendRange(tree.Branches(i), guide.Path(i))
      Next
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_MatchTree_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{46372D0D-82DC-4ACB-ADC3-25D1FDE04C4E}")
      End Get
    End Property

  End Class

End Namespace
