' Wraps a Rhino TextDot as Grasshopper geometric goo. The goo either holds a dot directly or
' refers to a document object by ID. In the second case the dot is fetched through the ReferenceID
' setter or LoadGeometry, and each of them accepts only TextDot objects. Casting goes through
' GH_Convert on the wrapped dot. Serialisation writes the base data first and then the whole goo
' as a byte array under "Data". The preview draws the text as screen text at the dot point, and
' baking adds the dot to a document. The nested proxy reads the ID, texts and location for a
' property grid through the Friend accessors, which return Nothing when no dot is held.
Imports System.ComponentModel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents TextDot data.
''' </summary>
Partial Public Class GH_TextDot
  Inherits GH_GeometricGoo(Of TextDot)
  Implements IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGooWithObjRef

#Region "Utility functions"

  ''' <summary>
  ''' Explicit interface member that forwards to the inherited GetObjRef, so callers through
  ''' IGH_GeometricGooWithObjRef get the same object reference as direct callers.
  ''' </summary>
  Private Function IGH_GeometricGooWithObjRef_GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
    Return GetObjRef()
  End Function

  ''' <summary>
  ''' Duplicate, DuplicateGeometry and DuplicateTextDot all end in the copy constructor, so every
  ''' goo-level copy of a dot takes that one path.
  ''' </summary>
  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateGeometry()
  End Function

  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    Return DuplicateTextDot()
  End Function

  Public Function DuplicateTextDot() As GH_TextDot
    Return New GH_TextDot(Me)
  End Function

  ''' <summary>
  ''' True if the TextDot is valid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid As Boolean
    Get
      ' Validity means only that a dot is present, so a dot with empty primary text still counts
      ' as valid here.
      If (m_value Is Nothing) Then
        Return False
      End If
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Access to the reason why an TextDot is invalid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      If (IsValid) Then
        Return String.Empty
      End If
      If (m_value Is Nothing) Then
        Return "Unable to create instance of TextDot"
      End If
      Dim text As String = m_value.Text
      If (text Is Nothing OrElse text.Length = 0) Then
        Return "TextDot Primary text is empty or null"
      End If
      Return "Unable to create instance of TextDot"
    End Get
  End Property

  ''' <summary>
  ''' Gets the bounding box of the TextDot.
  ''' </summary>
  Public Overrides ReadOnly Property Boundingbox() As BoundingBox
    Get
      ' New Transform(1) puts 1 on the diagonal, which is the identity, so this is the dot's own
      ' untransformed bounding box.
      Return GetBoundingBox(New Transform(1))
    End Get
  End Property

  ''' <summary>
  ''' Gets the bounding box of the TextDot after the provided transformation.
  ''' </summary>
  ''' <param name="xform">Transformation to apply to the TextDot before evaluating bounding box.</param>
  ''' <returns>A BoundingBox object.</returns>
  Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
    ' A missing dot gives BoundingBox.Empty rather than an exception, so ClippingBox is empty for
    ' it too.
    If (Not IsValid) Then
      Return BoundingBox.Empty
    End If
    Return m_value.GetBoundingBox(xform)
  End Function

  ''' <summary>
  ''' Makes a deep copy of the contained TextDot.
  ''' </summary>
  Public Overrides Property Value() As TextDot
    Get
      Return m_value
    End Get
    Set(ByVal dot As TextDot)
      ' The setter stores a duplicate, so later edits to the caller's dot do not reach this goo.
      ' The getter returns the stored instance itself, so edits made through it do.
      m_value = CType(dot.Duplicate(), TextDot)
    End Set
  End Property

  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a single Rhino text dot."
    End Get
  End Property

  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "TextDot"
    End Get
  End Property

  ''' <summary>
  ''' These Friend accessors return Nothing instead of failing when no dot is held. Location and
  ''' TextHeight use nullable types so that Nothing can mean absent.
  ''' </summary>
  Friend ReadOnly Property Location() As Point3d?
    Get
      If m_value Is Nothing Then Return Nothing
      Return m_value.Point
    End Get
  End Property

  Friend ReadOnly Property PrimaryText() As String
    Get
      If m_value Is Nothing Then Return Nothing
      Return m_value.Text
    End Get
  End Property

  Friend ReadOnly Property SecondaryText() As String
    Get
      If m_value Is Nothing Then Return Nothing
      Return m_value.SecondaryText
    End Get
  End Property

  Friend ReadOnly Property TextHeight() As Integer?
    Get
      If m_value Is Nothing Then Return Nothing
      Return m_value.FontHeight
    End Get
  End Property

  Friend ReadOnly Property Font() As ModelFont
    Get
      If m_value Is Nothing Then Return Nothing
      Return m_value.Font
    End Get
  End Property

  Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    ' AddTextDot's id is written to obj_guid even when adding fails; success is reported only when
    ' that id is not Guid.Empty.
    obj_guid = doc.Objects.AddTextDot(m_value, att)
    Return obj_guid <> Guid.Empty
  End Function

#End Region

#Region "Simple methods"

  ''' <summary>
  ''' Strict print function.
  ''' </summary>
  Public Overrides Function ToString() As String
    If (Not IsValid) Then
      Return "Null TextDot"
    End If

    ' A present dot is printed through ToPrettyDisplayString, while an absent one prints as "Null
    ' TextDot" above.
    Dim DOM As String = ToPrettyDisplayString(m_value)
    Return DOM
  End Function

  Public Overrides Property ReferenceID() As Guid
    Get
      Return MyBase.ReferenceID
    End Get
    Set(ByVal id As Guid)
      ' The ID is accepted only when it resolves to a TextDot object whose geometry casts to
      ' TextDot, and then the geometry and the ID are taken together. Any other GUID leaves both
      ' unchanged. Unlike the Value setter, this assigns the geometry without calling Duplicate.
      Dim obj As RhinoObject = RhinoDocument.LookupObject(id)
      If (obj IsNot Nothing AndAlso obj.ObjectType = ObjectType.TextDot) Then
        Dim td As TextDot = TryCast(obj.Geometry, TextDot)
        If (td IsNot Nothing) Then
          m_value = td
          MyBase.ReferenceID = id
        End If
      End If
    End Set
  End Property

  Public Overrides Sub ClearCaches()
    MyBase.ClearCaches()
  End Sub

  Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
    Get
      ' Geometry counts as loaded exactly when a dot is held, which is also the test LoadGeometry
      ' uses to return at once.
      Return IsValid
    End Get
  End Property

  Public Overrides Function LoadGeometry() As Boolean
    Return LoadGeometry(RhinoDocument)
  End Function

  Public Overrides Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean
    If (IsValid) Then
      Return True
    End If
    ' Each rejection (no object with ReferenceID, a non-dot object type, or geometry that does not
    ' cast to TextDot) returns False and leaves m_value as it was.
    Dim obj As RhinoObject = doc.Objects.FindId(ReferenceID)
    If (obj Is Nothing) Then
      Return False
    End If
    If (obj.ObjectType <> ObjectType.TextDot) Then
      Return False
    End If
    Dim td As TextDot = TryCast(obj.Geometry, TextDot)
    If (td Is Nothing) Then
      Return False
    End If
    m_value = td
    Return IsValid
  End Function

#End Region

#Region "Transformation methods"

  ''' <summary>
  ''' Transforms the geometry any way you like.
  ''' </summary>
  Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
    If Not (IsValid) Then
      Return Nothing
    End If

    ' The transform is applied to the dot of a new goo made by the copy constructor. The Boolean
    ' result of TextDot.Transform is not checked, so the new goo is returned either way.
    Dim newDot As New GH_TextDot(Me)
    Dim bRc As Boolean = newDot.m_value.Transform(xform)

    Return newDot
  End Function
  Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
    If Not (IsValid) Then
      Return Nothing
    End If
    Dim xdot As GH_TextDot = DuplicateGeometry()
    ' Only the anchor point is sent through the morph; the text, secondary text, font and height
    ' are kept as they were.
    xdot.Value.Point = xmorph.MorphPoint(xdot.Value.Point)
    Return xdot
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

    ' The conversion target is m_value itself. A Warning_HandlerFailed result is still treated as
    ' a successful cast.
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
    ' Casting starts from the wrapped TextDot rather than the goo, so the reachable targets are
    ' those GH_Convert can make from a TextDot.
    If (GH_Convert.CommonCastTo(Value, target)) Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Gets the TextDot that represents this value in scripts.
  ''' </summary>
  Public Overrides Function ScriptVariable() As Object
    Return Value
  End Function

#End Region

#Region "IO functions"

  ''' <summary>
  ''' Writes the TextDot to a GH_IO.Serialization.GH_IWriter object.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    ' Base data is written before the dot, and Read reads it back in the same order, so the two
    ' methods must stay in step.
    If (Not MyBase.Write(writer)) Then
      Return False
    End If
    ' The whole goo becomes one byte array under the "Data" key, which Read looks up by the same
    ' key.
    Dim bRc As Boolean = writer.SetByteArray("Data", GH_Convert.ToByteArray(Me))
    Return bRc
  End Function

  ''' <summary>
  ''' Reads the TextDot from a GH_IO.Serialization.GH_IReader object.
  ''' </summary>
  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    If (Not MyBase.Read(reader)) Then
      Return False
    End If
    Dim RH_bytes As Byte() = Nothing
    Dim bRc As Boolean = reader.GetByteArray("Data", RH_bytes)
    ' When "Data" is missing, bRc is False, FromByteArray is skipped and the current value stays
    ' in place.
    If (bRc) Then
      GH_Convert.FromByteArray(RH_bytes, Me)
    End If
    Return bRc
  End Function

#End Region

#Region "Drawing methods"

  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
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
    If Not (IsValid) Then
      Return
    End If
    ' Depth testing is turned off so the text is drawn over geometry in front of it. The push is
    ' paired with the pop below so later drawing gets the previous depth state back.
    args.Pipeline.PushDepthTesting(False)
    ' The True argument centres the text on the dot point. Height and font face come from the dot,
    ' and the colour comes from the preview args.
    args.Pipeline.Draw2dText(Value.Text,
                             args.Color,
                             Value.Point,
                             True,
                             Value.FontHeight,
                             Value.FontFace)
    args.Pipeline.PopDepthTesting()
  End Sub

#End Region

#Region "IGH_Goo proxy methods"

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_TextDotProxy(Me)
  End Function

  Partial Public Class GH_TextDotProxy
    Inherits GH_GooProxy(Of GH_TextDot)

    Public Overrides Sub Construct()

    End Sub

    <Description("Object ID of referenced text dot")>
    <Category("Reference")>
    <DisplayName("Object ID")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property ObjectID As String
      Get
        Return Owner.ReferenceID.ToString()
      End Get
      Set(value As String)
        Dim id As Guid
        ' Text that does not parse as a GUID is ignored. A parsed GUID still goes through the
        ' owner's ReferenceID setter, which ignores IDs that are not text dots.
        If Guid.TryParse(value, id) Then
          Owner.ReferenceID = id
        End If
      End Set
    End Property

    <Description("Text")>
    <Category("Geometry")>
    Public ReadOnly Property Text As String
      Get
        Return Owner.PrimaryText
      End Get
    End Property

    <Description("Secondary Text")>
    <Category("Geometry")>
    Public ReadOnly Property SecondaryText As String
      Get
        Return Owner.SecondaryText
      End Get
    End Property

    <Description("Text Dot Location")>
    <Category("Geometry")>
    <RefreshProperties(RefreshProperties.All)>
    Public ReadOnly Property Point As GH_Point3d_Wrapper
      Get
        Return Owner.Location
      End Get
    End Property
  End Class

#End Region

End Class
End Namespace
