Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Provides a component to ungroup an object.
  ''' </summary>
  Public Class GH_UngroupGeometryComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_UngroupGeometryComponent component class.
    ''' </summary>
    Public Sub New()
      MyBase.New("解散群组", "解散群组", "解散群组", "变形", "公用")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{A45F59C8-11C1-4ea7-9E10-847061B80D75}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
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
      ' Item access, so each input group is expanded on its own.
      pManager.AddGroupParameter("要解散的群组", "G", "要解散的群组", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGeometryParameter("解散群组后的对象", "O", "解散群组后的对象", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim group As GH_GeometryGroup = Nothing
      ' No objects are output when no group is read.
      If Not DA.GetData(0, group) Then
        Return
      End If

      ' The members come out in the order the group stores them, as one list per group.
      DA.SetDataList(0, group.Objects)
    End Sub
  End Class
End Namespace
