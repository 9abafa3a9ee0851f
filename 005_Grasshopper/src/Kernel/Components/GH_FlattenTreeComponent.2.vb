' Flattens a data tree into a single branch whose path comes from the second input, and that path
' defaults to {0}. SolveInstance merges the input tree into the output parameter's volatile data
' and then flattens that output structure in place. Because the result is written straight into
' the output's volatile data, DA is used only to read the path.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component to flatten a data tree.
  ''' </summary>
  Public Class GH_FlattenTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Public constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New("拍平", "拍平", "将树形数据变成线性数据.", "集合", "树")
    End Sub

#Region "Custom UI"

#End Region

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要拍平的树", "T", "要拍平的树", GH_ParamAccess.tree)
      pManager.AddPathParameter("要拍平的树路径", "P", "要拍平的树路径", GH_ParamAccess.item)
      ' Persistent data gives P the default {0} when nothing is connected, so an unwired path
      ' input still yields a valid target branch.
      DirectCast(pManager(1), Kernel.Parameters.Param_StructurePath).SetPersistentData(New GH_StructurePath(New GH_Path(0)))
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("拍平后的树", "T", "拍平后的树", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim path As GH_StructurePath = Nothing

      ' A missing or invalid path returns before the output structure is touched.
      If Not DA.GetData(1, path) Then Return
      If Not path.IsValid Then Return


      ' Gap logic is switched off because the output tree is built by hand and no branches should
      ' be added for it by the data access.
      DA.DisableGapLogic()

      Dim T As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      Dim O As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

      ' Clearing first keeps results from an earlier solve out of the output. Merging T into O
      ' then lets Flatten rearrange O's branches instead of the input's.
      O.Clear()
      O.MergeStructure(T)
      ' For example, branches {0;0} = [a, b] and {1} = [c] with P = {2} leave one branch {2}
      ' holding a, b and c.
      O.Flatten(path.Value)
    End Sub

    ''' <summary>
    ''' Exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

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
        Return New Guid("{F80CFE18-9510-4b89-8301-8E58FAF423BB}")
      End Get
    End Property


  End Class
End Namespace
