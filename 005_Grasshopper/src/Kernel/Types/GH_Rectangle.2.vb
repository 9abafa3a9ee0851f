Imports System.ComponentModel

Imports Grasshopper.Kernel.Utility

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types
Public Class GH_Rectangle
  Inherits GH_GeometricGoo(Of Rhino.Geometry.Rectangle3d)
  Implements IGH_BakeAwareData, IGH_PreviewData

#Region " Constructors "

    ''' <summary>
    ''' Initializes a new rectangle Goo instance.
    ''' </summary>
    ''' <remarks>Rectangle has Zero Area.</remarks>
  Public Sub New()
    MyBase.New
  End Sub
    ''' <summary>
    ''' Initializes a new rectangle Goo instance with a given rectangle.
    ''' </summary>
    ''' <param name="rec">Rectangle input.</param>
  Public Sub New(rec As Rectangle3d)
    MyBase.New(rec)
  End Sub
    ''' <summary>
    ''' Initializes a new rectangle Goo instance, duplicating another instance.
    ''' </summary>
    ''' <param name="other">Other to duplicate from.</param>
    ''' <remarks>Other must be an instance of GH_Rectangle.</remarks>
  Public Sub New(other As GH_Rectangle)
    MyBase.New(other.m_value)
  End Sub

#End Region

#Region " Duplication "

    ''' <summary>
    ''' Duplicates the rectangle goo.
    ''' </summary>
    ''' <returns>Rectangle duplicate.</returns>
  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateRectangle()
  End Function
    ''' <summary>
    ''' Duplicates the rectangle goo as geometric goo.
    ''' </summary>
    ''' <returns>Rectangle duplicate.</returns>
  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    Return DuplicateRectangle()
  End Function
    ''' <summary>
    ''' Duplicates the rectangle goo.
    ''' </summary>
    ''' <returns>Rectangle duplicate.</returns>
  Public Function DuplicateRectangle() As GH_Rectangle
    Return New GH_Rectangle(Me)
  End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' True if the rectangle has a positive area.
    ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return m_value.IsValid
    End Get
  End Property
    ''' <summary>
    ''' Reason why the rectangle may not be valid.
    ''' </summary>
  Public Overrides ReadOnly Property IsValidWhyNot() As String
    Get
      Return GH_Format.FormatRectangleValidity(m_value, "Rectangle")
    End Get
  End Property
    ''' <summary>
    ''' Bounding box of the rectangle.
    ''' </summary>
  Public Overrides ReadOnly Property Boundingbox() As BoundingBox
    Get
      Return m_value.BoundingBox
    End Get
  End Property
    ''' <summary>
    ''' Bounding box of the polyline after applying a given transformation.
    ''' </summary>
    ''' <param name="xform">Transformation to apply before calculating.</param>
    ''' <remarks>See ToPolyline on Rhino.Geometry.Rectangle3d.</remarks>
    ''' <returns>Bounding box.</returns>
  Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
    ' The transform is applied to the polyline built from the rectangle, so m_value stays as it
    ' is. The box is taken around the moved corners.
    With m_value.ToPolyline()
      .Transform(xform)
      Return .BoundingBox
    End With
  End Function
    ''' <summary>
    ''' Gets the formatted type name and geometric data.
    ''' </summary>
    ''' <returns>String presenting this goo.</returns>
  Overrides Function ToString() As String
    Return String.Format("Rectangle (w={0}, h={1})", GH_Format.FormatDouble(m_value.Width), GH_Format.FormatDouble(m_value.Height))
  End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets a chracter string denoting the type of the rectangle.
    ''' </summary>
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return ("3D rectangle")
    End Get
  End Property
    ''' <summary>
    ''' Gets the display type name of the rectangle.
    ''' </summary>
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return ("Rectangle")
    End Get
  End Property

#End Region

#Region ":: casting"

    ''' <summary>
    ''' Transforms the rectangle in place.
    ''' </summary>
    ''' <param name="xform">Transformation to apply.</param>
    ''' <remarks>Transformation of a rectangle that isn't a similarity results in a curve.</remarks>
    ''' <returns>The transformed rectangle as goo.</returns>
  Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
    If Not IsValid Then Return Nothing

    Dim type As TransformSimilarityType
    type = xform.SimilarityType

    ' A transform that is not a similarity (shear, non-uniform scale, projection) cannot keep a
    ' rectangle rectangular, so the corner polyline is transformed and a GH_Curve is returned
    ' instead. Callers must not assume the result is still a GH_Rectangle.
    If (type = TransformSimilarityType.NotSimilarity) Then
      With m_value.ToPolyline()
        .Transform(xform)
        Return New GH_Curve(New PolylineCurve(.ToArray))
      End With
    Else
            ' Rectangle3d is a structure held in the m_value field, so this call changes this
            ' instance's rectangle itself. The same instance is returned, not a copy.
            m_value.Transform(xform)
            Return Me
    End If
  End Function

    ''' <summary>
    ''' Deforms the rectangle in place.
    ''' </summary>
    ''' <param name="xmorph">Morph to apply.</param>
    ''' <remarks>Results in a Curve.</remarks>
    ''' <returns>The deformed rectangle as goo.</returns>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
        If Not IsValid Then Return Nothing

        ' Any space morph can bend straight edges, so the rectangle becomes a NURBS curve first.
        ' The result is always a GH_Curve and this instance is left unchanged.
        Dim nurbscurve As NurbsCurve = m_value.ToNurbsCurve()
        xmorph.Morph(nurbscurve)
        Return New GH_Curve(nurbscurve)
    End Function

    ''' <summary>
    ''' Converts sources to GH_Rectangle.
    ''' </summary>
    ''' <param name="source">Source object to cast from.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
        Return GH_Convert.ToGHRectangle(source, GH_Conversion.Secondary, Me)
    End Function

    ''' <summary>
    ''' Converts the goo to given target system.
    ''' </summary>
    ''' <param name="target">Target system to convert to.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
        If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_rectangle) Then
            ' Going through Object is needed because a concrete type cannot be cast straight to a
            ' generic T. It only succeeds when T accepts GH_TypeLib.t_rc_rectangle.
            target = DirectCast((DirectCast(Me.m_value, Object)), T)
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region ":: serialization"

    ''' <summary>
    ''' Writes the rectangle to a stream.
    ''' </summary>
    ''' <param name="writer">Writer to write to.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Only the origin and the X and Y axes are stored, as nine numbers; the Z axis follows
        ' from X and Y.
        writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X,
                                                          m_value.Plane.Origin.Y,
                                                          m_value.Plane.Origin.Z,
                                                          m_value.Plane.XAxis.X,
                                                          m_value.Plane.XAxis.Y,
                                                          m_value.Plane.XAxis.Z,
                                                          m_value.Plane.YAxis.X,
                                                          m_value.Plane.YAxis.Y,
                                                          m_value.Plane.YAxis.Z))

        ' The size is stored as the two intervals rather than as a width and a height, so a
        ' rectangle offset from its plane origin survives, e.g. X = [-2, 3] keeps width 5 with the
        ' origin inside it.
        writer.SetInterval2D("Size", New GH_IO.Types.GH_Interval2D(m_value.X.T0,
                                                                   m_value.X.T1,
                                                                   m_value.Y.T0,
                                                                   m_value.Y.T1))

        Return True
    End Function
#End Region

#Region ":: baking"

    ''' <summary>
    ''' Bakes the rectangle into the Rhino document as polyline.
    ''' </summary>
    ''' <param name="doc">Document target.</param>
    ''' <param name="att">Baking attributes.</param>
    ''' <param name="obj_guid">ID of resulting object.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    ' An invalid rectangle is not added, and obj_guid is left unassigned.
    If Not IsValid Then Return False
    obj_guid = doc.Objects.AddPolyline(m_value.ToPolyline(), att)
    Return True
  End Function

#End Region

#Region ":: previewing"

    ''' <summary>
    ''' Implements <see cref="IGH_PreviewData.ClippingBox"/> and returns the bounding box.
    ''' </summary>
  ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
      ' The preview is clipped to the same box as the rectangle, so the whole border stays
      ' visible.
      Return Boundingbox
    End Get
  End Property
    ''' <summary>
    ''' Implements <see cref="IGH_PreviewData.DrawViewportMeshes"/>.
    ''' Currently does nothing.
    ''' </summary>
  Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
  End Sub
    ''' <summary>
    ''' Implements <see cref="IGH_PreviewData.DrawViewportWires"/>.
    ''' Draws the rectangle border.
    ''' </summary>
  Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    With m_value
      Dim a As Point3d = .Corner(0)
      Dim b As Point3d = .Corner(1)
      Dim c As Point3d = .Corner(2)
      Dim d As Point3d = .Corner(3)

      ' The four corners are joined in order 0-1-2-3 and then back to 0, which closes the border.
      args.Pipeline.DrawLine(a, b, args.Color, args.Thickness)
      args.Pipeline.DrawLine(b, c, args.Color, args.Thickness)
      args.Pipeline.DrawLine(c, d, args.Color, args.Thickness)
      args.Pipeline.DrawLine(d, a, args.Color, args.Thickness)
    End With
  End Sub

#End Region

#Region "Grasshopper Proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
        Return New GH_RectangleProxy(Me)
    End Function
    Public Class GH_RectangleProxy
        Inherits GH_GooProxy(Of GH_Rectangle)
        Public Sub New(nOwner As GH_Rectangle)
            MyBase.New(nOwner)
        End Sub
        ''' <summary>
        ''' Use the GH Rectangle Getter type
        ''' </summary>
        Public Overrides Sub Construct()
            ' The editor is faded out while the user picks a rectangle in the viewport. Finally
            ' brings it back even if picking throws.
            Try
                Instances.DocumentEditorFadeOut()
                Dim gh As GH_Rectangle = Getters.GH_RectangleGetter.GetRectangle()
                ' Nothing means no rectangle was picked, so the current value is kept.
                If gh IsNot Nothing Then Owner.Value = gh.Value
            Finally
                Instances.DocumentEditorFadeIn()
            End Try
        End Sub
        ''' <summary>
        ''' RefreshProperties.All makes the grid read Area and Circumference again after the plane
        ''' or size is edited.
        ''' </summary>
        <Category("Plane"), Description("Base Plane origin"), RefreshProperties(RefreshProperties.All)>
        Public ReadOnly Property Origin() As GH_Point3d_Wrapper
            Get
                Dim pln As Plane = Owner.m_value.Plane
                With pln
                    Dim wrapper As New GH_Point3d_Wrapper(.Origin, AddressOf O_Changed)
                    Return wrapper
                End With
            End Get
        End Property
        <Category("Plane"), DisplayName("X Axis"), Description("Plane X-Axis"), RefreshProperties(RefreshProperties.All)>
        Public ReadOnly Property XAxis() As GH_Vector3d_Wrapper
            Get
                Dim pln As Plane = Owner.Value.Plane
                With pln
                    Dim wrapper As New GH_Vector3d_Wrapper(.XAxis, AddressOf X_Changed)
                    Return wrapper
                End With
            End Get
        End Property
        <Category("Plane"), DisplayName("Y Axis"), Description("Plane Y-Axis"), RefreshProperties(RefreshProperties.All)>
        Public ReadOnly Property YAxis() As GH_Vector3d_Wrapper
            Get
                Dim pln As Plane = Owner.Value.Plane
                With pln
                    Dim wrapper As New GH_Vector3d_Wrapper(.YAxis, AddressOf Y_Changed)
                    Return wrapper
                End With
            End Get
        End Property
        <Category("Plane"), DisplayName("Z Axis"), Description("Plane Z-Axis"), RefreshProperties(RefreshProperties.All)>
        Public ReadOnly Property ZAxis() As GH_Vector3d_Wrapper
            Get
                Dim pln As Plane = Owner.Value.Plane
                With pln
                    Dim wrapper As New GH_Vector3d_Wrapper(.ZAxis, AddressOf Z_Changed)
                    Return wrapper
                End With
            End Get
        End Property
        Private Sub O_Changed(sender As GH_Point3d_Wrapper, point As Point3d)
            ' Rectangle3d.Plane hands back a copy of the plane. It has to be changed and then
            ' assigned back, or the rectangle keeps its old origin.
            Dim pln As Plane = Owner.m_value.Plane
            pln.Origin = point
            Owner.m_value.Plane = pln
        End Sub
        Private Sub X_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
            ' Writing through the Owner.m_value field changes the owner's rectangle itself. Only
            ' the axis being edited is replaced, through GH_PlaneModifier.
            Owner.m_value.Plane = GH_PlaneModifier.Set_X(Owner.m_value.Plane, vector)
        End Sub
        Private Sub Y_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
            Owner.m_value.Plane = GH_PlaneModifier.Set_Y(Owner.m_value.Plane, vector)
        End Sub
        Private Sub Z_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
            Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
        End Sub
        <Category("Dimensions"), Description("Width of Rectangle"), RefreshProperties(RefreshProperties.All)>
        Public ReadOnly Property Width() As GH_Interval_Wrapper
            Get
                With Owner
                    Dim wrapper As New GH_Interval_Wrapper(.m_value.X, AddressOf W_Changed)
                    Return wrapper
                End With
            End Get
        End Property
        <Category("Dimensions"), Description("Height of rectangle"), RefreshProperties(RefreshProperties.All)>
        Public ReadOnly Property Height() As GH_Interval_Wrapper
            Get
                With Owner
                    Dim wrapper As New GH_Interval_Wrapper(.m_value.Y, AddressOf H_Changed)
                    Return wrapper
                End With
            End Get
        End Property
        Private Sub W_Changed(sender As GH_Interval_Wrapper, int As Interval)
            ' The whole X interval is replaced, so both the offset from the plane origin and the
            ' width come from the edited interval.
            Owner.m_value.X = int
        End Sub
        Private Sub H_Changed(sender As GH_Interval_Wrapper, int As Interval)
            Owner.m_value.Y = int
        End Sub
        <Category("Properties"), Description("Area of rectangle region")>
        Public ReadOnly Property Area() As String
            Get
                Return NumberToString(Owner.m_value.Area)
            End Get
        End Property
        <Category("Properties"), Description("Circumference of rectangle region")>
        Public ReadOnly Property Circumference() As String
            Get
                Return NumberToString(Owner.m_value.Circumference)
            End Get
        End Property

    End Class
#End Region

End Class

End Namespace
