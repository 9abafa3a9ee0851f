' Wraps a Rhino Arc value as Grasshopper data that can be duplicated, validated, transformed,
' serialized, baked into a Rhino document and drawn in viewports. Operations that cannot keep the
' arc circular, namely non-similarity transforms and morphs, convert it to a NURBS curve and
' return a new GH_Curve, so callers must use the returned object rather than assume this instance
' changed. A nested proxy exposes the center, normal, radius and angles as editable string
' properties and writes each edit straight into the owner's stored arc.
Imports Grasshopper.Kernel.Types
Imports System.ComponentModel

Imports Grasshopper.GUI
Imports Grasshopper.Getters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Utility
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' GH_Arc defines a geometric 3D circular arc.
  ''' </summary>
  Public Class GH_Arc
    Inherits GH_GeometricGoo(Of Arc)
    Implements IGH_BakeAwareData, IGH_PreviewData


#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the GH_Arc class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GH_Arc class based on an Rhino Arc value.
    ''' </summary>
    Public Sub New(ByVal arc As Arc)
      MyBase.New(arc)
    End Sub
    ''' <summary>
    ''' Duplicate constructor. 
    ''' </summary>
    ''' <param name="other">An instance of the GH_Arc class.</param>
    Public Sub New(ByVal other As GH_Arc)
      ' Copies the reference id as well as the geometry, so the duplicate carries the same
      ' reference id as its source.
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Value = other.Value
      ReferenceID = other.ReferenceID
    End Sub
    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns>A duplicate of this instance.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Both duplication entry points route through DuplicateArc, so all copies are made by the
      ' duplicate constructor.
      Return DuplicateArc()
    End Function
    ''' <summary>
    ''' Duplicates the geometry of this instance.
    ''' </summary>
    ''' <returns>A duplicate of this instance.</returns>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateArc()
    End Function
    ''' <summary>
    ''' Type safe method for duplicating an Arc wrapper.
    ''' </summary>
    ''' <returns>A duplicate of this instance.</returns>
    Public Function DuplicateArc() As GH_Arc
      Return New GH_Arc(Me)
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Return a value indicating if the arc is valid.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' Returns the reason the arc is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatArcValidity(m_value, "Arc")
      End Get
    End Property
    ''' <summary>
    ''' Returns the bounding box of the arc.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property
    ''' <summary>
    ''' Returns the bounding box of the arc with a transform applied.
    ''' </summary>
    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      ' The transformed box is measured on a NURBS copy of the arc, so the stored arc is left
      ' unmodified.
      Dim eval_arc As Rhino.Geometry.Curve = m_value.ToNurbsCurve
      Return eval_arc.GetBoundingBox(xform)
    End Function
    ''' <summary>
    ''' Returns the text string defining this geometrical object.
    ''' </summary>
    ''' <returns>A text description of this instance.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatArc(m_value)
    End Function
    ''' <summary>
    ''' Gets an explanation of this type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D circular arc"
      End Get
    End Property
    ''' <summary>
    ''' Gets the name of this type.
    ''' </summary>
    ''' 
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Arc"
      End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Apply a spatial transform to this Arc.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      ' An invalid arc yields Nothing instead of a transformed object, so callers must handle a
      ' null result.
      If (IsValid = False) Then Return Nothing
      ' A non-similarity transform, such as non-uniform scaling, would turn the circle into an
      ' ellipse that an Arc cannot hold. The NURBS copy is transformed instead and returned as a
      ' new GH_Curve, leaving this instance unchanged.
      If xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity Then
        ' Dont' transform an arc if the transform is bad...
        Dim xformedNurbA As Rhino.Geometry.NurbsCurve
        xformedNurbA = m_value.ToNurbsCurve()
        xformedNurbA.Transform(xform)
        Return New GH_Curve(xformedNurbA)
      End If
      ' If I can transform an arc, I should I guess.
      m_value.Transform(xform)
      Return Me
    End Function
    ''' <summary>
    ''' Apply a morph to this Arc.
    ''' Morph operations are total transformations that bend the object.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      ' A morph always goes through a NURBS copy and returns a curve wrapper, even when the result
      ' would still be circular. The stored arc is not touched.
      Dim arcAsCurve As Rhino.Geometry.NurbsCurve
      arcAsCurve = m_value.ToNurbsCurve
      xmorph.Morph(arcAsCurve)
      Return New GH_Curve(arcAsCurve)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Conversion rules are left to GH_Convert, which writes the converted arc into this instance
      ' when it succeeds.
      Return GH_Convert.ToGHArc(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      ' Succeeds only when Q can hold the type stored in GH_TypeLib.t_rc_arc. Any other target
      ' returns False and leaves target as it was. The double CType through Object lets the value
      ' be converted to the generic parameter.
      If (GetType(Q).IsAssignableFrom(GH_TypeLib.t_rc_arc)) Then
        target = CType(CType(m_value, Object), Q)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The plane is stored as origin, X axis and Y axis (nine numbers). The angle domain goes
      ' under the indexed key "Angle", with 0 for the start and 1 for the end; for example, an arc
      ' from 0 to half pi writes Angle(0)=0 and Angle(1)≈1.5708. A reader must use the same keys.
      writer.SetPlane("Plane", New GH_IO.Types.GH_Plane( _
        m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, _
        m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, _
        m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      writer.SetDouble("Radius", m_value.Radius)
      writer.SetDouble("Angle", 0, m_value.AngleDomain.Min)
      writer.SetDouble("Angle", 1, m_value.AngleDomain.Max)
      Return True
    End Function

    Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' An invalid arc is not baked and obj_guid is left unchanged. Otherwise the result is True
      ' whatever Guid the document returns.
      If Not IsValid Then Return False
      obj_guid = doc.Objects.AddArc(Value, att)
      Return True
    End Function

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box is the untransformed bounding box of the arc.
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' An arc has no mesh preview, so this draws nothing; its preview is drawn only by
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal vp As Display.RhinoViewport, ByVal pl As Display.DisplayPipeline, ByVal material As Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes

    End Sub
    Public Sub DrawViewportWires(ByVal vp As Display.RhinoViewport, ByVal pl As Display.DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
      pl.DrawArc(Value, color, thickness)
    End Sub
#End Region


    Public Overrides Function EmitProxy() As Kernel.IGH_GooProxy
      ' The proxy edits this instance directly rather than a copy.
      Return New GH_Proxy(Me)
    End Function


#Region "Properties"

    ''' <summary>
    ''' Property-grid proxy whose getters and setters read and write Owner.m_value, the owner's
    ''' private arc field, which is reachable because this class is nested. RefreshProperties.All
    ''' makes the grid re-read every property after an edit, so for example setting StartDegrees to
    ''' 90 then shows StartRadians as about 1.5708.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Arc)
      '-----------------------------P------------------------------------------------------------ 
      Public Sub New(ByVal nOwner As GH_Arc)
        MyBase.New(nOwner)
      End Sub
      Public Overrides Sub Construct()
        Try
          ' The document editor is faded out for the length of the pick, and the Finally block
          ' restores it even when picking throws.
          GH_InstanceServer.DocumentEditorFadeOut()
          Dim pickedArc As GH_Arc = GH_ArcGetter.GetArc
          ' A cancelled pick returns Nothing and leaves the owner's arc unchanged.
          If (pickedArc Is Nothing = False) Then Owner.Value = pickedArc.Value
        Finally
          GH_InstanceServer.DocumentEditorFadeIn()
        End Try
      End Sub
      '-----------------------------P------------------------------------------------------------ 
      <Category("Geometry")> _
      <Description("Arc base plane origin")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Center() As GH_Point3d_Wrapper
        Get
          With Owner
            ' Each read builds a fresh wrapper from the current center. Edits made through it come
            ' back through CenterChanged, which writes the new point into the owner's arc.
            Return New GH_Point3d_Wrapper(.m_value.Center, AddressOf CenterChanged)
          End With
        End Get
      End Property
      Private Sub CenterChanged(ByVal sender As GH_Point3d_Wrapper, ByVal point As Rhino.Geometry.Point3d)
        Owner.m_value.Center = point
      End Sub
      '-----------------------------P------------------------------------------------------------ 
      <Category("Geometry")> _
      <Description("Arc base plane normal")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Normal() As GH_Vector3d_Wrapper
        Get
          With Owner.m_value.Plane
            Return New GH_Vector3d_Wrapper(.ZAxis, AddressOf NormalChanged)
          End With
        End Get
      End Property
      Private Sub NormalChanged(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Rhino.Geometry.Vector3d)
        ' Replaces the arc's plane with the result of GH_PlaneModifier.Set_Z for the edited
        ' vector, so the arc follows the new normal.
        Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub
      '-----------------------------P------------------------------------------------------------ 
      <Category("Geometry")> _
      <Description("Radius of arc")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property Radius() As String
        Get
          Return NumberToString(Owner.m_value.Radius)
        End Get
        Set(ByVal value As String)
          ' Text that does not parse to a valid number sets the radius to 0. The angle setters
          ' below instead ignore invalid text and keep the old value.
          Dim num As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(num) = True) Then
            Owner.m_value.Radius = num
          Else
            Owner.m_value.Radius = 0
          End If
        End Set
      End Property
      '-----------------------------P------------------------------------------------------------ 
      <Category("Geometry")> _
      <Description("length of arc")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Length() As String
        Get
          ' Read-only because the length is derived from the radius and the angle domain; edit
          ' those to change it.
          Return NumberToString(Owner.m_value.Length)
        End Get
      End Property
      '----------------------------P------------------------------------------------------------
      <DisplayName("Start degrees")> _
      <Category("Geometry")> _
      <Description("Start angle of arc in degrees")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property StartDegrees() As String
        Get
          Dim deg As Double = Owner.m_value.StartAngleDegrees
          Return NumberToString(deg)
        End Get
        Set(ByVal value As String)
          Dim deg As Double = StringToNumber(value)
          ' Invalid text leaves the start angle unchanged. The degree and radian properties edit
          ' the same angle, so a change here also shows in StartRadians.
          If (RhinoMath.IsValidDouble(deg) = True) Then Owner.m_value.StartAngleDegrees = deg
        End Set
      End Property
      '--------------------------P------------------------------------------------------------ 
      <DisplayName("End degrees")> _
      <Category("Geometry")> _
      <Description("end angle of arc in degrees")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property EndDegrees() As String
        Get
          Dim deg As Double = Owner.m_value.EndAngleDegrees
          Return NumberToString(deg)
        End Get
        Set(ByVal value As String)
          Dim deg As Double = StringToNumber(value)
          ' Invalid text leaves the end angle unchanged.
          If (RhinoMath.IsValidDouble(deg) = True) Then Owner.m_value.EndAngleDegrees = deg
        End Set
      End Property
      '---------------------------P----------------------------------------------------- 
      <DisplayName("Start radians")> _
      <Category("Geometry")> _
      <Description("Start angle of arc in radians")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property StartRadians() As String
        Get
          Dim rad As Double = Owner.m_value.StartAngle
          Return NumberToString(rad)
        End Get
        Set(ByVal value As String)
          Dim rad As Double = StringToNumber(value)
          ' Writes the same start angle as StartDegrees, in radians; invalid text is ignored.
          If (RhinoMath.IsValidDouble(rad) = True) Then Owner.m_value.StartAngle = rad
        End Set
      End Property
      '----------------------------P------------------------------------------------------------ 
      <DisplayName("End radians")> _
      <Category("Geometry")> _
      <Description("End angle of arc in radians")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property EndRadians() As String
        Get
          Dim rad As Double = Owner.m_value.EndAngle
          Return NumberToString(rad)
        End Get
        Set(ByVal value As String)
          Dim rad As Double = StringToNumber(value)
          ' Writes the same end angle as EndDegrees, in radians; invalid text is ignored.
          If (RhinoMath.IsValidDouble(rad) = True) Then Owner.m_value.EndAngle = rad
        End Set
      End Property

    End Class

#End Region

  End Class
End Namespace
