Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component linked to <see cref="GH_GeometryGroup"/>.
  ''' </summary>
  Public Class GH_UngroupGeometryComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initialises a new instance of the <see cref="GH_UngroupGeometryComponent"/> class.
    ''' </summary>
    Sub New()
      MyBase.New("Ungroup", "Ungroup", "Ungroup a geometry set", "Transform", "Util")
    End Sub

    ''' <summary>
    ''' Gets the Unique ID for this Component object.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' This GUID identifies the component type in saved documents, so changing it stops
        ' existing files from finding this component.
        Return New Guid("{A45F59C8-11C1-4ea7-9E10-847061B80D75}")
      End Get
    End Property
    ''' <summary>
    ''' Gets the Icon for this Component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.UngroupObjects_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Registers all input parameters.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGroupParameter("Group", "G", "Group to break up", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Registers all output parameters.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGeometryParameter("Geometry", "G", "Geometry inside the set", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim group As GH_GeometryGroup = Nothing

      ' If no group arrives, no output is set for this iteration. Otherwise the output lists the
      ' group's objects in their stored order.
      If (DA.GetData(Of GH_GeometryGroup)(0, group)) Then
        DA.SetDataList(0, group.Objects)
      End If
    End Sub
  End Class
End Namespace
