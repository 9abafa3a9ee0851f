' Collapses the whole input tree into one branch by merging it into the output's volatile data and
' flattening with no target path. Unlike GH_FlattenTreeComponent it has no path input. Exposure
' returns hidden, so the component is kept off the component tabs.
Imports System
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  Public Class GH_FlattenTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Flatten Tree", "Flatten", "Removes all branching information from a data tree.", "Sets", "Tree")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data stream to flatten", GH_ParamAccess.tree)
      ' Tree access makes SolveInstance receive the whole input tree in one call instead of one
      ' call per branch.
      pManager(0).Access = GH_ParamAccess.tree
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Squished data", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim tree As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      Dim result As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

      ' The output is filled directly rather than through DA, so gap logic must not add branches
      ' of its own.
      DA.DisableGapLogic()

      ' The output is cleared and then merged, so Flatten works on a structure that starts empty
      ' and holds exactly the input's branches.
      result.Clear()
      result.MergeStructure(tree)
      ' Passing Nothing leaves the target path to Flatten itself, whereas GH_FlattenTreeComponent
      ' passes the path from its P input.
      result.Flatten(Nothing)
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_FlattenStructure_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{A13FCD5D-81AF-4337-A32E-28DD7E23AE4C}")
      End Get
    End Property
  End Class
End Namespace
