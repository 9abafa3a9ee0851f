Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas.CanvasEvents
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  Public Class GH_MergeGroupComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initialises a new instance of the <see cref="GH_MergeGroupComponent"/> class.
    ''' </summary>
    Sub New()
      MyBase.New("Merge Group", "GMerge", "Merge two geometry sets", "Transform", "Util")
    End Sub

    ''' <summary>
    ''' Gets the Unique ID for this Component object.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' This GUID identifies the component type in saved documents, so changing it stops
        ' existing files from finding this component.
        Return New Guid("{15204C6D-BBA8-403d-9E8F-6660AB8E0DF5}")
      End Get
    End Property
    ''' <summary>
    ''' Gets the Icon for this Component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.MergeGroups_24x24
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
      pManager.AddGroupParameter("Group A", "A", "First group", GH_ParamAccess.item)
      pManager.AddGroupParameter("Group B", "B", "Second group", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Registers all output parameters.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGroupParameter("Group", "G", "Merged group", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim groupA As GH_GeometryGroup = Nothing
      Dim groupB As GH_GeometryGroup = Nothing
      ' Both groups are required. AndAlso skips reading B once A fails, and a missing A or B
      ' leaves the output empty for this iteration.
      If (DA.GetData(Of GH_GeometryGroup)(0, groupA) AndAlso DA.GetData(Of GH_GeometryGroup)(1, groupB)) Then
        Dim group As New GH_GeometryGroup()
        ' A's objects come first, then B's. Objects present in both are kept twice, because
        ' nothing removes duplicates.
        group.Objects.AddRange(groupA.Objects)
        group.Objects.AddRange(groupB.Objects)
        ' The merged group takes A's name, so B's name is always dropped.
        group.Name = groupA.Name
        DA.SetData(0, group)
      End If
    End Sub
  End Class
End Namespace
