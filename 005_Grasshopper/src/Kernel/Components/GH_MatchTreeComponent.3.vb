Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Provides a component to match trees.
  ''' </summary>
  Public Class GH_MatchTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_MatchTreeComponent component class.
    ''' </summary>
    Public Sub New()
      MyBase.New("匹配", "匹配", "将一棵树与另棵树匹配.", "集合", "树")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("被匹配的树", "T", "被匹配的树", GH_ParamAccess.tree)
      pManager.AddGenericParameter("用来匹配的树", "G", "用来匹配的树", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("匹配后的树", "T", "匹配后的树包含被匹配的树的数据，以用来匹配的树的布局", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Both trees are read whole from the parameters' volatile data, not item by item through DA.
      DA.DisableGapLogic()

      Dim FilterStructure = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim LayoutStructure = DirectCast(Params.Input(1).VolatileData, GH_Structure(Of IGH_Goo))
      Dim OutStructure = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      ' Clear first so a new solution does not append onto the data left by the last one.
      OutStructure.Clear()

      ' Branches are paired by position, so the path counts must be equal. On a mismatch the
      ' output stays empty because it was cleared above.
      If FilterStructure.PathCount <> LayoutStructure.PathCount Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input trees must have equal number of paths")
        Return
      End If

      ' Branch i of T is placed under path i of G. Item counts inside branches are never compared,
      ' and no data from G is used. For example, T paths {0},{1} and G paths {5;0},{5;1} put T's
      ' first branch at {5;0}.
      For i = 0 To FilterStructure.PathCount - 1
        OutStructure.AppendRange(FilterStructure.Branches(i), LayoutStructure.Path(i))
      Next
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{46372D0D-82DC-4ACB-ADC3-25D1FDE04C4E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_MatchTree_24x24
      End Get
    End Property
  End Class
End Namespace
