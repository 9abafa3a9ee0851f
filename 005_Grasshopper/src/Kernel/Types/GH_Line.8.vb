Imports System
Imports System.Drawing
Imports System.ComponentModel

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display

Imports GH_IO.Serialization
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Light class designed to hold a regular Rhino line.
    ''' </summary>
    Public Class GH_Line
        Inherits GH_GeometricGoo(Of Line)
        Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_Line"/> class.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_Line"/> class based on another <see cref="Line"/>.
        ''' </summary>
        ''' <param name="line"></param>
        Public Sub New(ByVal line As Line)
            MyBase.New(line)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_Line"/> class based on another <see cref="GH_Line"/>.
        ''' </summary>
        ''' <param name="other"></param>
        Public Sub New(ByVal other As GH_Line)
            ' Line is a RhinoCommon structure, so this passes the other instance's endpoints by
            ' value and the two instances share no state afterwards.
            MyBase.New(other.m_value)
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets a value indicating whether or not this <see cref="GH_Line"/> has a valid goo.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return m_value.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Gets the bounding volume around this <see cref="GH_Line"/> in world coordinates.
        ''' </summary>
        Public Overrides ReadOnly Property Boundingbox() As BoundingBox
            Get
                Return m_value.BoundingBox
            End Get
        End Property

        ''' <summary>
        ''' Gets the bounding box used for clipping the preview, in world coordinates.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                Return Me.Boundingbox
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Duplicate this <see cref="GH_Line"/> instance.
        ''' </summary>
        ''' <returns>New <see cref="GH_Line"/> instance, exact duplicate of this one.</returns>
        Public Overrides Function Duplicate() As IGH_Goo
            Return DuplicateLine()
        End Function

        Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
            Return DuplicateLine()
        End Function

        Public Function DuplicateLine() As GH_Line
            Return New GH_Line(Me)
        End Function

        ''' <summary>
        ''' Gets the bounding volume around this <see cref="GH_Line"/> in world coordinates.
        ''' </summary>
        ''' <param name="xform">Transformation to be applied to boundingbox.</param>
        ''' <returns>A valid boundingbox.</returns>
        Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As BoundingBox
            ' Point3d is a structure, so transforming these local copies leaves m_value unchanged.
            Dim ptF As Point3d = m_value.From
            Dim ptT As Point3d = m_value.To

            ' The endpoints are transformed, not the untransformed box, so the result stays tight
            ' around the segment.
            ptF.Transform(xform)
            ptT.Transform(xform)

            Dim bb As BoundingBox = New BoundingBox(ptF, ptT)
            ' The constructor takes the two points as given, so an endpoint with larger
            ' coordinates can land in the minimum corner. For example, From (5,0,0) and To (0,0,0)
            ' give X from 5 to 0, and MakeValid swaps that to 0 to 5.
            bb.MakeValid()

            Return bb
        End Function

        ''' <summary>
        ''' Formats this instance as a string similar to {P0(0,0,0); P1(5,5,5)}.
        ''' </summary>
        ''' <returns>A string representation of this value.</returns>
        Public Overrides Function ToString() As String
            Return GH_Format.FormatLine(Me)
        End Function

        ''' <summary>
        ''' Gets a descriptive type name for this value.
        ''' </summary>
        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "A 3D line segment"
            End Get
        End Property

        ''' <summary>
        ''' Gets a type name for this value.
        ''' </summary>
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Line"
            End Get
        End Property

        ''' <summary>
        ''' Transforms this <see cref="GH_Line"/> in place using the specified transformation. The transformation
        ''' matrix must be affine.
        ''' </summary>
        ''' <param name="xform">The transformation information.</param>
        ''' <returns>This instance or Nothing on failure.</returns>
        Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
            ' Callers must handle Nothing here; an invalid line is never transformed.
            If Not IsValid Then
                Return Nothing
            End If

            ' This changes this instance and returns it, so callers that need the original must
            ' call Duplicate first.
            m_value.Transform(xform)
            Return Me
        End Function

        ''' <summary>
        ''' This instance is left unchanged. The result is a GH_Curve, not a GH_Line, because a
        ''' deformed segment is in general no longer straight.
        ''' </summary>
        Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
            If Not IsValid Then
                Return Nothing
            End If

            ' The segment is converted to a NURBS curve so the morph has a curve it can bend.
            Dim crv As NurbsCurve = m_value.ToNurbsCurve
            xmorph.Morph(crv)

            Return New GH_Curve(crv)
        End Function

        ''' <summary>
        ''' Attempts to cast a .NET / RhinoCommon object to this <see cref="GH_Line"/> value.
        ''' </summary>
        ''' <param name="source">A value. This value can be anything.</param>
        ''' <returns>True if casting was successful.</returns>
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            Return GH_Convert.ToGHLine(source, GH_Conversion.Secondary, Me)
        End Function

        ''' <summary>
        ''' Attempts to cast this <see cref="GH_Line"/> value to a compatible .NET / RhinoCommon object.
        ''' </summary>
        ''' <param name="target">The target object.</param>
        ''' <returns>True if casting was successful.</returns>
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            ' T may be Line itself or any type a Line can be assigned to, such as Object.
            If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_line) Then
                ' A generic T cannot be converted from Line directly, so the value is boxed to
                ' Object first.
                target = CType(CType(m_value, Object), T)
                Return True
            End If

            Return False
        End Function

        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' The key "Line" and the order of the values (start X, Y, Z, then end X, Y, Z) are the
            ' saved format. Changing either makes previously written data unreadable under this
            ' key.
            writer.SetLine("Line", New GH_IO.Types.GH_Line(m_value.From.X, m_value.From.Y, m_value.From.Z, m_value.To.X, m_value.To.Y, m_value.To.Z))
            Return True
        End Function
#End Region

#Region "Baking Functions"
        Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' On either early return obj_guid is not assigned, so callers must check the result
            ' before using it.
            If Not IsValid Then Return False
            ' Only segments whose endpoints coincide, or nearly do, are rejected; any length of
            ' 1e-32 or more is added.
            If (m_value.Length < 1.0E-32) Then Return False
            obj_guid = doc.Objects.AddLine(m_value, att)
            Return True
        End Function
#End Region

#Region "Previews"
        ''' <summary>
        ''' A line has no surface, so there are no meshes to draw.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal vp As RhinoViewport, ByVal pl As DisplayPipeline, ByVal material As DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
        End Sub

        Public Sub DrawViewportWires(ByVal vp As RhinoViewport, ByVal pl As DisplayPipeline, ByVal color As Color, ByVal thickness As System.Int32) Implements IGH_PreviewData.DrawViewportWires
            pl.DrawLine(Me.m_value, color, thickness)
        End Sub
#End Region

#Region "Proxy Functionality"
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_LineProxy(Me)
        End Function

        ''' <summary>
        ''' This exposes the endpoints and length as editable text in the property grid, and every
        ''' edit changes the owner's value directly.
        ''' </summary>
        Public Class GH_LineProxy
            Inherits GH_GooProxy(Of GH_Line)

            Public Sub New(ByVal nOwner As GH_Line)
                MyBase.New(nOwner)
            End Sub

            ''' <summary>
            ''' RefreshProperties.All makes the grid re-read every property, so Length updates when
            ''' a coordinate changes.
            ''' </summary>
            <DisplayName("X")> _
            <Description("X-component at start of line")> _
            <RefreshProperties(RefreshProperties.All)> _
            <Category("Start")> _
            Public Property Ax() As String
                Get
                    Return NumberToString(m_owner.m_value.FromX)
                End Get
                Set(ByVal value As String)
                    ' Text that does not give a valid double is ignored, and the coordinate keeps
                    ' its value.
                    Dim num As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(num) Then
                        m_owner.m_value.FromX = num
                    End If
                End Set
            End Property

            <DisplayName("Y")> _
            <Description("Y-component at start of line")> _
            <RefreshProperties(RefreshProperties.All)> _
            <Category("Start")> _
            Public Property Ay() As String
                Get
                    Return NumberToString(m_owner.m_value.FromY)
                End Get
                Set(ByVal value As String)
                    Dim num As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(num) Then
                        m_owner.m_value.FromY = num
                    End If
                End Set
            End Property

            <DisplayName("Z")> _
            <Description("Z-component at start of line")> _
            <RefreshProperties(RefreshProperties.All)> _
            <Category("Start")> _
            Public Property Az() As String
                Get
                    Return NumberToString(m_owner.m_value.FromZ)
                End Get
                Set(ByVal value As String)
                    Dim num As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(num) Then
                        m_owner.m_value.FromZ = num
                    End If
                End Set
            End Property

            <DisplayName("X")> _
            <Description("X-component at end of line")> _
            <RefreshProperties(RefreshProperties.All)> _
            <Category("End")> _
            Public Property Bx() As String
                Get
                    Return NumberToString(m_owner.m_value.ToX)
                End Get
                Set(ByVal value As String)
                    Dim num As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(num) Then
                        m_owner.m_value.ToX = num
                    End If
                End Set
            End Property

            <DisplayName("Y")> _
            <Description("Y-component at end of line")> _
            <RefreshProperties(RefreshProperties.All)> _
            <Category("End")> _
            Public Property By() As String
                Get
                    Return NumberToString(m_owner.m_value.ToY)
                End Get
                Set(ByVal value As String)
                    Dim num As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(num) Then
                        m_owner.m_value.ToY = num
                    End If
                End Set
            End Property

            <DisplayName("Z")> _
            <Description("Z-component at end of line")> _
            <RefreshProperties(RefreshProperties.All)> _
            <Category("End")> _
            Public Property Bz() As String
                Get
                    Return NumberToString(m_owner.m_value.ToZ)
                End Get
                Set(ByVal value As String)
                    Dim num As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(num) Then
                        m_owner.m_value.ToZ = num
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Length is derived from both endpoints; setting it moves only the end point.
            ''' </summary>
            <Description("Length of line segment")> _
            <RefreshProperties(RefreshProperties.All)> _
            <Category("Properties")> _
            Public Property Length() As String
                Get
                    Return NumberToString(m_owner.m_value.Length)
                End Get
                Set(ByVal value As String)
                    ' This keeps the start point and the direction and moves the end point. For
                    ' example, From (0,0,0) and To (3,4,0) with a new length of 10 give a tangent
                    ' (0.6,0.8,0) and To (6,8,0). A negative length puts the end behind the start.
                    Dim num As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(num) Then
                        Dim dir As Vector3d = m_owner.m_value.UnitTangent
                        m_owner.m_value.To = m_owner.m_value.From + dir * num
                    End If
                End Set
            End Property
        End Class
#End Region

    End Class
End Namespace
