' Does the reverse of grouping: it takes one group and outputs the objects it holds as a list. The
' objects keep the order in which the group stores them.
Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Summary of GH_UngroupGeometry
  ''' </summary>
  Public Class GH_UngroupGeometryComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_UngroupGeometryComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Ungroup", "Ungroup", "Ungroup a set of objects", "Transform", "Util")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{A45F59C8-11C1-4ea7-9E10-847061B80D75}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.UngroupObjects_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGroupParameter("Group", "G", "Group to break up", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGeometryParameter("Objects", "O", "Objects inside group", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(da As IGH_DataAccess)
      Dim grp As GH_GeometryGroup = Nothing
      ' If no group is retrieved, nothing is output for this iteration.
      If da.GetData(0, grp) Then
        ' The group's own object list is passed as the output list.
        da.SetDataList(0, grp.Objects)
      End If
    End Sub

  End Class
End Namespace
