Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas.CanvasEvents
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  Public Class GH_SplitGroupComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initialises a new instance of the <see cref="GH_SplitGroupComponent"/> class.
    ''' </summary>
    Sub New()
      MyBase.New("Split Group", "GSplit", "Split a group", "Transform", "Util")
    End Sub

    ''' <summary>
    ''' Gets the Unique ID for this Component object.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' This GUID identifies the component type in saved documents, so changing it stops
        ' existing files from finding this component.
        Return New Guid("{FD03419E-E1CC-4603-8A57-6DFA56ED5DEC}")
      End Get
    End Property
    ''' <summary>
    ''' Gets the Icon for this Component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.SplitGroup_24x24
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
      pManager.AddGroupParameter("Group", "G", "Group to split", GH_ParamAccess.item)
      pManager.AddIntegerParameter("Indices", "I", "Split indices", GH_ParamAccess.list)
      pManager.AddBooleanParameter("Wrap", "W", "Wrap indices", GH_ParamAccess.item, False)
    End Sub

    ''' <summary>
    ''' Registers all output parameters.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGroupParameter("Group A", "A", "Group including all the indices", GH_ParamAccess.item)
      pManager.AddGroupParameter("Group B", "B", "Group excluding all the indices (hidden)", GH_ParamAccess.item)
      ' Output B starts with its preview hidden.
      pManager.HideParameter(1)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim group As GH_GeometryGroup = Nothing
      Dim indices As New List(Of Integer)()
      Dim wrap As Boolean = False
      ' If any input cannot be read, the solve ends and neither output is set.
      If (Not DA.GetData(Of GH_GeometryGroup)(0, group) OrElse Not DA.GetDataList(Of Integer)(1, indices) OrElse Not DA.GetData(Of Boolean)(2, wrap)) Then
        Return
      End If
      ' Without wrap, an index outside 0 to Count-1 matches no object and is simply ignored by the
      ' loop below.
      If (wrap) Then
        For i As Integer = 0 To indices.Count - 1
          indices(i) = GH_MathUtil.WrapInteger(indices(i), group.Objects.Count)
        Next
      End If
      Dim g As New GH_GeometryGroup()
      Dim h As New GH_GeometryGroup()
      For index As Integer = 0 To group.Objects.Count - 1
        ' Each object is tested once. Duplicate indices have no extra effect, and output order
        ' follows the group, not the index list. For example, indices {3, 1} on 5 objects put
        ' objects 1 and 3 in A and objects 0, 2 and 4 in B.
        If (indices.Contains(index)) Then
          g.Objects.Add(group.Objects(index))
          ' A name is copied only when an object lands in that output, so an empty output group
          ' keeps its default name.
          g.Name = group.Name
        Else
          h.Objects.Add(group.Objects(index))
          h.Name = group.Name
        End If
      Next
      DA.SetData(0, g)
      DA.SetData(1, h)
    End Sub
  End Class
End Namespace
