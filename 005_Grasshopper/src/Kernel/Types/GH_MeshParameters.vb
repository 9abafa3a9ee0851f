' Wraps a Rhino MeshingParameters value as a Grasshopper goo type so meshing settings can pass
' between components and be duplicated, displayed, saved and loaded. Duplicate goes through the
' copy constructor, so each copy gets its own MeshingParameters object. Write and Read store a
' subset of the settings under fixed keys. Read rebuilds the value from MeshingParameters.Default
' before applying those keys. The nested proxy exposes the settings to a property editor, clamping
' input and writing straight into the owner's value.
Imports System.ComponentModel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  Public Class GH_MeshParameters
    Inherits GH_Goo(Of MeshingParameters)

    ''' <summary>
    ''' Starts from the Coarse preset, whereas Read starts from Default and then applies the stored
    ''' keys.
    ''' </summary>
    Public Sub New()
      Me.m_value = MeshingParameters.Coarse
    End Sub
    ''' <summary>
    ''' Copies fifteen settings one by one into a new MeshingParameters, so later edits to either
    ''' object do not reach the other. A Nothing argument throws a NullReferenceException at the
    ''' first property read.
    ''' </summary>
    Public Sub New(ByVal other As MeshingParameters)
      MyBase.m_value = New MeshingParameters
      MyBase.m_value.ComputeCurvature = other.ComputeCurvature
      MyBase.m_value.GridAmplification = other.GridAmplification
      MyBase.m_value.GridAngle = other.GridAngle
      MyBase.m_value.GridAspectRatio = other.GridAspectRatio
      MyBase.m_value.GridMaxCount = other.GridMaxCount
      MyBase.m_value.GridMinCount = other.GridMinCount
      MyBase.m_value.JaggedSeams = other.JaggedSeams
      MyBase.m_value.MaximumEdgeLength = other.MaximumEdgeLength
      MyBase.m_value.MinimumEdgeLength = other.MinimumEdgeLength
      MyBase.m_value.MinimumTolerance = other.MinimumTolerance
      MyBase.m_value.RefineAngle = other.RefineAngle
      MyBase.m_value.RefineGrid = other.RefineGrid
      MyBase.m_value.RelativeTolerance = other.RelativeTolerance
      MyBase.m_value.SimplePlanes = other.SimplePlanes
      MyBase.m_value.Tolerance = other.Tolerance
    End Sub

    ''' <summary>
    ''' Returns a copy built by the copy constructor, so a proxy editing the duplicate leaves this
    ''' instance unchanged.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateMesherSettings()
    End Function
    Public Function DuplicateMesherSettings() As GH_MeshParameters
      Return New GH_MeshParameters(Me.m_value)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New RhMesherSettings_Proxy(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Every combination of settings is reported valid, and no range checks happen here.
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Parameters for Nurbs->Mesh conversions"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "MeshParameters"
      End Get
    End Property

    ''' <summary>
    ''' Joins the set flags with "+" and then appends the grid count range. For example,
    ''' SimplePlanes and RefineGrid on with counts 16 and 400 give "Meshing Simple+Refine,
    ''' (16~400)". With no flags set, the list part is empty, giving "Meshing , (16~400)".
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim tokens As New List(Of String)
      If (Me.m_value.SimplePlanes) Then
        tokens.Add("Simple")
      End If
      If (Me.m_value.JaggedSeams) Then
        tokens.Add("Jagged")
      End If
      If (Me.m_value.RefineGrid) Then
        tokens.Add("Refine")
      End If
      Return String.Format("Meshing {0}, ({1}~{2})", String.Join("+", tokens.ToArray()), Me.m_value.GridMinCount, Me.m_value.GridMaxCount)
    End Function

    ''' <summary>
    ''' Eleven settings are written, but ComputeCurvature, GridAmplification, GridAspectRatio and
    ''' RefineAngle are not. After a round trip, those four hold whatever MeshingParameters.Default
    ''' gives.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("Refine", MyBase.m_value.RefineGrid)
      writer.SetBoolean("JaggedSeams", MyBase.m_value.JaggedSeams)
      writer.SetBoolean("SimplePlanes", MyBase.m_value.SimplePlanes)

      writer.SetInt32("GridMinCount", MyBase.m_value.GridMinCount)
      writer.SetInt32("GridMaxCount", MyBase.m_value.GridMaxCount)

      writer.SetDouble("Tolerance", MyBase.m_value.Tolerance)
      ' GridAngle is stored under the key "RefineAngle", and Read maps that key back to GridAngle,
      ' so the two must change together.
      writer.SetDouble("RefineAngle", MyBase.m_value.GridAngle)
      writer.SetDouble("MinTolerance", MyBase.m_value.MinimumTolerance)
      writer.SetDouble("RelativeTolerance", MyBase.m_value.RelativeTolerance)
      writer.SetDouble("MinEdgeLength", MyBase.m_value.MinimumEdgeLength)
      writer.SetDouble("MaxEdgeLength", MyBase.m_value.MaximumEdgeLength)
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Assigns Default first so that settings without a key here start from a known baseline. The
    ''' key names must match the ones used in Write.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      MyBase.m_value = MeshingParameters.Default
      MyBase.m_value.RefineGrid = reader.GetBoolean("Refine")
      MyBase.m_value.JaggedSeams = reader.GetBoolean("JaggedSeams")
      MyBase.m_value.SimplePlanes = reader.GetBoolean("SimplePlanes")

      MyBase.m_value.GridMinCount = reader.GetInt32("GridMinCount")
      MyBase.m_value.GridMaxCount = reader.GetInt32("GridMaxCount")

      MyBase.m_value.Tolerance = reader.GetDouble("Tolerance")
      MyBase.m_value.GridAngle = reader.GetDouble("RefineAngle")
      MyBase.m_value.MinimumTolerance = reader.GetDouble("MinTolerance")
      MyBase.m_value.RelativeTolerance = reader.GetDouble("RelativeTolerance")
      MyBase.m_value.MinimumEdgeLength = reader.GetDouble("MinEdgeLength")
      MyBase.m_value.MaximumEdgeLength = reader.GetDouble("MaxEdgeLength")
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Property-grid view of a GH_MeshParameters. Every setter writes into the owner's m_value
    ''' directly, so edits change the owning goo in place rather than a copy.
    ''' </summary>
    Public Class RhMesherSettings_Proxy
      Inherits GH_GooProxy(Of GH_MeshParameters)

      Public Sub New(ByVal owner As GH_MeshParameters)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return False
        End Get
      End Property

      ''' <summary>
      ''' The Category, DisplayName and DefaultValue attributes set the grouping, the labels and
      ''' which values a PropertyGrid shows as changed from their default.
      ''' </summary>
      <Description("Mesh planar Brep faces with a minimum amount of mesh triangles."), Category("Initial Grid"), DisplayName("Simple Planes"), DefaultValue(True)> Public Property SimplePlanes() As Boolean
        Get
          Return MyBase.Owner.m_value.SimplePlanes
        End Get
        Set(ByVal value As Boolean)
          MyBase.Owner.m_value.SimplePlanes = value
        End Set
      End Property

      <Category("Initial Grid"), DisplayName("Aspect Ratio"), DefaultValue(20.0R), Description("Specifies maximum acceptable aspect ratio of quads in the initial grid.")> Public Property AspectRatio() As Double
        Get
          Return MyBase.Owner.m_value.GridAspectRatio
        End Get
        Set(ByVal value As Double)
          ' Negative ratios clamp to zero, so -3 becomes 0.
          value = Math.Max(value, 0)
          MyBase.Owner.m_value.GridAspectRatio = value
        End Set
      End Property

      <Category("Initial Grid"), DisplayName("Minimum Grid size"), DefaultValue(16), Description("Defines minimum initial grid size (number of quads) per Brep face.")> Public Property GridMinCount() As Integer
        Get
          Return MyBase.Owner.m_value.GridMinCount
        End Get
        Set(ByVal value As Integer)
          ' GridMinCount and GridMaxCount are each clamped only at zero, not against each other,
          ' so a minimum above the maximum is accepted.
          value = Math.Max(value, 0)
          MyBase.Owner.m_value.GridMinCount = value
        End Set
      End Property

      <Category("Initial Grid"), DisplayName("Maximum Grid size"), DefaultValue(400), Description("Defines maximum initial grid size (number of quads) per Brep face.")> Public Property GridMaxCount() As Integer
        Get
          Return MyBase.Owner.m_value.GridMaxCount
        End Get
        Set(ByVal value As Integer)
          value = Math.Max(value, 0)
          MyBase.Owner.m_value.GridMaxCount = value
        End Set
      End Property

      <Category("Refinement"), DefaultValue(False), Description("Refine mesh faces when they exceed tolerance accuracy.")> Public Property Refine() As Boolean
        Get
          Return MyBase.Owner.m_value.RefineGrid
        End Get
        Set(ByVal value As Boolean)
          MyBase.Owner.m_value.RefineGrid = value
        End Set
      End Property

      <Category("Refinement"), DefaultValue(0.0R), DisplayName("Deviation Tolerance"), Description("Specifies maximum distance from center of edge to underlying Brep face.")> Public Property Tolerance() As Double
        Get
          Return MyBase.Owner.m_value.Tolerance
        End Get
        Set(ByVal value As Double)
          value = Math.Max(value, 0)
          MyBase.Owner.m_value.Tolerance = value
        End Set
      End Property

      <Category("Refinement"), DefaultValue(0.0R), DisplayName("Angle Tolerance"), Description("Specifies maximum angle (in degrees) between surface normals evaluated at adjacent vertices.")> Public Property AngleTolerance() As Double
        Get
          ' GridAngle is kept in radians, and the editor shows degrees rounded to two decimals, so
          ' 0.5236 rad reads as 30.
          Dim rad As Double = RhinoMath.ToDegrees(Me.Owner.m_value.GridAngle)
          Return Math.Round(rad, 2)
        End Get
        Set(ByVal value As Double)
          ' Input is clamped to 0 through 180 degrees before conversion, so 200 stores pi and -5
          ' stores 0.
          value = Math.Max(value, 0)
          value = Math.Min(value, 180)
          Me.Owner.m_value.GridAngle = RhinoMath.ToRadians(value)
        End Set
      End Property

      <Category("Refinement"), DefaultValue(0.0R), DisplayName("Minimum Edge Length"), Description("Specifies minimum length of edges that qualify for refinement.")> Public Property MinEdgeLength() As Double
        Get
          Return Me.Owner.m_value.MinimumEdgeLength
        End Get
        Set(ByVal value As Double)
          ' As with the other lengths, negative input becomes zero.
          value = Math.Max(value, 0)
          Me.Owner.m_value.MinimumEdgeLength = value
        End Set
      End Property

      <Category("Refinement"), DefaultValue(0.0R), DisplayName("Maximum Edge Length"), Description("Specifies maximum length of edges that is allowed without refinement.")> Public Property MaxEdgeLength() As Double
        Get
          Return Me.Owner.m_value.MaximumEdgeLength
        End Get
        Set(ByVal value As Double)
          value = Math.Max(value, 0)
          Me.Owner.m_value.MaximumEdgeLength = value
        End Set
      End Property

      ''' <summary>
      ''' Plain pass-through with no clamping, like SimplePlanes and Refine.
      ''' </summary>
      <Description("Make sure edges of adjacent Brep faces match without gaps or T-joints."), Category("Post-process"), DisplayName("Jagged Seams"), DefaultValue(False)> Public Property JaggedSeams() As Boolean
        Get
          Return MyBase.Owner.m_value.JaggedSeams
        End Get
        Set(ByVal value As Boolean)
          MyBase.Owner.m_value.JaggedSeams = value
        End Set
      End Property

    End Class

  End Class

End Namespace
