' Wraps a RhinoCommon Line, a straight segment between two points, as Grasshopper geometry that
' can be transformed, morphed, cast, saved, baked into a Rhino document and drawn in preview. The
' inherited m_value holds the segment. Transform changes this instance, while Morph returns a new
' curve object. Write and Read share the "Line" key and the From-then-To coordinate order. The
' public proxy lets a property grid edit each endpoint coordinate and the length, and it can also
' pick a new line interactively.
Imports System.ComponentModel
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Namespace Grasshopper.Kernel.Types
  Public Class GH_Line
    Inherits GH_GeometricGoo(Of Line)
    Implements IGH_BakeAwareData


    Implements IGH_PreviewData

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal line As Line)
      MyBase.New(line)
    End Sub

    Public Sub New(ByVal other As GH_Line)
      ' Line is a structure, so the copy is independent of the source.
      MyBase.New(other.m_value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateLine()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateLine()
    End Function

    Public Function DuplicateLine() As GH_Line
      Return New GH_Line(Me)
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Me.m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatLineValidity(Me.m_value, "Line")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox

      Get
        Return Me.m_value.BoundingBox
      End Get
    End Property

#End Region

#Region "Methods"
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      ' These are local Point3d copies, so transforming them leaves m_value untouched.
      Dim pt0 As Point3d = Me.m_value.From
      Dim pt1 As Point3d = Me.m_value.To
      pt0.Transform(xform)
      pt1.Transform(xform)
      Dim bbox As New BoundingBox(pt0, pt1)
      ' Sorts each axis so that the minimum corner is not above the maximum corner after the
      ' transform.
      bbox.MakeValid()
      Return bbox
    End Function

    Public Overrides Function ToString() As String
      Return GH_Format.FormatLine(Me)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "一个空间直线段"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Line"
      End Get
    End Property

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo

      ' Invalid lines produce Nothing rather than a transformed result.
      If (Not Me.IsValid) Then

        Return Nothing

      End If

      ' Changes this instance in place and returns it. A caller that must keep the original has to
      ' duplicate it before calling.
      Me.m_value.Transform(xform)

      Return Me

    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo

      If (Not Me.IsValid) Then

        Return Nothing

      End If

      ' A space morph can bend a straight segment, so the result is a NURBS curve wrapped as
      ' GH_Curve. This instance is left unchanged.
      Dim nurbsLine As NurbsCurve = Me.m_value.ToNurbsCurve

      xmorph.Morph(nurbsLine)

      Return New GH_Curve(nurbsLine)

    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHLine(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The same boxing pattern as other goo types: T must be able to hold the type in
      ' GH_TypeLib.t_rc_line.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_line)) Then
        Dim m As Object = Me.m_value
        target = DirectCast(m, T)
        Return True
      End If
      Return False
    End Function

#End Region

#Region "IO"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Stores six doubles: the From point's X, Y and Z, then the To point's X, Y and Z. Read maps
      ' A to From and B to To in the same order.
      writer.SetLine("Line", New GH_IO.Types.GH_Line(m_value.From.X, m_value.From.Y, m_value.From.Z, m_value.To.X, m_value.To.Y, m_value.To.Z))
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim line As GH_IO.Types.GH_Line = reader.GetLine("Line")
      m_value = New Line(New Point3d(line.A.x, line.A.y, line.A.z), New Point3d(line.B.x, line.B.y, line.B.z))
      Return True
    End Function

#End Region

    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      If Not IsValid Then Return False
      ' Segments shorter than 1e-32 are not baked, even when they count as valid.
      If (m_value.Length < 1.0E-32) Then Return False
      ' The new object's id reaches the caller through obj_guid. On the early False returns it is
      ' left unset.
      obj_guid = doc.Objects.AddLine(m_value, att)
      Return True

    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Empty on purpose, because a line has no surface to shade; only the wire pass draws it.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires

      args.Pipeline.DrawLine(m_value, args.Color, args.Thickness)

    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_LineProxy(Me)
    End Function


    Public Class GH_LineProxy
      Inherits GH_GooProxy(Of GH_Line)

      Public Sub New(nOwner As GH_Line)
        MyBase.New(nOwner)

      End Sub

      ''' <summary>
      ''' Fades the document editor out while the user picks a line in the viewport. The Finally
      ''' block restores it even if the getter throws. A Nothing result, such as a cancelled pick,
      ''' leaves the owner's value unchanged.
      ''' </summary>
      Public Overrides Sub Construct()

        Dim pt As GH_Line


        Try
          Instances.DocumentEditorFadeOut()
          pt = Getters.GH_LineGetter.GetLine()
          If (Not pt Is Nothing) Then
            MyBase.Owner.Value = pt.Value
          End If


        Finally
          Instances.DocumentEditorFadeIn()
        End Try


      End Sub

      <CategoryAttribute("Start"), DescriptionAttribute("X-component at start of line"), RefreshPropertiesAttribute(RefreshProperties.All), DisplayNameAttribute("X")>
      Public Property Ax() As String
        Get
          Return Me.NumberToString(MyBase.Owner.m_value.FromX)
        End Get
        Set(ByVal value As String)
          Dim num As Double = Me.StringToNumber(value)
          ' Each coordinate setter ignores input that is not a valid double, so only one
          ' coordinate changes per edit.
          If RhinoMath.IsValidDouble(num) Then
            MyBase.Owner.m_value.FromX = num
          End If
        End Set
      End Property

      <CategoryAttribute("Start"), DescriptionAttribute("Y-component at start of line"), RefreshPropertiesAttribute(RefreshProperties.All), DisplayNameAttribute("Y")>
      Public Property Ay() As String
        Get
          Return Me.NumberToString(MyBase.Owner.m_value.FromY)
        End Get
        Set(ByVal value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            MyBase.Owner.m_value.FromY = num
          End If
        End Set
      End Property

      <CategoryAttribute("Start"), DescriptionAttribute("Z-component at start of line"), RefreshPropertiesAttribute(RefreshProperties.All), DisplayNameAttribute("Z")>
      Public Property Az() As String
        Get
          Return Me.NumberToString(MyBase.Owner.m_value.FromZ)
        End Get
        Set(ByVal value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            MyBase.Owner.m_value.FromZ = num
          End If
        End Set
      End Property

      <CategoryAttribute("End"), DescriptionAttribute("X-component at end of line"), RefreshPropertiesAttribute(RefreshProperties.All), DisplayNameAttribute("X")>
      Public Property Bx() As String
        Get
          Return Me.NumberToString(MyBase.Owner.m_value.ToX)
        End Get
        Set(ByVal value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            MyBase.Owner.m_value.ToX = num
          End If
        End Set
      End Property

      <CategoryAttribute("End"), DescriptionAttribute("Y-component at end of line"), RefreshPropertiesAttribute(RefreshProperties.All), DisplayNameAttribute("Y")>
      Public Property By() As String
        Get
          Return Me.NumberToString(MyBase.Owner.m_value.ToY)
        End Get
        Set(ByVal value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            MyBase.Owner.m_value.ToY = num
          End If
        End Set
      End Property

      <CategoryAttribute("End"), DescriptionAttribute("Z-component at end of line"), RefreshPropertiesAttribute(RefreshProperties.All), DisplayNameAttribute("Z")>
      Public Property Bz() As String
        Get
          Return Me.NumberToString(MyBase.Owner.m_value.ToZ)
        End Get
        Set(ByVal value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            MyBase.Owner.m_value.ToZ = num
          End If
        End Set
      End Property

      <CategoryAttribute("Properties"), DescriptionAttribute("Length of line segment"), RefreshPropertiesAttribute(RefreshProperties.All)>
      Public Property Length() As String
        Get
          Return Me.NumberToString(MyBase.Owner.m_value.Length)
        End Get
        Set(ByVal value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            ' Keeps the start point and direction and moves the end point. For example, (0,0,0) to
            ' (3,4,0) has unit tangent (0.6,0.8,0), so a length of 10 puts the end point at
            ' (6,8,0). A negative length places it on the opposite side of the start point.
            Dim vector3 As Vector3d = MyBase.Owner.m_value.UnitTangent
            MyBase.Owner.m_value.To = (MyBase.Owner.m_value.[From] + vector3 * num)
          End If
        End Set
      End Property
    End Class
  End Class
End Namespace
