' Exposes a RhinoCommon MeshingParameters value in the property grid, grouped into initial grid,
' refinement and post-process settings. MeshingParameters is a class, so each setter changes the
' held object in place instead of copying and reassigning it. IsParsable returns True, which
' advertises that values may also be entered as text. The DefaultValue attributes only tell the
' grid which values count as defaults for display and reset; they initialize nothing.
Imports System.ComponentModel
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Collections
Imports System
Imports GH_IO
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_MeshingParameters
    Inherits GH_Goo(Of Rhino.Geometry.MeshingParameters)

    Public Class RhMesherSettings_Proxy
      Inherits GH_GooProxy(Of GH_MeshingParameters)
      Public Sub New()
        MyBase.New()
      End Sub


      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property

      <[Description]("Mesh planar Brep faces with a minimum amount of mesh triangles.")>
      <DisplayName("Simple Planes")>
      <Category("Initial Grid")>
      <DefaultValue(True)>
      Public Property SimplePlanes() As Boolean
        Get
          Return MyCast.Value.SimplePlanes
        End Get
        Set(value As Boolean)
          MyCast.Value.SimplePlanes = value
        End Set
      End Property

      <[Description]("Specifies maximum acceptable aspect ratio of quads in the initial grid.")>
      <Category("Initial Grid")>
      <DisplayName("Aspect Ratio")>
      <DefaultValue(20.0)>
      Public Property AspectRatio() As Double
        Get
          ' The grid name AspectRatio maps to the GridAspectRatio setting.
          Return MyCast.Value.GridAspectRatio
        End Get
        Set(value As Double)
          MyCast.Value.GridAspectRatio = value
        End Set
      End Property

      <[Description]("Defines minimum initial grid size (number of quads) per Brep face.")>
      <DisplayName("Minimum Grid size")>
      <Category("Initial Grid")>
      <DefaultValue(16)>
      Public Property GridMinCount() As Integer
        Get
          ' GridMinCount and GridMaxCount are separate settings, and each passes its value through
          ' without comparing it to the other.
          Return MyCast.Value.GridMinCount
        End Get
        Set(value As Integer)
          MyCast.Value.GridMinCount = value
        End Set
      End Property

      <[Description]("Defines maximum initial grid size (number of quads) per Brep face.")>
      <DisplayName("Maximum Grid size")>
      <Category("Initial Grid")>
      <DefaultValue(400)>
      Public Property GridMaxCount() As Integer
        Get
          Return MyCast.Value.GridMaxCount
        End Get
        Set(value As Integer)
          MyCast.Value.GridMaxCount = value
        End Set
      End Property

      <[Description]("Refine mesh faces when they exceed tolerance accuracy.")>
      <Category("Refinement")>
      <DefaultValue(False)>
      Public Property Refine() As Boolean
        Get
          ' The grid name Refine maps to the RefineGrid setting.
          Return MyCast.Value.RefineGrid
        End Get
        Set(value As Boolean)
          MyCast.Value.RefineGrid = value
        End Set
      End Property

      <[Description]("Specifies maximum distance from center of edge to underlying Brep face.")>
      <Category("Refinement")>
      <DisplayName("Deviation Tolerance")>
      <DefaultValue(0.0)>
      Public Property Tolerance() As Double
        Get
          ' The deviation tolerance passes through without unit conversion, unlike the angle
          ' below.
          Return MyCast.Value.Tolerance
        End Get
        Set(value As Double)
          MyCast.Value.Tolerance = value
        End Set
      End Property

      <[Description]("Specifies maximum angle (in degrees) between surface normals evaluated at adjacent vertices.")>
      <Category("Refinement")>
      <DisplayName("Angle Tolerance")>
      <DefaultValue(0.0)>
      Public Property AngleTolerance() As Double
        Get
          ' RefineAngle is stored in radians and shown in degrees. Entering 30 stores about 0.5236
          ' rad, and reading it back converts to 30, up to rounding.
          Return Rhino.RhinoMath.ToDegrees(MyCast.Value.RefineAngle)
        End Get
        Set(value As Double)
          MyCast.Value.RefineAngle = Rhino.RhinoMath.ToRadians(value)
        End Set
      End Property

      <[Description]("Specifies minimum length of edges that qualify for refinement.")>
      <Category("Refinement")>
      <DisplayName("Minimum Edge Length")>
      <DefaultValue(0.0)>
      Public Property MinEdgeLength() As Double
        Get
          ' The grid name MinEdgeLength maps to MinimumEdgeLength, and MaxEdgeLength below maps to
          ' MaximumEdgeLength.
          Return MyCast.Value.MinimumEdgeLength
        End Get
        Set(value As Double)
          MyCast.Value.MinimumEdgeLength = value
        End Set
      End Property

      <[Description]("Specifies maximum length of edges that is allowed without refinement.")>
      <Category("Refinement")>
      <DisplayName("Maximum Edge Length")>
      <DefaultValue(0.0)>
      Public Property MaxEdgeLength() As Double
        Get
          Return MyCast.Value.MaximumEdgeLength
        End Get
        Set(value As Double)
          MyCast.Value.MaximumEdgeLength = value
        End Set
      End Property

      <[Description]("Make sure edges of adjacent Brep faces match without gaps or T-joints.")>
      <DisplayName("Jagged Seams")>
      <Category("Post-process")>
      <DefaultValue(False)>
      Public Property JaggedSeams() As Boolean
        Get
          Return MyCast.Value.JaggedSeams
        End Get
        Set(value As Boolean)
          MyCast.Value.JaggedSeams = value
        End Set
      End Property

    End Class
  End Class
End Namespace
