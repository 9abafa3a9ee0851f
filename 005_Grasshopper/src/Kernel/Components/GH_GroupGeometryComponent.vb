' Wraps a list of geometry into one group item. The whole list is read in one call, and all
' objects are added to a new GH_GeometryGroup in input order. That group is the only output.
Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Summary of GH_GroupGeometry
  ''' </summary>
  Public Class GH_GroupGeometryComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_GroupGeometryComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Group", "Group", "Group a set of objects", "Transform", "Util")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{874EEBE7-835B-4f4f-9811-97E031C41597}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.GroupObjects_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGeometryParameter("Objects", "O", "Objects to group", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGroupParameter("Group", "G", "Grouped objects", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(da As IGH_DataAccess)
      Dim contents = New List(Of IGH_GeometricGoo)()
      ' If the list cannot be retrieved, the solve ends with no output.
      If Not da.GetDataList(0, contents) Then Return

      Dim grp = New GH_GeometryGroup()
      ' Objects are added in input order, and the group holds the same object references as the
      ' list.
      grp.Objects.AddRange(contents)
      da.SetData(0, grp)
    End Sub

  End Class
End Namespace
