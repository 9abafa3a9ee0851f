Imports System.ComponentModel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types.Transforms

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Wrapper class that makes Rhino Arcs fit nicely into the
  ''' Goo system of Grasshopper.
  ''' </summary>
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Arc)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData

#Region " Constructors "
    ''' <summary>
    ''' Creates an empty arc. This is often called "null arc", but
    ''' the internal Arc object is initialized, but invalid.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new copy of a Rhino arc.
    ''' </summary>
    ''' <param name="arc">Arc to use as basis for Goo.</param>
    Public Sub New(arc As Rhino.Geometry.Arc)
      MyBase.New(arc)
    End Sub

    ''' <summary>
    ''' Copy another GH_Arc.
    ''' </summary>
    ''' <param name="other">Arc to duplicate.</param>
    Public Sub New(other As GH_Arc)
      ' ReferenceID is carried over along with the value.
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub

    ''' <summary>
    ''' Duplicates this Goo instance.
    ''' </summary>
    ''' <returns>A copy of this instance.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' All duplication goes through DuplicateArc and so through the copy constructor.
      Return DuplicateArc()
    End Function

    ''' <summary>
    ''' Duplicates this Goo instance.
    ''' </summary>
    ''' <returns>A copy of this instance.</returns>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateArc()
    End Function

    ''' <summary>
    ''' Duplicates this Goo instance.
    ''' </summary>
    ''' <returns>A copy of this instance.</returns>
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function
#End Region

#Region " Properties "
    ''' <summary>
    ''' Returns true if the Arc is valid.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' Returns the reason why a Arc is invalid. If the arc is valid, Nothing is returned.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatArcValidity(m_value, "Arc")
      End Get
    End Property
    ''' <summary>
    ''' Return a BoundingBox that contains this Arc.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        Return m_value.BoundingBox()
      End Get
    End Property
    ''' <summary>
    ''' Gets a bounding box around this arc with the given transformation applied to it.
    ''' </summary>
    ''' <param name="xform">Transformation to apply.</param>
    ''' <returns>A new bounding box that contains this deformed geometry.</returns>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      ' The box is taken from a NURBS copy so that any transform, including non-similarity ones,
      ' is accounted for without changing m_value.
      Dim c As Curve = m_value.ToNurbsCurve
      Return c.GetBoundingBox(xform)
    End Function
    ''' <summary>
    ''' Text representation of this Arc.
    ''' </summary>
    ''' <returns>A text string that represents this Arc.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(m_value)
    End Function
    ''' <summary>
    ''' Gets a concise description of this type.
    ''' </summary>
    ''' <returns>Type description.</returns>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D circular arc"
      End Get
    End Property
    ''' <summary>
    ''' Gets the type name of this type.
    ''' </summary>
    ''' <returns>Type name.</returns>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Arc"
      End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Transforms this geometry instance. All similarity transformations are applied
    ''' exactly, other transformations morph the Arc into a Nurbs curve before
    ''' applying.
    ''' </summary>
    ''' <param name="xform"></param>
    ''' <returns></returns>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo

      ' An invalid arc yields Nothing rather than a transformed result.
      If Not Me.IsValid Then Return Nothing

      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        ' This branch leaves this instance unchanged and returns a new GH_Curve.
        Dim c As NurbsCurve = m_value.ToNurbsCurve
        c.Transform(xform)
        Return New GH_Curve(c)
      Else
        ' This branch changes this instance in place and returns it, so every holder of this
        ' instance sees the transformed arc.
        m_value.Transform(xform)
        Return Me
      End If

    End Function
    ''' <summary>
    ''' Morphs this geometry instance. Arcs can always be morphed. Morphing
    ''' transforms this instance into a Nurbs curve.
    ''' </summary>
    ''' <param name="xmorph"></param>
    ''' <returns></returns>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      ' The result is always a GH_Curve, and m_value is not changed.
      Dim c As NurbsCurve = m_value.ToNurbsCurve
      xmorph.Morph(c)
      Return New GH_Curve(c)
    End Function
#End Region

#Region " Casting "
    ''' <summary>
    ''' Include implicit casts from other types.
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' The conversion writes its result into this instance.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Secondary, Me)
    End Function
    ''' <summary>
    ''' Cast from GH_Arc to some other type.
    ''' </summary>
    ''' <typeparam name="T">Type to cast to.</typeparam>
    ''' <param name="target">Reference to output variable.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The cast succeeds only when T accepts the type held in GH_TypeLib.t_rc_arc. Any other
      ' target leaves target untouched and returns False.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then
        ' Boxing to Object is needed before DirectCast to a generic T.
        Dim Obj As Object = CObj(Me.m_value)
        target = DirectCast(Obj, T)
        Return True
      End If
      Return False
    End Function
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Only the origin and the X and Y axes are written. The normal follows from those two axes.
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z,
                                                        m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z,
                                                        m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))

      writer.SetDouble("Radius", Me.m_value.Radius)
      ' Both ends of the angle domain share the key "Angle" and are told apart by index 0 and 1.
      writer.SetDouble("Angle", 0, Me.m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, Me.m_value.AngleDomain.Max)

      Return True
    End Function
#End Region

#Region " IGH_BakeAwareObject Members "
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' An invalid arc is not added, and obj_guid is left unchanged.
      If Not Me.IsValid Then Return False

      obj_guid = doc.Objects.AddArc(m_value, att)

      Return True
    End Function
#End Region

#Region " IGH_PreviewData Members "
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Arcs have no mesh preview, so nothing is drawn here.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      args.Pipeline.DrawArc(Me.m_value, args.Color, args.Thickness)
    End Sub
#End Region

    ''' <summary>
    ''' Creates a GH_Proxy instance for this arc.
    ''' <para>The proxy overrides normal behaviour for the GUI.</para>
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    ''' <summary>
    ''' Implementation of GH_Proxy class.
    ''' <para>This class overrides normal behaviour for the GUI.</para>
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)

      Sub New(nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The document editor fades out while the user picks an arc. Finally restores it even if
          ' the getter throws.
          Instances.DocumentEditorFadeOut()
          Dim arc As GH_Arc = Grasshopper.Getters.GH_ArcGetter.GetArc()
          ' A Nothing result, such as a cancelled pick, leaves the current value unchanged.
          If (arc IsNot Nothing) Then Owner.Value = arc.Value
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <Category("Geometry"),
        Description("Arc base plane origin"),
        RefreshProperties(RefreshProperties.All)>
      ReadOnly Property Center() As Utility.GH_Point3d_Wrapper
        Get
          With Owner
            Dim pt = .m_value.Center
            ' The wrapper holds a copy of the point. Edits come back through CenterChanged.
            Dim wr = New Utility.GH_Point3d_Wrapper(pt, AddressOf CenterChanged)
            .m_value.Center = pt
            Return wr
          End With
        End Get
      End Property
      Private Sub CenterChanged(sender As Utility.GH_Point3d_Wrapper, point As Point3d)
        Owner.m_value.Center = point
      End Sub
      <Category("Geometry"),
        Description("Arc base plane normal"),
        RefreshProperties(RefreshProperties.All)>
      ReadOnly Property Normal() As Utility.GH_Vector3d_Wrapper
        Get
          With Owner
            Dim bp = .m_value.Plane
            Dim nr = bp.ZAxis
            Dim wr = New Utility.GH_Vector3d_Wrapper(nr, AddressOf NormalChanged)
            bp.ZAxis = nr
            Return wr
          End With
        End Get
      End Property
      Private Sub NormalChanged(sender As Utility.GH_Vector3d_Wrapper, vector As Vector3d)
        ' The plane is reassigned as a whole. Changing a member of the returned plane would only
        ' change a copy.
        Owner.m_value.Plane = Utility.GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub

      <Category("Geometry"),
        Description("Radius of arc"),
        RefreshProperties(RefreshProperties.All)>
      Property Radius() As String
        Get
          ' RefreshProperties.All makes the grid re-read every property, so Length and the angles
          ' in the other unit follow each edit.
          Return NumberToString(Owner.m_value.Radius)
        End Get
        Set(value As String)
          Dim d = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(d)) Then
            Owner.m_value.Radius = d
          Else
            ' Input that does not give a valid double sets the radius to zero, unlike the angle
            ' setters, which leave the arc unchanged.
            Owner.m_value.Radius = 0.0
          End If
        End Set
      End Property
      <Category("Geometry"),
        Description("length of arc"),
        RefreshProperties(RefreshProperties.All)>
      ReadOnly Property Length() As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
      End Property
      <Category("Geometry"),
        DisplayName("Start degrees"),
        Description("Start angle of arc in degrees"),
        RefreshProperties(RefreshProperties.All)>
      Property StartDegrees() As String
        Get
          Dim d As Double = Owner.m_value.StartAngleDegrees
          Return NumberToString(d)
        End Get
        Set(value As String)
          Dim d = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(d)) Then
            ' Input that does not give a valid double is ignored.
            Owner.m_value.StartAngleDegrees = d
          End If
        End Set
      End Property
      <Category("Geometry"),
        DisplayName("End degrees"),
        Description("end angle of arc in degrees"),
        RefreshProperties(RefreshProperties.All)>
      Property EndDegrees() As String
        Get
          Dim d As Double = Owner.m_value.EndAngleDegrees
          Return NumberToString(d)
        End Get
        Set(value As String)
          Dim d = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(d)) Then
            Owner.m_value.EndAngleDegrees = d
          End If
        End Set
      End Property
      <Category("Geometry"),
        DisplayName("Start radians"),
        Description("Start angle of arc in radians"),
        RefreshProperties(RefreshProperties.All)>
      Property StartRadians() As String
        Get
          Dim d As Double = Owner.m_value.StartAngle
          Return NumberToString(d)
        End Get
        Set(value As String)
          Dim d = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(d)) Then
            Owner.m_value.StartAngle = d
          End If
        End Set
      End Property
      <Category("Geometry"),
        DisplayName("End radians"),
        Description("End angle of arc in radians"),
        RefreshProperties(RefreshProperties.All)>
      Property EndRadians() As String
        Get
          Dim d As Double = Owner.m_value.EndAngle
          Return NumberToString(d)
        End Get
        Set(value As String)
          Dim d = StringToNumber(value)
          If (Rhino.RhinoMath.IsValidDouble(d)) Then
            Owner.m_value.EndAngle = d
          End If
        End Set
      End Property
    End Class
  End Class

End Namespace
