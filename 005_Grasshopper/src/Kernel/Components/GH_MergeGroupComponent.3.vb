Imports System.Drawing
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Provides a component to merge a collection of objects into a group.
  ''' </summary>
  Public Class GH_MergeGroupComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_MergeGroupComponent component class.
    ''' </summary>
    Public Sub New()
      MyBase.New("合并群组", "合并群组", "合并两个群组", "变形", "公用")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{15204C6D-BBA8-403d-9E8F-6660AB8E0DF5}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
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
      ' Both inputs are single groups. Lists of groups are handled one pair at a time.
      pManager.AddGroupParameter("群组A", "A", "第一个群组", GH_ParamAccess.item)
      pManager.AddGroupParameter("群组B", "B", "第二个群组", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGroupParameter("合并后的群组", "G", "合并后的群组", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim group1 As GH_GeometryGroup = Nothing
      Dim group2 As GH_GeometryGroup = Nothing
      ' Both groups are required; if either is missing, no merged group is output.
      If Not DA.GetData(0, group1) OrElse Not DA.GetData(1, group2) Then
        Return
      End If

      Dim result = New GH_GeometryGroup()
      ' A's objects come first, then B's. Nothing is removed, so an object present in both groups
      ' appears twice.
      result.Objects.AddRange(group1.Objects)
      result.Objects.AddRange(group2.Objects)
      DA.SetData(0, result)
    End Sub
  End Class
End Namespace
