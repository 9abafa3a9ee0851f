Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Summary of GH_MergeGroupComponent
  ''' </summary>
  Public Class GH_MergeGroupComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_MergeGroupComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Merge Group", "GMerge", "Merge two groups", "Transform", "Util")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{15204C6D-BBA8-403d-9E8F-6660AB8E0DF5}")
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.MergeGroups_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quinary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGroupParameter("Group A", "A", "First group", GH_ParamAccess.item)
      pManager.AddGroupParameter("Group B", "B", "Second group", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGroupParameter("Group", "G", "Merged group", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="da">
    '''   The da object can be used to retrieve data from input parameters and
    '''   to store data in output parameters.
    ''' </param>
    Protected Overrides Sub SolveInstance(da As Kernel.IGH_DataAccess)
      Dim grp_a As GH_GeometryGroup = Nothing
      Dim grp_b As GH_GeometryGroup = Nothing

      ' Both groups are required. If either cannot be collected, no merged group is output.
      If Not da.GetData(0, grp_a) OrElse Not da.GetData(1, grp_b) Then Return

      ' The merge goes into a new group, so neither input group's Objects list is extended. The
      ' result holds A's objects followed by B's, with duplicates kept.
      Dim output = New GH_GeometryGroup()
      output.Objects.AddRange(grp_a.Objects)
      output.Objects.AddRange(grp_b.Objects)

      da.SetData(0, output)
    End Sub
  End Class
End Namespace
