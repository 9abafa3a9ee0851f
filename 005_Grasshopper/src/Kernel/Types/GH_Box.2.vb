' Wraps a Rhino Box structure as geometric goo. Box is a value type, so transforms work on copies.
' The reference ID is recorded here but not used to reload geometry, and LoadGeometry succeeds
' without doing anything. Bounding boxes, morphing, shaded render preview and CastTo all go
' through a Brep built by ToBrep, and a morph returns a GH_Brep. Baking adds a box object, and
' serialisation writes the base data first and then a byte array under "Data". The nested proxy
' shows the reference ID, area, volume, base-plane axes and the three size intervals.
Imports System.ComponentModel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Utility
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents Box data.
''' </summary>
Partial Public Class GH_Box
  Inherits GH_GeometricGoo(Of Box)
  Implements IGH_BakeAwareData
  Implements IGH_PreviewData
  Implements IGH_RenderAwareData

#Region "Utility functions"

  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateGeometry()
  End Function

  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    Return DuplicateBox()
  End Function

  Public Function DuplicateBox() As GH_Box
    Return New GH_Box(Me)
  End Function

#End Region

#Region "Properties"
  Public Overrides Property Value() As Box
    Get
      Return MyBase.Value
    End Get
    Set(ByVal value As Box)
      ' A box assigned with an invalid base plane gets World XY instead and keeps its X, Y and Z
      ' intervals. Boxes stored through this setter therefore always carry a valid plane.
      m_value = value
      If (Not m_value.Plane.IsValid) Then
        m_value.Plane = Plane.WorldXY
      End If
    End Set
  End Property

  ''' <summary>
  ''' True if the Box is valid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      ' Validity is the Box structure's own check. As a struct, m_value is never Nothing.
      Return m_value.IsValid
    End Get
  End Property

  ''' <summary>
  ''' Access to the reason why an Box is invalid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      If (IsValid) Then
        Return String.Empty
      End If

      Return "Unable to create instance of Box"
    End Get
  End Property

  ''' <summary>
  ''' Gets the bounding box of the Box.
  ''' </summary>
  Public Overrides ReadOnly Property Boundingbox() As BoundingBox
    Get
      ' New Transform(1) is the identity, so this is the untransformed box's extent.
      Return GetBoundingBox(New Transform(1))
    End Get
  End Property

  ''' <summary>
  ''' Gets the bounding box of the Box after the provided transformation.
  ''' </summary>
  ''' <param name="xform">Transform to apply to box before evaluating bounding box.</param>
  ''' <returns>A BoundingBox object.</returns>
  Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
    ' An invalid or degenerate box returns Empty, so Boundingbox and ClippingBox return Empty too.
    If (Not IsValid) Then
      Return BoundingBox.Empty
    End If
    ' The box is measured through a brep made by ToBrep. A Nothing result also gives
    ' BoundingBox.Empty.
    Dim boxBrep As Rhino.Geometry.Brep = m_value.ToBrep()
    If (boxBrep Is Nothing) Then
      Return BoundingBox.Empty
    End If
    Return boxBrep.GetBoundingBox(xform)
  End Function

  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a single Rhino box."
    End Get
  End Property
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Box"
    End Get
  End Property
#End Region

#Region "Simple methods"

  ''' <summary>
  ''' Strict print function.
  ''' </summary>
  Public Overrides Function ToString() As String
    If (Not IsValid) Then
      Return "Null Box"
    End If
    Return m_value.ToString()
  End Function

  Public Overrides Property ReferenceID() As Guid
    Get
      Return MyBase.ReferenceID
    End Get
    Set(ByVal id As Guid)
      ' The ID is stored only when it resolves to some document object, of any type. The box
      ' geometry is not replaced, and unknown IDs are ignored.
      Dim obj As RhinoObject = RhinoDocument.LookupObject(id)
      If (obj IsNot Nothing) Then
        MyBase.ReferenceID = id
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
    Get
      Return IsValid
    End Get
  End Property

  Public Overrides Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean
    ' Always True, so nothing is fetched from a document for a box.
    Return True
  End Function

  ''' <summary>
  ''' Left empty, and unlike GH_TextDot and GH_Brep it does not call the base ClearCaches.
  ''' </summary>
  Public Overrides Sub ClearCaches()
  End Sub

#End Region

#Region "Transformation methods"

  ''' <summary>
  ''' Transforms the geometry any way you like.
  ''' </summary>
  Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
    If (Not IsValid) Then
      Return Nothing
    End If

    ' Copying the struct gives an independent box, so Transform changes only newBox. Its Boolean
    ' result is not checked.
    Dim newBox As Box = m_value
    newBox.Transform(xform)
    Return New GH_Box(newBox)
  End Function
  Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
    Dim xBrep As Rhino.Geometry.Brep = m_value.ToBrep()
    ' The morphed shape is returned as a GH_Brep built from the ToBrep result rather than as a
    ' box, and there is no validity check first.
    xmorph.Morph(xBrep)
    Return New GH_Brep(xBrep)
  End Function

  Public Function Brep() As Brep
    Return Value.ToBrep
  End Function
  Public Function Mesh() As Mesh
    ' A box offers no mesh form here. Geometry below reports only the brep.
    Return Nothing
  End Function

  Public Function Geometry(ByRef brp As Brep, ByRef crv As Curve, ByRef pt As Rhino.Geometry.Point) As Boolean
    ' brp receives a fresh ToBrep result, the curve and point are cleared, and True is returned
    ' whatever ToBrep gave.
    brp = Brep()
    crv = Nothing
    pt = Nothing
    Return True
  End Function

#End Region

#Region "Casting methods"

  ''' <summary>
  ''' Attempts to convert a given object to this class.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    If (source Is Nothing) Then
      Return False
    End If

    ' The conversion target is the Value property rather than m_value. A Warning_HandlerFailed
    ' result still counts as success.
    Select Case GH_Convert.CommonCastFrom(source, Value)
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

    ' Only the brep form is offered to GH_Convert, so targets must be reachable from a Brep, and a
    ' new brep is built on each call.
    If (GH_Convert.CommonCastTo(Me.Value.ToBrep, target)) Then
      Return True
    End If

    Return False
  End Function

#End Region

#Region "IO functions"

  ''' <summary>
  ''' Writes the Box to a GH_IO.Serialization.GH_IWriter object.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    If (Not MyBase.Write(writer)) Then
      Return False
    End If

    ' Base data comes first, then the goo as a byte array under "Data". Read uses the same order
    ' and key.
    Dim bRc As Boolean = writer.SetByteArray("Data", GH_Convert.ToByteArray(Me))

    Return bRc
  End Function

  ''' <summary>
  ''' Reads the Box from a GH_IO.Serialization.GH_IReader object.
  ''' </summary>
  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    If (Not MyBase.Read(reader)) Then
      Return False
    End If

    Dim RH_bytes As Byte() = Nothing
    Dim bRc As Boolean = reader.GetByteArray("Data", RH_bytes)
    ' A missing "Data" entry returns False and leaves the box as it was.
    If (bRc) Then
      GH_Convert.FromByteArray(RH_bytes, Me)
    End If

    Return bRc
  End Function

#End Region

#Region "Drawing methods"

  Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    ' True is returned without checking obj_guid against Guid.Empty.
    obj_guid = doc.Objects.AddBox(m_value, att)
    Return True
  End Function

  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
      ' ClippingBox reuses the brep-based bounding box, so an invalid box gives an empty clipping
      ' box.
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
    If (Not Value.IsValid) Then
      Return
    End If
    ' Wires are drawn from the struct directly, with no brep conversion.
    args.Pipeline.DrawBox(Value, args.Color, args.Thickness)
  End Sub

  Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
    If IsValid Then
      ' A supplied render material is simulated into a display material, and without one a default
      ' DisplayMaterial is used. A new brep is built on every call.
      Dim mat As Rhino.Display.DisplayMaterial = If(materialHint IsNot Nothing, New Rhino.Display.DisplayMaterial(materialHint.SimulateMaterial(True)), New Rhino.Display.DisplayMaterial())
      args.Pipeline.DrawBrepShaded(Value.ToBrep(), mat)
    End If
  End Sub

#End Region

#Region "IGH_Goo proxy methods"

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_BoxProxy(Me)
  End Function

  Partial Public Class GH_BoxProxy
    Inherits GH_GooProxy(Of GH_Box)

    Public Overrides Sub Construct()

    End Sub

    <Description("Object ID of referenced geometry")>
    <Category("Reference")>
    <DisplayName("Object ID")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property ObjectID As String
      Get
        Return Owner.ReferenceID.ToString()
      End Get
      Set(value As String)
        Dim id As Guid
        ' Text that is not a GUID is ignored. A parsed GUID still needs to resolve to a document
        ' object in the ReferenceID setter.
        If Guid.TryParse(value, id) Then
          Owner.ReferenceID = id
        End If
      End Set
    End Property

    <Description("Area of box")>
    <Category("Properties")>
    Public ReadOnly Property Area As String
      Get
        ' Area and volume come from the Box structure, formatted with the default ToString.
        Return Owner.Value.Area.ToString()
      End Get
    End Property

    <Description("Volume of box")>
    <Category("Properties")>
    Public ReadOnly Property Volume As String
      Get
        Return Owner.Value.Volume.ToString()
      End Get
    End Property

    <Description("Box base-plane origin")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Origin As GH_Point3d_Wrapper
      Get
        Return Owner.Value.Plane.Origin
      End Get
    End Property

    <Description("Box base-plane X-axis")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property XAxis As GH_Vector3d_Wrapper
      Get
        Return Owner.Value.Plane.XAxis
      End Get
    End Property

    <Description("Box base-plane Y-axis")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property YAxis As GH_Vector3d_Wrapper
      Get
        Return Owner.Value.Plane.YAxis
      End Get
    End Property

    <Description("Box base-plane Z-axis")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property ZAxis As GH_Vector3d_Wrapper
      Get
        Return Owner.Value.Plane.ZAxis
      End Get
    End Property

    <Description("Width of the box (dimension in base plane x-direction)")>
    <Category("Dimensions")>
    <DisplayName("X Size")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property XSize As GH_Interval_Wrapper
      Get
        ' The intervals run along the base-plane axes, so a box on a rotated plane reports sizes
        ' in that plane rather than world extents.
        Return Owner.Value.X
      End Get
    End Property

    <Description("Depth of the box (dimension in base plane y-direction)")>
    <Category("Dimensions")>
    <DisplayName("Y Size")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property YSize As GH_Interval_Wrapper
      Get
        Return Owner.Value.Y
      End Get
    End Property

    <Description("Height of the box (dimension in base plane z-direction)")>
    <Category("Dimensions")>
    <DisplayName("Z Size")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property ZSize As GH_Interval_Wrapper
      Get
        Return Owner.Value.Z
      End Get
    End Property
  End Class

#End Region

End Class
End Namespace
