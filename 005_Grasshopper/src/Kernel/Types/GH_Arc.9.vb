' Wraps a Rhino Arc value as Grasshopper geometric data that can be duplicated, checked for
' validity, transformed, cast, written out, baked into a Rhino document and drawn as a wire
' preview. Similarity transforms change the arc in place and return the same instance. Non-similar
' transforms and space morphs convert it to a NURBS curve and return a GH_Curve instead. A nested
' proxy exposes centre, normal, radius, length and angles to a property grid. Edits made there are
' written straight into the owner's value field, so they change the wrapped arc itself.
Imports System.ComponentModel
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display

Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Utility

Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters.Hints
Namespace Grasshopper.Kernel.Types

    Partial Public Class GH_Arc
        Inherits GH_GeometricGoo(Of Arc)
        Implements IGH_BakeAwareData, IGH_PreviewData

#Region " Constructors "

        ''' <summary>
        ''' The default instance holds Arc.Unset, so IsValid reports False until a real arc is
        ''' assigned.
        ''' </summary>
        Public Sub New()
            Me.New(Arc.Unset)
        End Sub

        Public Sub New(ByVal arcValue As Arc)
            MyBase.New(arcValue)
        End Sub

        ''' <summary>
        ''' Throws on Nothing rather than building an empty arc, and carries over the reference id
        ''' as well as the geometry.
        ''' </summary>
        Public Sub New(ByVal other As GH_Arc)
            If other Is Nothing Then Throw New ArgumentNullException("other")
            Me.Value = other.Value
            Me.ReferenceID = other.ReferenceID
        End Sub

        ''' <summary>
        ''' Duplicate and DuplicateGeometry both go through DuplicateArc and the copy constructor,
        ''' so every copy keeps the reference id.
        ''' </summary>
        Public Overrides Function Duplicate() As IGH_Goo
            Return Me.DuplicateArc
        End Function
        Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
            Return Me.DuplicateArc
        End Function
        Public Function DuplicateArc() As GH_Arc
            Return New GH_Arc(Me)
        End Function

#End Region

#Region " Properties "

        ''' <summary>
        ''' Transform and BakeGeometry test this first and stop early on an invalid arc.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return m_value.IsValid
            End Get
        End Property

        ''' <summary>
        ''' The explanation text comes from GH_Format, labelled with "Arc".
        ''' </summary>
        Public Overrides ReadOnly Property IsValidWhyNot() As String
            Get
                Return GH_Format.FormatArcValidity(m_value, "Arc")
            End Get
        End Property

        Public Overrides ReadOnly Property Boundingbox() As BoundingBox
            Get
                Return m_value.BoundingBox()
            End Get
        End Property

        ''' <summary>
        ''' The transformed box is measured on a NURBS conversion; if that conversion gives Nothing,
        ''' an empty box is returned instead of throwing.
        ''' </summary>
        Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
            Dim crv As Curve = m_value.ToNurbsCurve()
            If crv Is Nothing Then Return BoundingBox.Empty
            Return crv.GetBoundingBox(xform)
        End Function

        Public Overrides Function ToString() As String
            Return GH_Format.FormatArc(m_value)
        End Function

        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "空间圆弧"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "圆弧"
            End Get
        End Property

#End Region

#Region " Casting "

        ''' <summary>
        ''' Only similarity transforms (moves, rotations, uniform scales, mirrors) keep a circular
        ''' arc circular. Any other transform, such as a non-uniform scale, goes through a NURBS
        ''' copy and yields a GH_Curve. An invalid arc gives Nothing.
        ''' </summary>
        Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
            If (Not Me.IsValid) Then Return Nothing
            If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then
                Dim nc As NurbsCurve = m_value.ToNurbsCurve()
                nc.Transform(xform)
                Return New GH_Curve(nc)
            End If

            ' In the similarity case this instance's own value is changed and Me is returned, not
            ' a copy, so anyone holding this object sees the change.
            m_value.Transform(xform)
            Return Me
        End Function

        ''' <summary>
        ''' Morphs are applied only to a NURBS copy, so the result is always a GH_Curve and the
        ''' wrapped arc keeps its value.
        ''' </summary>
        Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
            Dim nc As NurbsCurve = m_value.ToNurbsCurve()
            xmorph.Morph(nc)
            Return New GH_Curve(nc)
        End Function

        ''' <summary>
        ''' Conversion is handed to GH_Convert with both conversion levels allowed, and the result
        ''' is written into this instance.
        ''' </summary>
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
        End Function
        ''' <summary>
        ''' Succeeds only when Q can be assigned from the type in GH_TypeLib.t_rc_arc; the value is
        ''' boxed through Object first so DirectCast works for a generic Q. Every other Q returns
        ''' False and leaves target untouched.
        ''' </summary>
        Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
            If (GetType(Q).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then
                Dim data As Object = m_value
                target = DirectCast(data, Q)
                Return True
            End If

            Return False
        End Function

#End Region

#Region " Serialization "

        ''' <summary>
        ''' The plane is stored as its origin plus X and Y axes. The radius follows, then the angle
        ''' domain as two indexed "Angle" entries, 0 for the start and 1 for the end; a reader must
        ''' use the same names and indices.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            writer.SetPlane("Plane", New GH_IO.Types.GH_Plane( _
                m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, _
                m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, _
                m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
            writer.SetDouble("Radius", m_value.Radius)
            writer.SetDouble("Angle", 0, m_value.AngleDomain.Min)
            writer.SetDouble("Angle", 1, m_value.AngleDomain.Max)
            Return True
        End Function

        ''' <summary>
        ''' An invalid arc is not baked and leaves obj_guid unchanged. Otherwise the arc is added
        ''' with the given attributes, its new id comes back through obj_guid, and True is returned
        ''' whatever id AddArc gives.
        ''' </summary>
        Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            If (Not Me.IsValid) Then Return False
            obj_guid = doc.Objects.AddArc(m_value, att)
            Return True
        End Function

        ''' <summary>
        ''' Clipping uses the arc's untransformed bounding box.
        ''' </summary>
        Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                Return Me.Boundingbox
            End Get
        End Property

        Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
            'no shaded preview for this type
        End Sub

        ''' <summary>
        ''' Only wires are drawn, in the preview's colour and thickness.
        ''' </summary>
        Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
            args.Pipeline.DrawArc(m_value, args.Color, args.Thickness)
        End Sub

#End Region

#Region " Object Proxy "

        ''' <summary>
        ''' Edits made through the proxy change this instance directly, not a copy.
        ''' </summary>
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_Arc.GH_Proxy(Me)
        End Function

        Private Class GH_Proxy
            Inherits GH_GooProxy(Of GH_Arc)

            Public Sub New(ByVal nOwner As GH_Arc)
                MyBase.New(nOwner)
            End Sub

            ''' <summary>
            ''' The editor fades out while the user picks an arc, and Finally restores it even if
            ''' picking throws. A cancelled pick returns Nothing and leaves the value as it was.
            ''' </summary>
            Public Overrides Sub Construct()
                Try
                    Instances.DocumentEditorFadeOut()
                    Dim picked As GH_Arc = Getters.GH_ArcGetter.GetArc()
                    If (picked IsNot Nothing) Then
                        Owner.Value = picked.Value
                    End If
                Finally
                    Instances.DocumentEditorFadeIn()
                End Try
            End Sub

            <Description("Arc base plane origin"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
            Public ReadOnly Property Center() As GH_Point3d_Wrapper
                Get
                    ' The wrapper holds a copy of the centre; edits to it reach the arc only
                    ' through the CenterChanged callback.
                    With Owner
                        Dim P As Point3d = .m_value.Center
                        Dim W As GH_Point3d_Wrapper = New GH_Point3d_Wrapper(P, AddressOf CenterChanged)
                        .m_value.Center = P
                        Return W
                    End With
                End Get
            End Property

            Private Sub CenterChanged(ByVal sender As GH_Point3d_Wrapper, ByVal point As Point3d)
                Owner.m_value.Center = point
            End Sub

            <Description("Arc base plane normal"), Category("Geometry"), RefreshProperties(RefreshProperties.All)> _
            Public ReadOnly Property Normal() As GH_Vector3d_Wrapper
                Get
                    ' Edits to the returned wrapper come back through NormalChanged, not through
                    ' this local plane.
                    Dim P As Plane = Owner.m_value.Plane
                    Dim V As Vector3d = P.ZAxis
                    Dim W As GH_Vector3d_Wrapper = New GH_Vector3d_Wrapper(V, AddressOf NormalChanged)
                    P.ZAxis = V
                    Return W
                End Get
            End Property
            Private Sub NormalChanged(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
                ' Set_Z builds a plane with the new normal from the current one, and that plane
                ' replaces the arc's plane.
                Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
            End Sub

            <RefreshProperties(RefreshProperties.All), Category("Geometry"), Description("Radius of arc")> _
            Public Property Radius() As String
                Get
                    Return NumberToString(Owner.m_value.Radius)
                End Get
                Set(ByVal value As String)
                    ' If the parsed number fails RhinoMath.IsValidDouble (NaN, infinity or the
                    ' unset value), the radius is set to 0. The angle setters below keep the old
                    ' value in that case instead.
                    Dim x As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(x) Then
                        Owner.m_value.Radius = x
                    Else : Owner.m_value.Radius = 0
                    End If
                End Set
            End Property

            <RefreshProperties(RefreshProperties.All), Category("Geometry"), Description("length of arc")> _
            Public ReadOnly Property Length() As String
                Get
                    ' Read-only and derived from the radius and the angle span, so
                    ' RefreshProperties.All makes the grid re-read it after each edit. For
                    ' example, radius 2 and span π/2 give a length of π ≈ 3.1416.
                    Return NumberToString(Owner.m_value.Length)
                End Get
            End Property

            <RefreshProperties(RefreshProperties.All), Category("Geometry"), Description("Start angle of arc in degrees")> _
            <DisplayName("Start degrees")> Public Property StartDegrees() As String
                Get
                    ' The degree and radian properties edit the same angle domain; a start of 90
                    ' degrees is a start of about 1.5708 radians.
                    Dim x As Double = Owner.m_value.StartAngleDegrees
                    Return NumberToString(x)
                End Get
                Set(ByVal value As String)
                    Dim x As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(x) Then
                        Owner.m_value.StartAngleDegrees = x
                    End If
                End Set
            End Property

            <RefreshProperties(RefreshProperties.All), Category("Geometry"), Description("end angle of arc in degrees")> _
            <DisplayName("End degrees")> Public Property EndDegrees() As String
                Get
                    Dim x As Double = Owner.m_value.EndAngleDegrees
                    Return NumberToString(x)
                End Get
                Set(ByVal value As String)
                    ' Input that does not give a valid double is ignored, so the end angle keeps
                    ' its value.
                    Dim x As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(x) Then
                        Owner.m_value.EndAngleDegrees = x
                    End If
                End Set
            End Property

            <RefreshProperties(RefreshProperties.All), Category("Geometry"), Description("Start angle of arc in radians")> _
            <DisplayName("Start radians")> Public Property StartRadians() As String
                Get
                    Dim x As Double = Owner.m_value.StartAngle
                    Return NumberToString(x)
                End Get
                Set(ByVal value As String)
                    Dim x As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(x) Then
                        Owner.m_value.StartAngle = x
                    End If
                End Set
            End Property

            <RefreshProperties(RefreshProperties.All), Category("Geometry"), Description("End angle of arc in radians")> _
            <DisplayName("End radians")> Public Property EndRadians() As String
                Get
                    Dim x As Double = Owner.m_value.EndAngle
                    Return NumberToString(x)
                End Get
                Set(ByVal value As String)
                    ' Same rule as the other angle setters: invalid input leaves the angle
                    ' unchanged.
                    Dim x As Double = StringToNumber(value)
                    If RhinoMath.IsValidDouble(x) Then
                        Owner.m_value.EndAngle = x
                    End If
                End Set
            End Property
        End Class

#End Region

    End Class

End Namespace
