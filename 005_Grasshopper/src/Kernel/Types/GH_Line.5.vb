' Wraps a Rhino line segment as Grasshopper geometry that can be transformed, morphed, baked into
' a Rhino document and drawn as a wire in viewport previews. Transform changes the stored segment
' in place and returns the same instance, whereas Morph leaves it untouched and returns a new
' curve. Casting out reaches only the line type. The nested proxy lets a property grid edit each
' endpoint coordinate and the length, or pick a new line interactively.
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a Grasshopper line.
  ''' </summary>
  Public Class GH_Line
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Line)
    Implements IGH_BakeAwareData, IGH_PreviewData

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal line As Rhino.Geometry.Line)
      MyBase.New(line)
    End Sub
    ''' <summary>
    ''' Line is a structure, so the other instance's segment is copied, and the two do not share
    ''' state.
    ''' </summary>
    Public Sub New(ByVal other As GH_Line)
      MyBase.New(other.m_value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateLine
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateLine
    End Function
    Public Function DuplicateLine() As GH_Line
      Return New GH_Line(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatLineValidity(Me.m_value, "Line")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      ' Point3d is a structure, so transforming these locals leaves the stored line unchanged.
      Dim pt1 As Point3d = m_value.From
      Dim pt2 As Point3d = m_value.To
      pt1.Transform(xform)
      pt2.Transform(xform)

      Dim newbox As New BoundingBox(pt1, pt2)

      ' After the transform either endpoint can lie past the other on any axis; MakeValid puts
      ' minimum and maximum back in order per axis.
      newbox.MakeValid()

      Return newbox
    End Function

    Public Overrides Function ToString() As String
      Return GH_Format.FormatLine(Me)
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "一个空间直线段"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "直线"
      End Get
    End Property

    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As Grasshopper.Kernel.Types.IGH_GeometricGoo
      ' An invalid line is not transformed, and Nothing is returned instead of this instance.
      If (Not Me.IsValid) Then
        Return Nothing
      End If

      ' The segment is changed in place, so the returned object is this same instance and anyone
      ' holding it sees the new position.
      m_value.Transform(xform)

      Return Me
    End Function
    Public Overrides Function Morph(ByVal xmorph As Rhino.Geometry.SpaceMorph) As Grasshopper.Kernel.Types.IGH_GeometricGoo
      If (Not Me.IsValid) Then
        Return Nothing
      End If

      ' A morph can bend a straight segment, so the line is first turned into a NURBS curve and
      ' the result comes back as a GH_Curve rather than a line; the stored line is not changed.
      Dim crv As NurbsCurve = m_value.ToNurbsCurve
      xmorph.Morph(crv)
      Return New GH_Curve(crv)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHLine(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds for the line type and for any type it can be assigned to, such as Object; the
      ' value goes through Object so the generic CType compiles.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_line)) Then
        Dim obj As Object = m_value
        target = CType(obj, T)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Stored as six coordinates under the key "Line": start X, Y, Z, then end X, Y, Z.
      writer.SetLine("Line", New GH_IO.Types.GH_Line(m_value.From.X, m_value.From.Y, m_value.From.Z, m_value.To.X, m_value.To.Y, m_value.To.Z))
      Return True
    End Function

#Region "IGH_BakeAwareData Members"
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (Not Me.IsValid) Then
        Return False
      End If
      ' Segments shorter than 1e-32 are treated as zero length and are not added; in both refusal
      ' cases obj_guid is left as it was.
      If (m_value.Length < 1.0E-32) Then
        Return False
      End If

      ' The new object's id is handed back through the ByRef argument.
      obj_guid = doc.Objects.AddLine(m_value, att)
      Return True
    End Function
#End Region

#Region "IGH_PreviewData Members"
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Left empty because a line has no surface to shade, so only the wire pass draws it.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As Grasshopper.Kernel.GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As Grasshopper.Kernel.GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      args.Pipeline.DrawLine(m_value, args.Color, args.Thickness)
    End Sub
#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_LineProxy(Me)
    End Function
    Public Class GH_LineProxy
      Inherits GH_GooProxy(Of GH_Line)
      Public Sub New(ByVal nOwner As GH_Line)
        MyBase.New(nOwner)
      End Sub
      ''' <summary>
      ''' The editor is faded while the user picks a line in Rhino, and Finally brings it back even
      ''' if picking throws; a Nothing result leaves the owner unchanged.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()

          Dim item As GH_Line = Grasshopper.Getters.GH_LineGetter.GetLine
          If Not item Is Nothing Then Owner.Value = item.Value
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      ''' <summary>
      ''' Each coordinate property edits one component of one endpoint directly in the owner's line
      ''' field; text that is not a valid double is ignored, and RefreshProperties.All makes the
      ''' grid reread Length afterwards.
      ''' </summary>
      <Category("Start"), Description("X-component at start of line"), DisplayName("X"), RefreshProperties(RefreshProperties.All)> _
      Public Property Ax() As String
        Get
          Return NumberToString(Owner.m_value.FromX)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.FromX = d
          End If
        End Set
      End Property
      <Category("Start"), Description("Y-component at start of line"), DisplayName("Y"), RefreshProperties(RefreshProperties.All)> _
      Public Property Ay() As String
        Get
          Return NumberToString(Owner.m_value.FromY)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.FromY = d
          End If
        End Set
      End Property
      <Category("Start"), Description("Z-component at start of line"), DisplayName("Z"), RefreshProperties(RefreshProperties.All)> _
      Public Property Az() As String
        Get
          Return NumberToString(Owner.m_value.FromZ)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.FromZ = d
          End If
        End Set
      End Property
      <Category("End"), Description("X-component at end of line"), DisplayName("X"), RefreshProperties(RefreshProperties.All)> _
      Public Property Bx() As String
        Get
          Return NumberToString(Owner.m_value.ToX)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.ToX = d
          End If
        End Set
      End Property
      <Category("End"), Description("Y-component at end of line"), DisplayName("Y"), RefreshProperties(RefreshProperties.All)> _
      Public Property By() As String
        Get
          Return NumberToString(Owner.m_value.ToY)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.ToY = d
          End If
        End Set
      End Property
      <Category("End"), Description("Z-component at end of line"), DisplayName("Z"), RefreshProperties(RefreshProperties.All)> _
      Public Property Bz() As String
        Get
          Return NumberToString(Owner.m_value.ToZ)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.ToZ = d
          End If
        End Set
      End Property
      <Description("Length of line segment"), Category("Properties"), RefreshProperties(RefreshProperties.All)> _
      Public Property Length() As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            ' Keeps the start point and the direction and moves the end, e.g. from (0,0,0) to
            ' (3,4,0) the unit tangent is (0.6,0.8,0), so a length of 10 puts the end at (6,8,0);
            ' a negative length puts it on the other side of the start.
            Dim tan As Vector3d = Owner.m_value.UnitTangent
            Owner.m_value.To = Owner.m_value.From + tan * d
          End If
        End Set
      End Property
    End Class
  End Class

End Namespace
