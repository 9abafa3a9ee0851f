' Wraps a Rhino MeshingParameters object, the settings that control turning Breps into meshes, as
' a Grasshopper data item. Duplicates copy fifteen settings into a fresh instance, so a copy and
' its source do not share one settings object. Write stores eleven settings under fixed keys. Read
' rebuilds from MeshingParameters.Default before loading them, so settings left out of the archive
' take default values. The nested proxy edits the owner's settings object in place through
' property-grid properties; these clamp negative numbers and convert the angle between degrees and
' radians.
Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  Public Class GH_MeshingParameters
    Inherits GH_Goo(Of MeshingParameters)

    ''' <summary>
    ''' Starts from Rhino's fast render-mesh preset.
    ''' </summary>
    Public Sub New()
      m_value = MeshingParameters.FastRenderMesh
    End Sub

    ''' <summary>
    ''' other must not be Nothing, and the widening operator below filters Nothing before calling
    ''' here. Copying property by property yields an independent object, so later edits through a
    ''' proxy do not reach the caller's instance.
    ''' </summary>
    Public Sub New(other As MeshingParameters)
      m_value = New MeshingParameters With {
        .ComputeCurvature = other.ComputeCurvature,
        .GridAmplification = other.GridAmplification,
        .GridAngle = other.GridAngle,
        .GridAspectRatio = other.GridAspectRatio,
        .GridMaxCount = other.GridMaxCount,
        .GridMinCount = other.GridMinCount,
        .JaggedSeams = other.JaggedSeams,
        .MaximumEdgeLength = other.MaximumEdgeLength,
        .MinimumEdgeLength = other.MinimumEdgeLength,
        .MinimumTolerance = other.MinimumTolerance,
        .RefineAngle = other.RefineAngle,
        .RefineGrid = other.RefineGrid,
        .RelativeTolerance = other.RelativeTolerance,
        .SimplePlanes = other.SimplePlanes,
        .Tolerance = other.Tolerance
      }
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateMesherSettings()
    End Function

    Public Function DuplicateMesherSettings() As GH_MeshingParameters
      Return New GH_MeshingParameters(m_value)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New RhMesherSettings_Proxy(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Every combination of settings is accepted; no range checks are made here.
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Parameters for Nurbs->Mesh conversions"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "MeshParameters"
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' For example, SimplePlanes and RefineGrid set with grid counts 16 and 400 give "Meshing
      ' Simple+Refine, (16~400)". With no flags set, the text reads "Meshing , (16~400)".
      Dim SB As New List(Of String)
      If m_value.SimplePlanes Then SB.Add("Simple")
      If m_value.JaggedSeams Then SB.Add("Jagged")
      If m_value.RefineGrid Then SB.Add("Refine")
      Return String.Format("Meshing {0}, ({1}~{2})", String.Join("+", SB.ToArray), m_value.GridMinCount, m_value.GridMaxCount)
    End Function

    Public Shared Widening Operator CType(meshingParameters As MeshingParameters) As GH_MeshingParameters
      ' A null Rhino value converts to Nothing rather than to a wrapper around default settings.
      If meshingParameters Is Nothing Then Return Nothing
      Return New GH_MeshingParameters(meshingParameters)
    End Operator

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("Refine", m_value.RefineGrid)
      writer.SetBoolean("JaggedSeams", m_value.JaggedSeams)
      writer.SetBoolean("SimplePlanes", m_value.SimplePlanes)
      writer.SetInt32("GridMinCount", m_value.GridMinCount)
      writer.SetInt32("GridMaxCount", m_value.GridMaxCount)
      writer.SetDouble("Tolerance", m_value.Tolerance)
      ' GridAngle is stored under the key "RefineAngle", and Read loads that key back into
      ' GridAngle, so the pair stays symmetric. The RefineAngle setting itself is not written.
      writer.SetDouble("RefineAngle", m_value.GridAngle)
      writer.SetDouble("MinTolerance", m_value.MinimumTolerance)
      writer.SetDouble("RelativeTolerance", m_value.RelativeTolerance)
      writer.SetDouble("MinEdgeLength", m_value.MinimumEdgeLength)
      writer.SetDouble("MaxEdgeLength", m_value.MaximumEdgeLength)
      ' Base data is written after the settings, matching Read, which also calls the base last.
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Starting from the default preset means settings absent from the archive, such as
      ' GridAspectRatio or ComputeCurvature, take their default values instead of the ones held
      ' before Read.
      m_value = MeshingParameters.Default
      m_value.RefineGrid = reader.GetBoolean("Refine")
      m_value.JaggedSeams = reader.GetBoolean("JaggedSeams")
      m_value.SimplePlanes = reader.GetBoolean("SimplePlanes")
      m_value.GridMinCount = reader.GetInt32("GridMinCount")
      m_value.GridMaxCount = reader.GetInt32("GridMaxCount")
      m_value.Tolerance = reader.GetDouble("Tolerance")
      m_value.GridAngle = reader.GetDouble("RefineAngle")
      m_value.MinimumTolerance = reader.GetDouble("MinTolerance")
      m_value.RelativeTolerance = reader.GetDouble("RelativeTolerance")
      m_value.MinimumEdgeLength = reader.GetDouble("MinEdgeLength")
      m_value.MaximumEdgeLength = reader.GetDouble("MaxEdgeLength")
      Return MyBase.Read(reader)
    End Function


    Public Class RhMesherSettings_Proxy
      Inherits GH_GooProxy(Of GH_MeshingParameters)

      Public Sub New(owner As GH_MeshingParameters)
        MyBase.New(owner)
      End Sub

      ''' <summary>
      ''' Reports that this value cannot be parsed from text.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return False
        End Get
      End Property

      ''' <summary>
      ''' Each property reads and writes Owner.m_value directly. MeshingParameters is a class, so
      ''' edits change the owner's settings object without reassignment. DefaultValue marks the
      ''' value a property grid treats as unchanged.
      ''' </summary>
      <Category("Initial Grid"), DisplayName("Simple Planes"), Description("Mesh planar Brep faces with a minimum amount of mesh triangles."), DefaultValue(True)> Public Property SimplePlanes As Boolean
        Get
          Return Owner.m_value.SimplePlanes
        End Get
        Set(value As Boolean)
          Owner.m_value.SimplePlanes = value
        End Set
      End Property
      <Category("Initial Grid"), DisplayName("Aspect Ratio"), Description("Specifies maximum acceptable aspect ratio of quads in the initial grid."), DefaultValue(20.0)> Public Property AspectRatio As Double
        Get
          Return Owner.m_value.GridAspectRatio
        End Get
        Set(value As Double)
          ' Negative ratios are clamped to zero; no upper bound is applied.
          value = Math.Max(value, 0)
          Owner.m_value.GridAspectRatio = value
        End Set
      End Property
      <Category("Initial Grid"), DisplayName("Minimum Grid size"), Description("Defines minimum initial grid size (number of quads) per Brep face."), DefaultValue(16)> Public Property GridMinCount As Integer
        Get
          Return Owner.m_value.GridMinCount
        End Get
        Set(value As Integer)
          ' The two grid counts clamp at zero independently, so nothing here keeps GridMinCount at
          ' or below GridMaxCount.
          value = Math.Max(value, 0)
          Owner.m_value.GridMinCount = value
        End Set
      End Property
      <Category("Initial Grid"), DisplayName("Maximum Grid size"), Description("Defines maximum initial grid size (number of quads) per Brep face."), DefaultValue(400)> Public Property GridMaxCount As Integer
        Get
          Return Owner.m_value.GridMaxCount
        End Get
        Set(value As Integer)
          value = Math.Max(value, 0)
          Owner.m_value.GridMaxCount = value
        End Set
      End Property

      <Category("Refinement"), Description("Refine mesh faces when they exceed tolerance accuracy."), DefaultValue(False)> Public Property Refine As Boolean
        Get
          Return Owner.m_value.RefineGrid
        End Get
        Set(value As Boolean)
          Owner.m_value.RefineGrid = value
        End Set
      End Property
      <Category("Refinement"), DisplayName("Deviation Tolerance"), Description("Specifies maximum distance from center of edge to underlying Brep face."), DefaultValue(0.0)> Public Property Tolerance As Double
        Get
          Return Owner.m_value.Tolerance
        End Get
        Set(value As Double)
          ' Negative tolerances become zero, which is also the declared default.
          value = Math.Max(value, 0)
          Owner.m_value.Tolerance = value
        End Set
      End Property
      <Category("Refinement"), DisplayName("Angle Tolerance"), Description("Specifies maximum angle (in degrees) between surface normals evaluated at adjacent vertices."), DefaultValue(0.0)> Public Property AngleTolerance As Double
        Get
          ' The angle is kept in radians and shown in degrees rounded to two decimals, so 0.5236
          ' radians displays as 30.
          Return Math.Round(Rhino.RhinoMath.ToDegrees(Owner.m_value.GridAngle), 2)
        End Get
        Set(value As Double)
          ' Input is clamped to 0..180 degrees before conversion. For example, 200 becomes 180 and
          ' is stored as pi radians, while -5 is stored as 0.
          value = Math.Max(value, 0)
          value = Math.Min(value, 180)
          Owner.m_value.GridAngle = Rhino.RhinoMath.ToRadians(value)
        End Set
      End Property
      <Category("Refinement"), DisplayName("Minimum Edge Length"), Description("Specifies minimum length of edges that qualify for refinement."), DefaultValue(0.0)> Public Property MinEdgeLength As Double
        Get
          Return Owner.m_value.MinimumEdgeLength
        End Get
        Set(value As Double)
          ' Negative lengths become zero.
          value = Math.Max(value, 0)
          Owner.m_value.MinimumEdgeLength = value
        End Set
      End Property
      <Category("Refinement"), DisplayName("Maximum Edge Length"), Description("Specifies maximum length of edges that is allowed without refinement."), DefaultValue(0.0)> Public Property MaxEdgeLength As Double
        Get
          Return Owner.m_value.MaximumEdgeLength
        End Get
        Set(value As Double)
          ' This uses the same clamp as MinEdgeLength; the two lengths are not checked against
          ' each other.
          value = Math.Max(value, 0)
          Owner.m_value.MaximumEdgeLength = value
        End Set
      End Property

      <Category("Post-process"), DisplayName("Jagged Seams"), Description("Make sure edges of adjacent Brep faces match without gaps or T-joints."), DefaultValue(False)> Public Property JaggedSeams As Boolean
        Get
          Return Owner.m_value.JaggedSeams
        End Get
        Set
          ' The value is stored unchanged, since boolean settings need no clamping.
          Owner.m_value.JaggedSeams = value
        End Set
      End Property
    End Class

  End Class
End Namespace
