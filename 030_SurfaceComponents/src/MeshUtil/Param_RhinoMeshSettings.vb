' Grasshopper parameter that stores meshing settings as persistent data, together with the
' RhMesherSettings value type it carries. A single value is edited through the context menu.
' Menu_SetSingleClicked picks a starting value, and Prompt_Singular copies it and shows
' RhMesherSettingsDialog with the copy's proxy in a property grid. On OK, the persistent data is
' replaced and the solution is expired. The proxy's properties clamp or convert each edit before
' writing it into the copy's public fields. RhMesherSettings saves and restores its fields by key,
' renders a short summary string and converts to the Rhino SDK's OnMeshParameters.
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports RMA.Rhino
Imports RMA.OpenNURBS

Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports System.ComponentModel

Namespace SurfaceComponents.MeshUtil
  Public Class Param_RhinoMeshSettings
    Inherits GH_PersistentParam(Of RhMesherSettings)
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesher Settings", "Mesh", "Represents a list of Meshing settings.", "Params", "Geometry"), False)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the ribbon tabs.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{C3407FDA-B505-4686-9165-38FE7A9274CF}")
      End Get
    End Property

    ''' <summary>
    ''' Works on a duplicate, so Cancel leaves the caller's value and the stored data untouched; a
    ''' Nothing input starts from the defaults. The property grid edits meshOptions through its
    ''' proxy, so after OK that same object holds the user's changes.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As RhMesherSettings) As GH_GetterResult
      Dim defaultvalue As RhMesherSettings = value
      If defaultvalue Is Nothing Then defaultvalue = RhMesherSettings.Default

      Dim meshOptions As RhMesherSettings = defaultvalue.DuplicateMesherSettings
      Dim dialog As New RhMesherSettingsDialog
      dialog.propSettings.SelectedObject = meshOptions.EmitProxy
      GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)

      Dim prompt_rc As DialogResult = dialog.ShowDialog
      dialog.Dispose()
      If prompt_rc = DialogResult.OK Then
        value = meshOptions
        Return GH_GetterResult.success
      Else : Return GH_GetterResult.cancel
      End If
    End Function

    ''' <summary>
    ''' Entering several values is not offered; returning cancel leaves existing data as it is.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of RhMesherSettings)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(ByVal iMenu As ToolStripDropDown)
      Menu_AppendItem(iMenu, "Set Mesh Options", AddressOf Menu_SetSingleClicked, True, False)
    End Sub

    ''' <summary>
    ''' Left empty so that no menu item for entering several values appears.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal iMenu As ToolStripDropDown)
      'Nullify functionality
    End Sub

    Private Sub Menu_SetSingleClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim values As RhMesherSettings
      ' One stored value is used as the starting point. With several stored values, Nothing makes
      ' Prompt_Singular fall back to the defaults. With none, the defaults are used directly.
      If PersistentDataCount = 1 Then
        values = PersistentData.FirstItem(False)
      ElseIf PersistentDataCount > 1 Then
        values = Nothing
      Else : values = RhMesherSettings.Default
      End If

      Dim rc As GH_GetterResult = Prompt_Singular(values)
      If rc = GH_GetterResult.success Then
        ' On success, every stored value is replaced by the single edited one, and the solution is
        ' expired so downstream components recompute.
        PersistentData.Clear()
        SetPersistentData(values)
        ExpireSolution(True)
      End If
    End Sub

  End Class

  '''<remarks>
  ''' A wrapper class designed to getIGH_Goo type specifically for the Grasshopper template.
  ''' This type should implement a range of getIGH_Goo doctrines without participating in the
  ''' Goo grand unified theory. That means no relationship with GH_Number or other types.
  '''</remarks>
  Public Class RhMesherSettings
    Implements IGH_Goo

#Region "fields"
    ''' <summary>
    ''' Public fields hold the raw settings; only the proxy clamps values, so direct writes and Read
    ''' store whatever they are given. m_fRefineAngle is kept in radians.
    ''' </summary>
    Public m_bRefine As Boolean = False
    Public m_bJaggedSeams As Boolean = True
    Public m_bSimplePlanes As Boolean = True
    Public m_iGridMinCount As Integer = 16
    Public m_iGridMaxCount As Integer = 400
    Public m_fTolerance As Double = 0
    Public m_fAspectRatio As Double = 20
    Public m_fRefineAngle As Double = 0
    Public m_fMinTolerance As Double = 0
    Public m_fRelativeTolerance As Double = 0
    Public m_fMinEdgeLength As Double = 0
    Public m_fMaxEdgeLength As Double = 0
#End Region

#Region "constructors"
    Public Sub New()
      'Do nothing here
    End Sub
    ''' <summary>
    ''' Copies all twelve fields into an independent object, which Duplicate and Prompt_Singular
    ''' rely on so that edits do not reach the source.
    ''' </summary>
    Public Sub New(ByVal other As RhMesherSettings)
      Me.m_iGridMaxCount = other.m_iGridMaxCount
      Me.m_iGridMinCount = other.m_iGridMinCount
      Me.m_bJaggedSeams = other.m_bJaggedSeams
      Me.m_fMaxEdgeLength = other.m_fMaxEdgeLength
      Me.m_fMinEdgeLength = other.m_fMinEdgeLength
      Me.m_fMinTolerance = other.m_fMinTolerance
      Me.m_bRefine = other.m_bRefine
      Me.m_fRefineAngle = other.m_fRefineAngle
      Me.m_fRelativeTolerance = other.m_fRelativeTolerance
      Me.m_bSimplePlanes = other.m_bSimplePlanes
      Me.m_fTolerance = other.m_fTolerance
      Me.m_fAspectRatio = other.m_fAspectRatio
    End Sub
#End Region

#Region "instance methods"
    Public Function Duplicate() As IGH_Goo Implements Grasshopper.Kernel.Types.IGH_Goo.Duplicate
      Return DuplicateMesherSettings()
    End Function
    Public Function DuplicateMesherSettings() As RhMesherSettings
      Return New RhMesherSettings(Me)
    End Function
#End Region

#Region "class methods"
    ''' <summary>
    ''' Each call builds a new object, so a caller may change it without affecting later defaults.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As RhMesherSettings
      Get
        Return New RhMesherSettings()
      End Get
    End Property
#End Region

#Region "Proxy"
    ''' <summary>
    ''' Property-grid view of one settings object: each property reads and writes the owner's fields
    ''' directly, and its attributes supply the grid labels, categories and defaults.
    ''' </summary>
    Public Class RhMesherSettings_Proxy
      Inherits GH_GooProxy(Of RhMesherSettings)
      Public Sub New(ByVal owner As RhMesherSettings)
        MyBase.New(owner)
      End Sub

      Private ReadOnly Property m_owner As RhMesherSettings
        Get
          Return Owner
        End Get
      End Property

      ''' <summary>
      ''' Not parsable, so the settings cannot be set from a text string through the proxy.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return False
        End Get
      End Property

      <DefaultValue(True), Description("Mesh planar BRep faces with a minimum amount of mesh triangles."),
       DisplayName("Simple Planes"), Category("Initial Grid")>
      Public Property SimplePlanes() As Boolean
        Get
          Return m_owner.m_bSimplePlanes
        End Get
        Set(ByVal value As Boolean)
          m_owner.m_bSimplePlanes = value
        End Set
      End Property

      <DefaultValue(20.0), Description("Specifies maximum acceptable aspect ratio of quads in the initial grid."),
      DisplayName("Aspect Ratio"), Category("Initial Grid")>
      Public Property AspectRatio() As Double
        Get
          Return m_owner.m_fAspectRatio
        End Get
        Set(ByVal value As Double)
          ' Values below 1.5 are raised to 1.5; there is no upper bound.
          value = Math.Max(value, 1.5)
          m_owner.m_fAspectRatio = value
        End Set
      End Property

      <DefaultValue(16), Description("Defines minimum initial grid size (number of quads) per BRep face."),
       DisplayName("Minimum Grid size"), Category("Initial Grid")>
      Public Property GridMinCount() As Integer
        Get
          Return m_owner.m_iGridMinCount
        End Get
        Set(ByVal value As Integer)
          ' Raised to at least one quad.
          value = Math.Max(value, 1)
          m_owner.m_iGridMinCount = value
        End Set
      End Property

      <DefaultValue(400), Description("Defines maximum initial grid size (number of quads) per BRep face."),
       DisplayName("Maximum Grid size"), Category("Initial Grid")>
      Public Property GridMaxCount() As Integer
        Get
          Return m_owner.m_iGridMaxCount
        End Get
        Set(ByVal value As Integer)
          ' Raised to at least 16.
          value = Math.Max(value, 16)
          m_owner.m_iGridMaxCount = value
        End Set
      End Property

      <DefaultValue(False), Description("Refine mesh faces when they exceed tolerance accuracy."),
       Category("Refinement")>
      Public Property Refine() As Boolean
        Get
          Return m_owner.m_bRefine
        End Get
        Set(ByVal value As Boolean)
          m_owner.m_bRefine = value
        End Set
      End Property

      <DefaultValue(0.0), Description("Specifies maximum distance from center of edge to underlying BRep face."),
       DisplayName("Deviation Tolerance"), Category("Refinement")>
      Public Property Tolerance() As Double
        Get
          Return m_owner.m_fTolerance
        End Get
        Set(ByVal value As Double)
          ' Negative tolerances become zero.
          value = Math.Max(value, 0)
          m_owner.m_fTolerance = value
        End Set
      End Property

      <DefaultValue(0.0), Description("Specifies maximum angle (in degrees) between surface normals evaluated at adjacent vertices."),
       DisplayName("Angle Tolerance"), Category("Refinement")>
      Public Property AngleTolerance() As Double
        Get
          ' Shown in degrees, rounded to two places. Example: a stored 0.7854 reads back as 45.
          Dim theta As Double = 180 * m_owner.m_fRefineAngle / System.Math.PI
          Return Math.Round(theta, 2)
        End Get
        Set(ByVal value As Double)
          ' Clamped to 0 through 180 degrees before conversion, so 45 stores pi/4 (about 0.7854)
          ' and 270 stores pi.
          value = Math.Max(value, 0)
          value = Math.Min(value, 180)
          value = value / 180 * Math.PI
          m_owner.m_fRefineAngle = value
        End Set
      End Property

      <DefaultValue(0.0), Description("Specifies minimum length of edges that qualify for refinement."),
       DisplayName("Minimum Edge Length"), Category("Refinement")>
      Public Property MinEdgeLength() As Double
        Get
          Return m_owner.m_fMinEdgeLength
        End Get
        Set(ByVal value As Double)
          ' Negative lengths become zero.
          value = Math.Max(value, 0)
          m_owner.m_fMinEdgeLength = value
        End Set
      End Property

      <DefaultValue(0.0), Description("Specifies maximum length of edges that is allowed without refinement."),
      DisplayName("Maximum Edge Length"), Category("Refinement")>
      Public Property MaxEdgeLength() As Double
        Get
          Return m_owner.m_fMaxEdgeLength
        End Get
        Set(ByVal value As Double)
          ' Negative lengths become zero.
          value = Math.Max(value, 0)
          m_owner.m_fMaxEdgeLength = value
        End Set
      End Property

      <DefaultValue(False),
       Description("Make sure edges of adjacent BRep faces match without gaps or T-joints."),
      Category("Post-process"), DisplayName("Stitch Edges")>
      Public Property StitchEdges() As Boolean
        Get
          ' Stitch Edges is the inverse of the stored jagged-seams flag, so the default of True
          ' for jagged seams shows here as False.
          Return Not m_owner.m_bJaggedSeams
        End Get
        Set(ByVal value As Boolean)
          m_owner.m_bJaggedSeams = Not value
        End Set
      End Property

    End Class
    ''' <summary>
    ''' The proxy wraps this instance rather than a copy, so grid edits change this object.
    ''' </summary>
    Public Function EmitProxy() As IGH_GooProxy Implements Grasshopper.Kernel.Types.IGH_Goo.EmitProxy
      Return New RhMesherSettings_Proxy(Me)
    End Function
#End Region

#Region "properties"
    '''<summary>
    ''' Always valid or nullify?
    '''</summary>
    Public ReadOnly Property IsValid() As Boolean Implements Grasshopper.Kernel.Types.IGH_Goo.IsValid
      Get
        ' Every settings object reports itself valid, with an empty reason string.
        Return True
      End Get
    End Property
    Public ReadOnly Property IsValidWhyNot() As String Implements Grasshopper.Kernel.Types.IGH_Goo.IsValidWhyNot
      Get
        Return String.Empty
      End Get
    End Property
    Public ReadOnly Property TypeDescription() As String Implements Grasshopper.Kernel.Types.IGH_Goo.TypeDescription
      Get
        Return "Meshing algorithm settings"
      End Get
    End Property
    Public ReadOnly Property TypeName() As String Implements Grasshopper.Kernel.Types.IGH_Goo.TypeName
      Get
        Return "Mesh Settings"
      End Get
    End Property
#End Region

#Region "conversion"
    ''' <summary>
    ''' Casting is refused in both directions, so no other Grasshopper type converts to or from
    ''' these settings.
    ''' </summary>
    Public Function CastFrom(ByVal source As Object) As Boolean Implements Grasshopper.Kernel.Types.IGH_Goo.CastFrom
      Return False
    End Function
    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements Grasshopper.Kernel.Types.IGH_Goo.CastTo
      Return False
    End Function
    ''' <summary>
    ''' Scripts get the settings object itself.
    ''' </summary>
    Public Function ScriptVariable() As Object Implements Grasshopper.Kernel.Types.IGH_Goo.ScriptVariable
      Return Me
    End Function
#End Region

#Region "overrides"
    ''' <summary>
    ''' Lists the enabled flags joined by "+" and then the grid range; the defaults give "Meshing
    ''' Simple+Jagged, (16~400)".
    ''' </summary>
    Public Overrides Function ToString() As String Implements Grasshopper.Kernel.Types.IGH_Goo.ToString
      Dim subms As New List(Of String)
      If Me.m_bSimplePlanes Then subms.Add("Simple")
      If Me.m_bJaggedSeams Then subms.Add("Jagged")
      If Me.m_bRefine Then subms.Add("Refine")
      Return String.Format("Meshing {0}, ({1}~{2})", String.Join("+", subms.ToArray), Me.m_iGridMinCount, Me.m_iGridMaxCount)
    End Function
#End Region

#Region "rhino conversion"
    ''' <summary>
    ''' Builds Rhino SDK mesh parameters with custom settings on and curvature computation off. It
    ''' copies each stored field, including the minimum and relative tolerances that the proxy does
    ''' not expose. The refine angle is passed on in radians.
    ''' </summary>
    Public Function ToOnMeshParameters() As OnMeshParameters
      Dim _params As New OnMeshParameters
      _params.m_bCustomSettings = True
      _params.m_bComputeCurvature = False
      _params.m_bJaggedSeams = m_bJaggedSeams
      _params.m_bRefine = m_bRefine
      _params.m_bSimplePlanes = m_bSimplePlanes
      _params.m_grid_min_count = m_iGridMinCount
      _params.m_grid_max_count = m_iGridMaxCount
      _params.m_tolerance = m_fTolerance
      _params.m_min_tolerance = m_fMinTolerance
      _params.m_relative_tolerance = m_fRelativeTolerance
      _params.m_refine_angle = m_fRefineAngle
      _params.m_grid_aspect_ratio = m_fAspectRatio
      _params.m_min_edge_length = m_fMinEdgeLength
      _params.m_max_edge_length = m_fMaxEdgeLength
      Return _params
    End Function
#End Region

#Region "io"
    ''' <summary>
    ''' Each field is stored under a fixed key, and Read looks up these same keys, so renaming one
    ''' here stops saved values from being restored.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetBoolean("Refine", Me.m_bRefine)
      writer.SetBoolean("JaggedSeams", Me.m_bJaggedSeams)
      writer.SetBoolean("SimplePlanes", Me.m_bSimplePlanes)
      writer.SetInt32("GridMinCount", Me.m_iGridMinCount)
      writer.SetInt32("GridMaxCount", Me.m_iGridMaxCount)
      writer.SetDouble("Tolerance", Me.m_fTolerance)
      writer.SetDouble("RefineAngle", Me.m_fRefineAngle)
      writer.SetDouble("MinTolerance", Me.m_fMinTolerance)
      writer.SetDouble("RelativeTolerance", Me.m_fRelativeTolerance)
      writer.SetDouble("MinEdgeLength", Me.m_fMinEdgeLength)
      writer.SetDouble("MaxEdgeLength", Me.m_fMaxEdgeLength)
      Return True
    End Function
    ''' <summary>
    ''' Overwrites fields from the stored keys and returns True once every lookup completes.
    ''' </summary>
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Me.m_bRefine = reader.GetBoolean("Refine")
      Me.m_bJaggedSeams = reader.GetBoolean("JaggedSeams")
      Me.m_bSimplePlanes = reader.GetBoolean("SimplePlanes")
      Me.m_iGridMinCount = reader.GetInt32("GridMinCount")
      Me.m_iGridMaxCount = reader.GetInt32("GridMaxCount")
      Me.m_fTolerance = reader.GetDouble("Tolerance")
      Me.m_fRefineAngle = reader.GetDouble("RefineAngle")
      Me.m_fMinTolerance = reader.GetDouble("MinTolerance")
      Me.m_fRelativeTolerance = reader.GetDouble("RelativeTolerance")
      Me.m_fMinEdgeLength = reader.GetDouble("MinEdgeLength")
      Me.m_fMaxEdgeLength = reader.GetDouble("MaxEdgeLength")
      Return True
    End Function
#End Region
  End Class
End Namespace
