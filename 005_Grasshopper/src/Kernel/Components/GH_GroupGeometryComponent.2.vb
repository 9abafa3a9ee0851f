Imports Grasshopper.Kernel.Types
Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Provides a component to Group geometry objects.
  ''' </summary>
  Public Class GH_GroupGeometryComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_GroupGeometryComponent component class.
    ''' </summary>
    Public Sub New()
      MyBase.New("群组", "群组", "一组对象成组", "变形", "公用")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{874EEBE7-835B-4f4f-9811-97E031C41597}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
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
      ' List access, so one group is made from each input list.
      pManager.AddGeometryParameter("要群组的对象", "O", "要群组的对象", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGroupParameter("群组后的对象", "G", "群组后的对象", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim objects = New List(Of IGH_GeometricGoo)()
      ' No group is output when the list cannot be read.
      If Not DA.GetDataList(0, objects) Then
        Return
      End If

      Dim group = New GH_GeometryGroup()
      ' Objects keep their input order inside the group.
      group.Objects.AddRange(objects)
      DA.SetData(0, group)
    End Sub
  End Class
End Namespace
