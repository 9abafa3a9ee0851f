' Wraps a Rhino Arc structure as geometric goo. Arc is a value type, so copies, transforms and
' proxy edits all work on a copy of the struct, which is then stored back. Bounding boxes and wire
' previews go through a NURBS form of the arc, and baking adds the arc itself to a document.
' Serialisation writes the base data first and then the goo as a byte array under "Data". The
' nested proxy shows centre, normal, radius, length and angles, and radius and angles can be
' edited as text.
Imports System.ComponentModel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Utility
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents Arc data.
''' </summary>
Partial Public Class GH_Arc
  Inherits GH_GeometricGoo(Of Arc)
  Implements IGH_BakeAwareData
  Implements IGH_PreviewData

#Region "Utility functions"

  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateGeometry()
  End Function
  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    Return DuplicateArc()
  End Function
  Public Function DuplicateArc() As GH_Arc
    Return New GH_Arc(Me)
  End Function

  ''' <summary>
  ''' True if the Arc is valid.
  ''' </summary>
  Public ReadOnly Property IsValid() As Boolean
    Get
      ' Validity is the Arc structure's own check. As a value type, m_value is never Nothing, so
      ' no null test is needed.
      Return m_value.IsValid
    End Get
  End Property

  ''' <summary>
  ''' Access to the reason why an Arc is invalid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      If IsValid Then Return String.Empty
      ' Every kind of invalid arc gets the same generic message.
      Return "Arc is invalid"
    End Get
  End Property

  ''' <summary>
  ''' Gets the bounding box of the Arc.
  ''' </summary>
  Public Overrides ReadOnly Property Boundingbox() As BoundingBox
    Get
      Return GetBoundingBox(New Transform(1))
    End Get
  End Property

  ''' <summary>
  ''' Gets the bounding box of the Arc after the provided transformation.
  ''' </summary>
  ''' <param name="xform">Transformation to apply to arc before evaluating bounding box.</param>
  ''' <returns>A BoundingBox object.</returns>
  Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
    ' An invalid arc yields an empty box here, so Boundingbox and ClippingBox are also empty for
    ' it.
    If Not IsValid Then Return BoundingBox.Empty

    ' The box is measured on a NURBS form of the arc. A failed conversion throws
    ' InvalidOperationException instead of returning an empty box.
    Dim nurbs As NurbsCurve = Value.ToNurbsCurve()
    If nurbs Is Nothing Then Throw New InvalidOperationException("Arc can´t create a NurbsCurve")

    Return nurbs.GetBoundingBox(xform)
  End Function

#End Region

#Region "Simple methods"

  ''' <summary>
  ''' Strict print function.
  ''' </summary>
  Public Overrides Function ToString() As String
    If IsValid = False Then Return "Empty arc"

    Dim text As String = m_value.ToString()

    ' An empty string from Arc.ToString is replaced by "Untyped Arc", so a valid arc does not
    ' print as blank.
    If text.Length = 0 Then
      Return "Untyped Arc"
    End If

    Return text
  End Function

  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a single Rhino arc."
    End Get
  End Property
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Arc"
    End Get
  End Property

#End Region

#Region "Transformation methods"

  ''' <summary>
  ''' Transforms the geometry any way you like.
  ''' </summary>
  Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
    If Not IsValid Then
      Return Nothing
    End If

    ' The reference ID is copied onto the new goo explicitly. Arc is a structure, so transforming
    ' newArc.m_value leaves this goo's arc untouched. The Transform result is not checked.
    Dim newArc As New GH_Arc(Me)
    newArc.ReferenceID = ReferenceID
    Dim bRc As Boolean = newArc.m_value.Transform(xform)

    Return newArc
  End Function
  Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
    Dim xArc As GH_Arc = DuplicateGeometry()
    ' The morphed arc is rebuilt as the circular arc through the morphed start, mid and end
    ' points, so it passes through those three images rather than following the exact morphed
    ' curve.
    xArc.m_value = New Arc(xmorph.MorphPoint(m_value.StartPoint), xmorph.MorphPoint(m_value.MidPoint), xmorph.MorphPoint(m_value.EndPoint))
    Return xArc
  End Function

#End Region

#Region "Casting methods"

  ''' <summary>
  ''' Attempts to convert a given object to this class.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    If source Is Nothing Then Return False

    ' The conversion target is m_value itself. A Warning_HandlerFailed result still counts as a
    ' successful cast.
    Select Case GH_Convert.CommonCastFrom(source, m_value)
      Case GH_CastResult.Success, GH_CastResult.Warning_HandlerFailed
        Return True
      Case Else
        Return False
    End Select

  End Function
  ''' <summary>
  ''' Attempts to convert this object to a given type.
  ''' </summary>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    ' The Arc value is tried first. The goo itself is offered to GH_Convert only when nothing can
    ' be made from the bare arc.
    If GH_Convert.CommonCastTo(Me.Value, target) Then Return True

    If GH_Convert.CommonCastTo(Me, target) Then Return True

    Return False
  End Function

#End Region

#Region "IO functions"

  ''' <summary>
  ''' Writes the Arc to a GH_IO.Serialization.GH_IWriter object.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    If Not MyBase.Write(writer) Then Return False

    ' Base data comes first, then the whole goo as a byte array under "Data". Read expects the
    ' same order and key.
    Dim bRc As Boolean = writer.SetByteArray("Data", GH_Convert.ToByteArray(Me))

    Return bRc
  End Function

  ''' <summary>
  ''' Reads the Arc from a GH_IO.Serialization.GH_IReader object.
  ''' </summary>
  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    If Not MyBase.Read(reader) Then Return False

    Dim RH_bytes As Byte() = Nothing
    Dim bRc As Boolean = reader.GetByteArray("Data", RH_bytes)
    ' A missing "Data" entry returns False and leaves the arc unchanged.
    If bRc Then GH_Convert.FromByteArray(RH_bytes, Me)

    Return bRc
  End Function

#End Region

#Region "Drawing methods"

  Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    ' True is returned without looking at obj_guid, so a caller that needs to know whether the arc
    ' was added must compare obj_guid with Guid.Empty.
    obj_guid = doc.Objects.AddArc(m_value, att)
    Return True
  End Function

  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
      ' ClippingBox reuses the NURBS-based bounding box. It is Empty for an invalid arc and raises
      ' the same exception when conversion fails.
      Return Boundingbox
    End Get
  End Property

  ''' <summary>
  ''' No implementation needed.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
  End Sub

  ''' <summary>
  ''' Custom preview implementation.
  ''' </summary>
  Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    If Me.Value.IsValid Then
      Dim nurbs As NurbsCurve = Me.Value.ToNurbsCurve()
      ' Unlike GetBoundingBox, a failed NURBS conversion here just skips drawing.
      If nurbs IsNot Nothing Then
        args.Pipeline.DrawCurve(nurbs, args.Color, args.Thickness)
      End If
    End If
  End Sub

#End Region

#Region "IGH_Goo proxy methods"

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_Proxy(Me)
  End Function

  Partial Private Class GH_Proxy
    Inherits GH_GooProxy(Of GH_Arc)

    Public Overrides Sub Construct()

    End Sub

    <Description("Arc base plane origin")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Center As GH_Point3d_Wrapper
      Get
        ' Center and Normal come from the arc's base plane and are read-only in the grid.
        Return Owner.Value.Center
      End Get
    End Property

    <Description("Arc base plane normal")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Normal As GH_Vector3d_Wrapper
      Get
        Return Owner.Value.Plane.Normal
      End Get
    End Property

    <Description("Radius of arc")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property Radius As String
      Get
        Return Owner.Value.Radius.ToString()
      End Get
      Set(ByVal value As String)
        Dim v As Double
        If Double.TryParse(value, v) Then
          ' Arc is a structure, so each setter copies Owner.Value, changes the copy and assigns it
          ' back. Changing Owner.Value.Radius directly would alter only a temporary copy. Text
          ' rejected by Double.TryParse under the current culture leaves the arc unchanged.
          Dim arcValue As Arc = Owner.Value
          arcValue.Radius = v
          Owner.Value = arcValue
        End If
      End Set
    End Property

    <Description("length of arc")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Length As String
      Get
        Return Owner.Value.Length.ToString
      End Get
    End Property

    <Description("Start angle of arc in degrees")>
    <Category("Geometry")>
    <DisplayName("Start degrees")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property StartDegrees As String
      Get
        ' Angles are kept in radians, and the degree properties convert on read and write. For
        ' example, entering "90" stores about 1.5708 as the start angle.
        Return RhinoMath.ToDegrees(Owner.Value.StartAngle).ToString
      End Get
      Set(value As String)
        Dim v As Double
        If Double.TryParse(value, v) Then
          Dim arcValue As Arc = Owner.Value
          arcValue.StartAngle = RhinoMath.ToRadians(v)
          Owner.Value = arcValue
        End If
      End Set
    End Property

    <Description("end angle of arc in degrees")>
    <Category("Geometry")>
    <DisplayName("End degrees")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property EndDegrees As String
      Get
        Return RhinoMath.ToDegrees(Owner.Value.EndAngle).ToString
      End Get
      Set(value As String)
        Dim v As Double
        If Double.TryParse(value, v) Then
          Dim arcValue As Arc = Owner.Value
          arcValue.EndAngle = RhinoMath.ToRadians(v)
          Owner.Value = arcValue
        End If
      End Set
    End Property

    <Description("Start angle of arc in radians")>
    <Category("Geometry")>
    <DisplayName("Start radians")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property StartRadians As String
      Get
        ' The radian properties read and write the stored angle with no conversion.
        Return Owner.Value.StartAngle.ToString
      End Get
      Set(value As String)
        Dim v As Double
        If Double.TryParse(value, v) Then
          Dim arcValue As Arc = Owner.Value
          arcValue.StartAngle = v
          Owner.Value = arcValue
        End If
      End Set
    End Property

    <Description("End angle of arc in radians")>
    <Category("Geometry")>
    <DisplayName("End radians")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property EndRadians As String
      Get
        Return Owner.Value.EndAngle.ToString
      End Get
      Set(value As String)
        Dim v As Double
        If Double.TryParse(value, v) Then
          Dim arcValue As Arc = Owner.Value
          arcValue.EndAngle = v
          Owner.Value = arcValue
        End If
      End Set
    End Property

  End Class

#End Region

End Class
End Namespace
