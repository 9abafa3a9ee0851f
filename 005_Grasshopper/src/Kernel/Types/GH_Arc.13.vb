' Wraps a Rhino Arc as Grasshopper data, adding duplication, casting, transforming, serialization,
' baking and viewport preview. Similarity transforms change the arc in place and return the same
' instance. Every other transform, and every morph, converts the arc to a NURBS curve and returns
' a new GH_Curve. EmitProxy hands out a property-grid proxy whose properties read and write the
' owner's m_value directly, so edits there change this instance.
Imports System
Imports System.Reflection
Imports System.ComponentModel


Imports System.Drawing

Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Rhino.DocObjects

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Expressions


Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a Grasshopper "class" Arc type.
  ''' Wraps a <see cref="Rhino.Geometry.Arc">Rhino Arc</see>.
  ''' </summary>
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Arc)
    Implements IGH_BakeAwareData, IGH_PreviewData


#Region "Constructors"
    ''' <summary>
    ''' The value is left at the Arc structure's default, which need not be a valid arc.
    ''' </summary>
    Public Sub New()
      ' Empty constructor, properties remain uninitialized.
    End Sub
    Public Sub New(ByVal arc As Rhino.Geometry.Arc)
      MyBase.New(arc)
      ' Constructor to parse Rhino geometry.
    End Sub
    ''' <summary>
    ''' Copies both the arc and ReferenceID, so the duplicate still refers to the same referenced
    ''' object. Because Arc is a structure, later in-place transforms of one copy do not affect the
    ''' other.
    ''' </summary>
    Public Sub New(ByVal other As GH_Arc)
      ' Constructor to initialize object from GH_Goo.

      If (other Is Nothing) Then Throw New ArgumentNullException("other")

      Me.Value = other.Value
      Me.ReferenceID = other.ReferenceID
    End Sub
#End Region


#Region "Methods"
    ''' <summary>
    ''' Both duplication entry points end in the copy constructor via DuplicateArc.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Duplicate Arc.
      Return DuplicateArc()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      ' Duplicate Arc.
      Return Me.DuplicateArc()
    End Function
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function
#End Region


#Region "Properties"
    ''' <summary>
    ''' Delegates to Arc.IsValid; Transform and BakeGeometry both refuse to work on an arc that
    ''' fails this check.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property
    ''' <summary>
    ''' The arc is converted to a NURBS curve on each call so that Curve.GetBoundingBox can apply
    ''' the transform.
    ''' </summary>
    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      Dim arcCurve As Rhino.Geometry.Curve = m_value.ToNurbsCurve()
      Return arcCurve.GetBoundingBox(xform)
    End Function
#End Region


#Region "Methods Implementing IGH_Goo"
    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(Me.Value)
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D circular arc"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Arc"
      End Get
    End Property

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Conversion is delegated to GH_Convert.ToGHArc with both primary and secondary conversions
      ' allowed. The result is written into this instance.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
    End Function
    ''' <summary>
    ''' The cast succeeds only when T can hold a Rhino Arc, such as Arc itself or Object. The value
    ''' is boxed and then cast. For any other T, target is left untouched and False is returned.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then
        Dim boxed As Object = (m_value)
        target = CType(boxed, T)
        Return True
      End If

      Return False
    End Function
#End Region


#Region "Methods Implementing IGH_Goo.IGH_GeometricGoo"
    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      ' Invalid arcs yield Nothing rather than a transformed copy.
      If Not IsValid Then Return Nothing

      ' A non-similarity transform, such as non-uniform scaling, cannot keep the shape circular.
      ' So a NURBS copy is transformed and this arc stays unchanged. Similarity transforms mutate
      ' m_value and return Me, so callers that need the original must duplicate first.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim nurbs As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve()
        nurbs.Transform(xform)
        Return New GH_Curve(nurbs)
      Else
        Me.m_value.Transform(xform)
        Return Me
      End If
    End Function
    Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      ' Morphing always goes through a NURBS copy and returns a GH_Curve, without checking IsValid
      ' first.
      Dim nurbs As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(nurbs)
      Return New GH_Curve(nurbs)
    End Function
#End Region


#Region "Methods Implementing IGH_Goo.IGH_BakeAwareData"
    ''' <summary>
    ''' Serialize this instance to a Grasshopper writer object.
    ''' </summary>
    Public Overrides Overloads Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The plane is stored as origin, X axis and Y axis (nine numbers, no Z axis), followed by
      ' the radius. The angle domain is stored as two indexed "Angle" entries, 0 for min and 1 for
      ' max. Reading code has to use the same keys and indices.
      Dim basePlane As Rhino.Geometry.Plane = m_value.Plane
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(basePlane.Origin.X, basePlane.Origin.Y, basePlane.Origin.Z, basePlane.XAxis.X, basePlane.XAxis.Y, basePlane.XAxis.Z, basePlane.YAxis.X, basePlane.YAxis.Y, basePlane.YAxis.Z))
      writer.SetDouble("Radius", m_value.Radius)
      writer.SetDouble("Angle", 0, m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, m_value.AngleDomain.Max)

      Return True
    End Function

    ''' <summary>
    ''' Bake geometry to a Rhino Document.
    ''' </summary>
    ''' <param name="doc">Rhino document.</param>
    ''' <param name="att">Attributes to apply.</param>
    ''' <param name="obj_guid">The id of the baked object.</param>
    ''' <returns>True if geometry was added succesfully, false otherwise.</returns>
    ''' <remarks>Baking should always succeed if the item is valid.</remarks>
    Public Overloads Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Returns False without touching obj_guid for an invalid arc. Otherwise it returns True
      ' whatever Guid AddArc produces.
      If Not Me.IsValid Then Return False

      obj_guid = doc.Objects.AddArc(m_value, att)
      Return True
    End Function
#End Region


#Region "Methods Implementing IGH_Goo.IGH_PreviewData"
    ''' <summary>
    ''' Preview clipping uses the same box as Boundingbox.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    Public Overloads Sub DrawViewportMeshes(ByVal vp As RhinoViewport, ByVal pl As DisplayPipeline, ByVal material As DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
      ' No meshes to draw.
    End Sub
    ''' <summary>
    ''' The arc is drawn with the caller's colour and thickness; DrawViewportMeshes draws nothing
    ''' because an arc has no surface.
    ''' </summary>
    Public Overloads Sub DrawViewportWires(ByVal vp As RhinoViewport, ByVal pl As DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
      pl.DrawArc(m_value, color, thickness)
    End Sub
#End Region


#Region "GH_Proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    ''' <summary>
    ''' Proxy for the property grid. Each property converts between text and the owner's arc, and
    ''' setters modify m_owner.m_value in place.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)

      Public Sub New(nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub

#Region "properties"
      <Description("Arc base plane origin")> _
      <RefreshProperties(RefreshProperties.All)> _
      <Category("Geometry")> _
      Public ReadOnly Property Center As Grasshopper.Kernel.Utility.GH_Point3d_Wrapper
        Get
          ' A new point wrapper is built on every read. Its CenterChanged callback writes an
          ' edited point back as the arc's centre.
          Return New Grasshopper.Kernel.Utility.GH_Point3d_Wrapper(m_owner.m_value.Center, AddressOf CenterChanged)
        End Get
      End Property
      Private Sub CenterChanged(sender As Grasshopper.Kernel.Utility.GH_Point3d_Wrapper, point As Rhino.Geometry.Point3d)
        m_owner.m_value.Center = point
      End Sub

      <Description("Arc base plane normal")> _
      <RefreshProperties(RefreshProperties.All)> _
      <Category("Geometry")> _
      Public ReadOnly Property Normal As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper
        Get
          Return New Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper(m_owner.m_value.Plane.ZAxis, AddressOf NormalChanged)
        End Get
      End Property
      Private Sub NormalChanged(sender As Grasshopper.Kernel.Utility.GH_Vector3d_Wrapper, vector As Rhino.Geometry.Vector3d)
        ' A normal edit replaces the arc's plane with the result of GH_PlaneModifier.Set_Z applied
        ' to the current plane and the new vector.
        m_owner.m_value.Plane = Kernel.Utility.GH_PlaneModifier.Set_Z(m_owner.m_value.Plane, vector)
      End Sub

      <Description("Radius of arc")> _
      <RefreshProperties(RefreshProperties.All)> _
      <Category("Geometry")> _
        Public Property Radius As String
        Get
          Return NumberToString(m_owner.m_value.Radius)
        End Get
        Set(value As String)
          ' Text that does not give a valid double sets the radius to 0. The angle setters below
          ' instead ignore such input and keep the old angle.
          Dim var As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(var)) Then
            m_owner.m_value.Radius = var
          Else
            m_owner.m_value.Radius = 0
          End If
        End Set
      End Property

      <Description("length of arc")> _
      <RefreshProperties(RefreshProperties.All)> _
      <Category("Geometry")> _
        Public ReadOnly Property Length As String
        Get
          ' Length has no setter because it follows from the radius and the angle domain.
          Return NumberToString(m_owner.m_value.Length)
        End Get
      End Property

      <Description("Start angle of arc in degrees")> _
      <RefreshProperties(RefreshProperties.All)> _
      <DisplayName("Start degrees")> _
      <Category("Geometry")> _
      Public Property StartDegrees As String
        Get
          ' The degree and radian properties edit the same angles, so setting Start degrees to 90
          ' makes Start radians read about 1.5708.
          Dim var As Double = m_owner.m_value.StartAngleDegrees
          Return NumberToString(var)
        End Get
        Set(value As String)
          Dim var As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(var)) Then
            m_owner.m_value.StartAngleDegrees = var
          Else
            ' cannot assign invalid value to start angle of arc
          End If
        End Set
      End Property

      <Description("end angle of arc in degrees")> _
      <RefreshProperties(RefreshProperties.All)> _
      <DisplayName("End degrees")> _
      <Category("Geometry")> _
        Public Property EndDegrees As String
        Get
          Dim var As Double = m_owner.m_value.EndAngleDegrees
          Return NumberToString(var)
        End Get
        Set(value As String)
          Dim var As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(var)) Then
            m_owner.m_value.EndAngleDegrees = var
          Else
            ' cannot assign invalid value to end angle of arc
          End If
        End Set
      End Property

      <Description("Start angle of arc in radians")> _
      <RefreshProperties(RefreshProperties.All)> _
      <DisplayName("Start radians")> _
      <Category("Geometry")> _
        Public Property StartRadians As String
        Get
          Dim var As Double = m_owner.m_value.StartAngle
          Return NumberToString(var)
        End Get
        Set(value As String)
          Dim var As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(var)) Then
            m_owner.m_value.StartAngle = var
          Else
            ' cannot assign invalid value to start angle of arc
          End If
        End Set
      End Property

      <Description("End angle of arc in radians")> _
      <RefreshProperties(RefreshProperties.All)> _
      <DisplayName("End radians")> _
      <Category("Geometry")> _
        Public Property EndRadians As String
        Get
          Dim var As Double = m_owner.m_value.EndAngle
          Return NumberToString(var)
        End Get
        Set(value As String)
          Dim var As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(var)) Then
            m_owner.m_value.EndAngle = var
          Else
            ' cannot assign invalid value to end angle of arc
          End If
        End Set
      End Property
#End Region
    End Class
#End Region
  End Class
End Namespace
