' Wraps a Rhino render TextureMapping as Grasshopper model content. A nested Attributes class
' keeps every mapping setting as a nullable value, and the outer class exposes those values
' read-only. Attributes.From reads a live mapping, with an optional channel and object transform,
' into offset, size, rotation and UVW values, and ToTextureMapping builds a TextureMapping back
' from them. PushReferences uses both to write only the changed mappings onto an object's
' channels. The Geometry property rebuilds a unit primitive from the XYZ values on every read, and
' ClippingBox, the previews and the planar case of ToTextureMapping all start from it. Preview
' mesh and material are kept in two non-serialized fields until DestroyPreviewMeshes disposes
' them.
Imports System.Runtime.CompilerServices
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Rhino.Render
Imports Rhino.Runtime

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' Rhino Model texture mapping.
  ''' </summary>
  <TypeName("Model Texture Mapping"), TypeDescription("Rhino model texture mapping")>
  Public NotInheritable Class ModelTextureMapping
    Inherits ModelComponentContent
    Implements IGH_PreviewData
    Implements IGH_PreviewMeshData

#Region "attributes"
    ''' <summary>
    ''' Value bag for one mapping. Every setting is nullable, so an unset value stays distinct from
    ''' a default value; the equivalence checks and serialization depend on that difference.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' A default name is refused, and an empty name is accepted before the base rules run, so a
      ''' mapping without a name still passes.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Boolean?) As Boolean
        If value.IsDefault Then Return False
        If value.IsEmpty Then Return True
        Return MyBase.IsValidContentName(value, parent)
      End Function

      ''' <summary>
      ''' Display text for MappingType, used by ToDetails and by the outer TypeName. It is Nothing
      ''' when the type is unset, and enum values without a case fall back to the enum's own
      ''' ToString.
      ''' </summary>
      Friend ReadOnly Property MappingTypeName As String
        Get
          If Not MappingType.HasValue Then Return Nothing
          Select Case MappingType.Value
            Case TextureMappingType.None
              Return "None"
            Case TextureMappingType.Surface
              Return "Surface"
            Case TextureMappingType.Planar
              Return "Planar"
            Case TextureMappingType.Cylinder
              Return "Cylinder"
            Case TextureMappingType.Sphere
              Return "Sphere"
            Case TextureMappingType.Box
              Return "Box"
            Case TextureMappingType.CustomMesh
              Return "Custom Mesh"
            Case TextureMappingType.CustomSurface
              Return "Custom Surface"
            Case TextureMappingType.CustomBrep
              Return "Custom Brep"
            Case TextureMappingType.Ocs
              Return "OCS"
            Case TextureMappingType.FalseColors
              Return "False Colors"
            Case Else
              Return MappingType.ToString()
          End Select
        End Get
      End Property
      ''' <summary>
      ''' Adds one line for each of channel, type, projection, texture space and capped that is set.
      ''' Offsets, sizes, rotations and the local transform are not listed.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lines = New List(Of String)
        If Channel.HasValue Then
          lines.Add($"Channel = {GH_Format.FormatInteger(Channel.Value)}")
        End If
        If MappingType.HasValue Then
          lines.Add($"Mapping Type = {MappingTypeName}")
        End If
        If Projection.HasValue Then
          lines.Add($"Projection = {Projection.ToString()}")
        End If
        If TextureSpace.HasValue Then
          lines.Add($"Texture Space = {TextureSpace.ToString()}")
        End If
        If Capped.HasValue Then
          lines.Add($"Capped = {GH_Format.FormatBoolean(Capped.Value)}")
        End If

        ' Blank entries are dropped and each remaining line is indented by two spaces, so an
        ' attribute set with nothing set yields an empty string.
        Return String.Join(Environment.NewLine, lines.Where(Function(x) (Not String.IsNullOrWhiteSpace(x))).Select(Function(x) ("  " & x)))
      End Function

      ''' <summary>
      ''' True for the three custom types, and false when the type is unset. Geometry is written and
      ''' read during serialization only when this returns True.
      ''' </summary>
      Private Shared Function IsCustomMappingType(type As TextureMappingType?) As Boolean
        If Not type.HasValue Then Return False
        Select Case type.Value
          Case TextureMappingType.CustomMesh
            Return True
          Case TextureMappingType.CustomSurface
            Return True
          Case TextureMappingType.CustomBrep
            Return True
        End Select
        Return False
      End Function
      Public Property Channel As Integer?
      Public Property MappingType As TextureMappingType?
      Public Property Projection As Projection?
      Public Property TextureSpace As TextureSpace?
      ''' <summary>
      ''' Object transform of the channel as passed to From. ToTextureMapping inverts it for custom
      ''' mesh mappings, and Equivalents compares it within ZeroTolerance.
      ''' </summary>
      Public Property LocalTransform As Transform?
      Public Property Capped As Boolean?

      Public Property XYZOffset As Vector3d?
      Private _XYZSize As Vector3d?
      ''' <summary>
      ''' Each component is stored as its absolute value with a floor of 0.001 through CheckSize, so
      ''' assigning (0, -2, 5) stores (0.001, 2, 5) and Nothing clears the value. ReadData writes
      ''' the backing field directly and skips this clamping.
      ''' </summary>
      Public Property XYZSize As Vector3d?
        Get
          Return _XYZSize
        End Get
        Set(value As Vector3d?)
          If Not (value.HasValue) Then
            _XYZSize = Nothing
          Else
            _XYZSize = New Vector3d(CheckSize(value.Value.X),
                                  CheckSize(value.Value.Y),
                                  CheckSize(value.Value.Z))
          End If
        End Set
      End Property
      Public Property XYZRotation As Vector3d?

      Public Property UVWOffset As Vector3d?
      Private _UVWRepeat As Vector3d?
      ''' <summary>
      ''' Clamped the same way as XYZSize, so a repeat of (-3, 0, 1) is stored as (3, 0.001, 1).
      ''' ReadData fills the backing field without this step.
      ''' </summary>
      Public Property UVWRepeat As Vector3d?
        Get
          Return _UVWRepeat
        End Get
        Set(value As Vector3d?)
          If Not (value.HasValue) Then
            _UVWRepeat = Nothing
          Else
            _UVWRepeat = New Vector3d(CheckSize(value.Value.X),
                                    CheckSize(value.Value.Y),
                                    CheckSize(value.Value.Z))
          End If
        End Set
      End Property

      Public Property UVWRotation As Vector3d?

      ''' <summary>
      ''' Mesh kept for custom mesh mappings. From fills it only for CustomMesh, and Equivalents
      ''' compares it in place of the XYZ matrix for that type.
      ''' </summary>
      Public Property Geometry As GeometryBase
      ''' <summary>
      ''' Xors the base hash with the enum, flag and vector values. Channel, LocalTransform and
      ''' Geometry are left out, so they can change Equals without changing the hash, and equal
      ''' objects still get equal hashes.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
          comparer.GetHashCode(MappingType) Xor
          comparer.GetHashCode(Projection) Xor
          comparer.GetHashCode(TextureSpace) Xor
          comparer.GetHashCode(Capped) Xor
          comparer.GetHashCode(XYZOffset) Xor
          comparer.GetHashCode(XYZSize) Xor
          comparer.GetHashCode(XYZRotation) Xor
          comparer.GetHashCode(UVWOffset) Xor
          comparer.GetHashCode(UVWRepeat) Xor
          comparer.GetHashCode(UVWRotation)
      End Function
      ''' <summary>
      ''' Routes the IEqualityComparer form of Equals through the equivalence adapter, so that both
      ''' equality paths end in Equivalents.
      ''' </summary>
      Protected Overrides Function [Equals](other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      ''' <summary>
      ''' Strict equality for IEquatable, using DefaultEquivalence.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' Compares two transforms row by row as Point4d values within tol. Under AlikeEquivalence an
      ''' unset side matches anything. Otherwise two unset values match, and a set value never
      ''' matches an unset one.
      ''' </summary>
      Private Shared Function EpsilonEquals(comparer As IEquivalenceComparer, left As Transform?, right As Transform?, Optional tol As Double = RhinoMath.ZeroTolerance) As Boolean
        If comparer Is EquivalenceComparisons.AlikeEquivalence AndAlso
           (Not left.HasValue OrElse Not right.HasValue) Then Return True
        If left.HasValue <> right.HasValue Then Return False
        If Not left.HasValue AndAlso Not right.HasValue Then Return True

        Dim l = left.Value
        Dim r = right.Value

        If Not New Point4d(l.M00, l.M01, l.M02, l.M03).EpsilonEquals(New Point4d(r.M00, r.M01, r.M02, r.M03), tol) Then Return False
        If Not New Point4d(l.M10, l.M11, l.M12, l.M13).EpsilonEquals(New Point4d(r.M10, r.M11, r.M12, r.M13), tol) Then Return False
        If Not New Point4d(l.M20, l.M21, l.M22, l.M23).EpsilonEquals(New Point4d(r.M20, r.M21, r.M22, r.M23), tol) Then Return False
        If Not New Point4d(l.M30, l.M31, l.M32, l.M33).EpsilonEquals(New Point4d(r.M30, r.M31, r.M32, r.M33), tol) Then Return False
        Return True
      End Function
      ''' <summary>
      ''' Uses the same unset rules as EpsilonEquals and compares the three components as one point
      ''' within tol.
      ''' </summary>
      Private Shared Function Vector3dEquals(comparer As IEquivalenceComparer, left As Vector3d?, right As Vector3d?, Optional tol As Double = RhinoMath.ZeroTolerance) As Boolean
        If comparer Is EquivalenceComparisons.AlikeEquivalence AndAlso
           (Not left.HasValue OrElse Not right.HasValue) Then Return True
        If left.HasValue <> right.HasValue Then Return False
        If Not left.HasValue AndAlso Not right.HasValue Then Return True

        Dim l = left.Value
        Dim r = right.Value

        If Not New Point3d(l.X, l.Y, l.Z).EpsilonEquals(New Point3d(r.X, r.Y, r.Z), tol) Then Return False
        Return True
      End Function
      ''' <summary>
      ''' Unset sides follow the transform rules, and different runtime types do not match. Only
      ''' meshes are checked in detail: face count and face indices must be exact, while vertices
      ''' and texture coordinates are compared within tol converted to single precision. Other
      ''' geometry of the same type counts as equal.
      ''' </summary>
      Private Shared Function GeometryEquals(comparer As IEquivalenceComparer, left As GeometryBase, right As GeometryBase, Optional tol As Double = RhinoMath.ZeroTolerance) As Boolean
        If comparer Is EquivalenceComparisons.AlikeEquivalence AndAlso
           (left Is Nothing OrElse right Is Nothing) Then Return True
        If left Is Nothing <> (right Is Nothing) Then Return False
        If left Is Nothing AndAlso right Is Nothing Then Return True
        If left.GetType() <> right.GetType() Then Return False
        If TypeOf left Is Mesh Then
          Dim mLeft As Mesh = CType(left, Mesh)
          Dim mRight As Mesh = CType(right, Mesh)

          If mLeft.Vertices.Count <> mRight.Vertices.Count OrElse mLeft.Faces.Count <> mRight.Faces.Count Then Return False

          For i = 0 To mLeft.Faces.Count - 1
            If mLeft.Faces(i).A <> mRight.Faces(i).A Then Return False
            If mLeft.Faces(i).B <> mRight.Faces(i).B Then Return False
            If mLeft.Faces(i).C <> mRight.Faces(i).C Then Return False
            If mLeft.Faces(i).D <> mRight.Faces(i).D Then Return False
          Next
          For i = 0 To mLeft.Vertices.Count - 1
            If Not mLeft.Vertices(i).EpsilonEquals(mRight.Vertices(i), CSng(tol)) Then Return False
          Next
          ' The vertex counts already match here, but the texture coordinate counts can still
          ' differ.
          If mLeft.TextureCoordinates.Count <> mRight.TextureCoordinates.Count Then Return False
          For i = 0 To mLeft.TextureCoordinates.Count - 1
            If Not mLeft.TextureCoordinates(i).EpsilonEquals(mRight.TextureCoordinates(i), CSng(tol)) Then Return False
          Next
        End If
        Return True
      End Function
      ''' <summary>
      ''' Returns Nothing when all three parts are unset, so an unset block stays unset in the
      ''' comparison. If any part is set, the missing parts become a zero offset, a unit size and a
      ''' zero rotation; for example, a rotation alone gives TextureMapping(0, (1,1,1), rotation).
      ''' </summary>
      Private Shared Function CreateTransform(position As Vector3d?, size As Vector3d?, rotation As Vector3d?) As Transform?
        If (position.HasValue OrElse size.HasValue OrElse rotation.HasValue) Then
          Return Transform.TextureMapping(If(position.HasValue, position.GetValueOrDefault(), Vector3d.Zero),
                                            If(size.HasValue, size.GetValueOrDefault(), New Vector3d(1, 1, 1)),
                                            If(rotation.HasValue, rotation.GetValueOrDefault(), Vector3d.Zero))
        End If
        Return Nothing
      End Function
      ''' <summary>
      ''' Compares offset, size and rotation as composed matrices, not component by component.
      ''' Different component sets that produce the same matrix within ZeroTolerance therefore count
      ''' as equal. For CustomMesh the mesh is compared instead of the XYZ matrix.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        Dim otherUVX = CreateTransform(other.UVWOffset, other.UVWRepeat, other.UVWRotation)
        Dim UVX = CreateTransform(UVWOffset, UVWRepeat, UVWRotation)
        If Not EpsilonEquals(comparer, UVX, otherUVX) Then Return False
        Dim otherXYZX = CreateTransform(other.XYZOffset, other.XYZSize, other.XYZRotation)
        Dim XYZX = CreateTransform(XYZOffset, XYZSize, XYZRotation)
        ' When MappingType is unset this comparison yields Nothing, which If treats as false, so
        ' the XYZ matrix branch runs.
        If MappingType = TextureMappingType.CustomMesh Then
          If Not GeometryEquals(comparer, Geometry, other.Geometry) Then Return False
        Else
          If Not EpsilonEquals(comparer, XYZX, otherXYZX) Then Return False
        End If
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equivalents(MappingType, other.MappingType) Then Return False
        If Not EpsilonEquals(comparer, LocalTransform, other.LocalTransform) Then Return False
        If Not comparer.Equivalents(Projection, other.Projection) Then Return False
        If Not comparer.Equivalents(TextureSpace, other.TextureSpace) Then Return False
        If Not comparer.Equivalents(Capped, other.Capped) Then Return False
        Return True
      End Function

      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Wraps this attribute set in a new ModelTextureMapping.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelTextureMapping(Me)
      End Function

      ''' <summary>
      ''' Lets a plain name string stand for a mapping that carries only a Path. A Nothing string
      ''' stays Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As Attributes
        If path Is Nothing Then Return Nothing
        Return New Attributes With {
        .Path = CType(path, ModelContentName)}
      End Operator

      ''' <summary>
      ''' Reads a live TextureMapping into a detached attribute set. Decompose splits the mapping,
      ''' relative to xform, into XYZ position, size and rotation and UVW shift, scale and rotation.
      ''' The size is stored in the inverted form 2 / s, which ToTextureMapping undoes. A Nothing
      ''' mapping gives Nothing.
      ''' </summary>
      Friend Shared Function From(textureMapping As TextureMapping, Optional channel As Integer? = Nothing, Optional xform As Transform? = Nothing, Optional document As RhinoDoc = Nothing) As Attributes
        If textureMapping Is Nothing Then Return Nothing
        document = If(ModelComponentExtension.Document(textureMapping), document)
        Dim posn As Vector3d
        Dim rot As Vector3d
        Dim size As Vector3d
        Dim uvwShift As Vector3d
        Dim uvwScale As Vector3d
        Dim uvwRotate As Vector3d
        ' Without an xform the identity is used for decomposing, and LocalTransform then stays
        ' Nothing because xform is stored as it was passed.
        textureMapping.Decompose(If(xform.HasValue, xform.GetValueOrDefault(), Transform.Identity),
                                 posn, size, rot, uvwShift, uvwScale, uvwRotate)
        ' Scaling by ToRadians(1) reads the angles as degrees, so 90 becomes about 1.5708 radians,
        ' the unit that Geometry passes to Transform.Rotation.
        rot *= RhinoMath.ToRadians(1)
        uvwRotate *= RhinoMath.ToRadians(1)
        ' A decomposed size of 4 is stored as 0.5, and 0 is raised to 0.001 first and gives 2000.
        ' Assigning through XYZSize clamps again, so a size of 1e6 gives 2e-6, which is stored as
        ' 0.001.
        size.X = 2 / CheckSize(size.X)
        size.Y = 2 / CheckSize(size.Y)
        size.Z = 2 / CheckSize(size.Z)

        Dim mapping = New Attributes With {
        .Path = ModelContentName.From(textureMapping),
        .Channel = channel,
        .MappingType = textureMapping.MappingType,
        .Projection = textureMapping.Projection,
        .TextureSpace = textureMapping.TextureSpace,
        .LocalTransform = xform,
        .Capped = textureMapping.Capped,
        .XYZOffset = posn,
        .XYZSize = size,
        .XYZRotation = rot,
        .UVWOffset = uvwShift,
        .UVWRepeat = uvwScale,
        .UVWRotation = uvwRotate
        }

        ' Only CustomMesh carries geometry. If TryGetMappingMesh fails, Geometry stays Nothing.
        Select Case textureMapping.MappingType
          Case TextureMappingType.CustomMesh
            Dim mappingMesh As Mesh = Nothing
            If textureMapping.TryGetMappingMesh(mappingMesh) Then
              mapping.Geometry = mappingMesh
            End If
        End Select

        ' Extra user-dictionary entries are copied onto the attributes after the fixed values are
        ' set.
        ModelContent.ExtractExtendedAttributesFrom(textureMapping.UserDictionary, mapping)
        Return mapping
      End Function
      ''' <summary>
      ''' Writes the base data first and returns False if that fails. The vectors are written from
      ''' their backing fields under the property names, and Geometry is written only for the custom
      ''' types.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, "Channel", Channel)
        ModelData.Write(writer, "MappingType", MappingType)
        ModelData.Write(writer, "Projection", Projection)
        ModelData.Write(writer, "TextureSpace", TextureSpace)
        ModelData.Write(writer, "LocalTransform", LocalTransform)
        ModelData.Write(writer, "Capped", Capped)
        ModelData.Write(writer, "XYZOffset", _XYZOffset)
        ModelData.Write(writer, "XYZSize", _XYZSize)
        ModelData.Write(writer, "XYZRotation", _XYZRotation)
        ModelData.Write(writer, "UVWOffset", _UVWOffset)
        ModelData.Write(writer, "UVWRepeat", _UVWRepeat)
        ModelData.Write(writer, "UVWRotation", _UVWRotation)
        If IsCustomMappingType(MappingType) Then
          ModelData.WriteGeometry(writer, "Geometry", Geometry)
        End If
        Return True
      End Function

      ''' <summary>
      ''' Must read the same keys that WriteData writes. Sizes and repeats go straight into the
      ''' backing fields, so the setter clamping is not applied to them.
      ''' </summary>
      Protected Overrides Function [ReadData](reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "Channel", Channel)
        ModelData.Read(reader, "MappingType", MappingType)
        ModelData.Read(reader, "Projection", Projection)
        ModelData.Read(reader, "TextureSpace", TextureSpace)
        ModelData.Read(reader, "LocalTransform", LocalTransform)
        ModelData.Read(reader, "Capped", Capped)
        ModelData.Read(reader, "XYZOffset", _XYZOffset)
        ModelData.Read(reader, "XYZSize", _XYZSize)
        ModelData.Read(reader, "XYZRotation", _XYZRotation)
        ModelData.Read(reader, "UVWOffset", _UVWOffset)
        ModelData.Read(reader, "UVWRepeat", _UVWRepeat)
        ModelData.Read(reader, "UVWRotation", _UVWRotation)
        ' MappingType has already been read above, so this test picks the same branch that
        ' WriteData picked for the same type.
        If IsCustomMappingType(MappingType) Then
          ModelData.ReadGeometry(reader, "Geometry", Geometry)
        End If
        Return True
      End Function

    End Class

    ''' <summary>
    ''' Typed view of the base attribute object. The cast fails if the base holds a different
    ''' attribute class.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    ''' <summary>
    ''' Shared empty attribute set used by DefaultAttributes and by the parameterless and id
    ''' constructors.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes()

    ''' <summary>
    ''' Returns a clone, so a caller can edit the result without changing this instance.
    ''' </summary>
    Public Shadows Function ToAttributes() As ModelTextureMapping.Attributes
      Return CType(Attribs.Clone(), Attributes)
    End Function
#End Region

    ''' <summary>
    ''' False when Geometry yields Nothing. That covers Surface and None mappings, types without a
    ''' shape case, and a custom mesh with no stored mesh.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Geometry IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' A Box mapping reads "Model Box Mapping"; with no type set, the base name is used.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Dim mappingName = Attribs.MappingTypeName
        If String.IsNullOrEmpty(mappingName) Then Return MyBase.TypeName
        Return $"Model {mappingName} Mapping"
      End Get
    End Property

    Public ReadOnly Property Channel As Integer?
      Get
        Return Attribs.Channel
      End Get
    End Property

    Public ReadOnly Property MappingType As TextureMappingType?
      Get
        Return Attribs.MappingType
      End Get
    End Property

    Public ReadOnly Property Projection As Projection?
      Get
        Return Attribs.Projection
      End Get
    End Property

    Public ReadOnly Property TextureSpace As TextureSpace?
      Get
        Return Attribs.TextureSpace
      End Get
    End Property

    Public ReadOnly Property LocalTransform As Transform?
      Get
        Return Attribs.LocalTransform
      End Get
    End Property

    Public ReadOnly Property Capped As Boolean?
      Get
        Return Attribs.Capped
      End Get
    End Property

    Public ReadOnly Property XYZOffset As Vector3d?
      Get
        Return Attribs.XYZOffset
      End Get
    End Property

    Public ReadOnly Property XYZSize As Vector3d?
      Get
        Return Attribs.XYZSize
      End Get
    End Property

    Public ReadOnly Property XYZRotation As Vector3d?
      Get
        Return Attribs.XYZRotation
      End Get
    End Property

    Public ReadOnly Property UVWOffset As Vector3d?
      Get
        Return Attribs.UVWOffset
      End Get
    End Property

    Public ReadOnly Property UVWRepeat As Vector3d?
      Get
        Return Attribs.UVWRepeat
      End Get
    End Property

    Public ReadOnly Property UVWRotation As Vector3d?
      Get
        Return Attribs.UVWRotation
      End Get
    End Property
    ''' <summary>
    ''' Generate default geometry from mapping type.
    ''' </summary>
    Public ReadOnly Property Geometry As Object
      Get
        ' Builds a new shape on every read. A unit primitive centred on the world origin is
        ' rotated by the negated XYZRotation angles about its own X, then Y, then Z axis, scaled
        ' in its plane by XYZSize and moved by XYZOffset. Unset parts default to a zero offset,
        ' zero rotation and unit size, so an unset Box mapping gives the unit cube at the origin.
        Dim posn As Vector3d = If(XYZOffset.HasValue, XYZOffset.GetValueOrDefault(), Vector3d.Zero)
        Dim rot As Vector3d = If(XYZRotation.HasValue, XYZRotation.GetValueOrDefault(), Vector3d.Zero)
        Dim size As Vector3d = If(XYZSize.HasValue, XYZSize.GetValueOrDefault(), New Vector3d(1, 1, 1))

        ' Surface mappings have no shape, and types without a case also give Nothing, which the
        ' previews and IsValid treat as nothing to show.
        Select Case Attribs.MappingType
          Case TextureMappingType.Surface
            Return Nothing
          Case TextureMappingType.Box
            ' Edges of length 1 centred on the origin, so a size of (2, 3, 4) gives a 2 x 3 x 4
            ' box.
            Dim mapBox = New Box(Plane.WorldXY, New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2))
            mapBox.Transform(Transform.Rotation(-rot.X, mapBox.Plane.XAxis, mapBox.Center))
            mapBox.Transform(Transform.Rotation(-rot.Y, mapBox.Plane.YAxis, mapBox.Center))
            mapBox.Transform(Transform.Rotation(-rot.Z, mapBox.Plane.ZAxis, mapBox.Center))
            ' The scale uses mapBox.Plane as it stands after the three rotations, so the size runs
            ' along the turned axes.
            mapBox.Transform(Transform.Scale(mapBox.Plane, size.X, size.Y, size.Z))
            mapBox.Transform(Transform.Translation(posn))
            Return mapBox
          Case TextureMappingType.Planar
            ' An unset Capped makes Not (Capped) evaluate to Nothing, which If treats as false, so
            ' an unset value falls through to the capped box.
            If Not (Capped) Then
              ' An uncapped planar mapping is a unit square in world XY, rotated about its own
              ' plane origin.
              Dim rect = New Rectangle3d(Plane.WorldXY, New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2))
              rect.Transform(Transform.Rotation(-rot.X, rect.Plane.XAxis, rect.Plane.Origin))
              rect.Transform(Transform.Rotation(-rot.Y, rect.Plane.YAxis, rect.Plane.Origin))
              rect.Transform(Transform.Rotation(-rot.Z, rect.Plane.ZAxis, rect.Plane.Origin))
              rect.Transform(Transform.Scale(rect.Plane, size.X, size.Y, size.Z))
              rect.Transform(Transform.Translation(posn))
              Return rect
            Else
              ' A capped planar mapping is shown as a box one unit deep in Z over the unit square.
              Dim zbox = New Box(Plane.WorldXY, New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2), New Interval(0, 1))
              zbox.Plane.Translate(New Vector3d(0, 0, -1 / 2))
              zbox.Transform(Transform.Rotation(-rot.X, zbox.Plane.XAxis, zbox.Plane.Origin))
              zbox.Transform(Transform.Rotation(-rot.Y, zbox.Plane.YAxis, zbox.Plane.Origin))
              zbox.Transform(Transform.Rotation(-rot.Z, zbox.Plane.ZAxis, zbox.Plane.Origin))
              zbox.Transform(Transform.Scale(zbox.Plane, size.X, size.Y, size.Z))
              zbox.Transform(Transform.Translation(posn))
              Return zbox
            End If
          Case TextureMappingType.Sphere
            ' Radius 0.5 gives a default diameter of 1, the same extent as the other unit
            ' primitives.
            Dim sph = New Sphere(Plane.WorldXY, (1 / 2))
            sph.Transform(Transform.Rotation(-rot.X, sph.EquatorialPlane.XAxis, sph.Center))
            sph.Transform(Transform.Rotation(-rot.Y, sph.EquatorialPlane.YAxis, sph.Center))
            sph.Transform(Transform.Rotation(-rot.Z, sph.EquatorialPlane.ZAxis, sph.Center))
            sph.Transform(Transform.Translation(posn))
            ' Sphere has no non-uniform scale, so the shape is converted to a NURBS surface first.
            ' The scale is then taken about the equatorial plane after the move, that is about the
            ' translated centre, so posn itself is not scaled.
            Dim nsphere = sph.ToNurbsSurface()
            CType(nsphere, GeometryBase).Transform(Transform.Scale(sph.EquatorialPlane, size.X, size.Y, size.Z))
            Return nsphere
          Case TextureMappingType.Cylinder
            ' Radius 0.5. Height1 and Height2 then span -0.5 to 0.5, so the cylinder is centred on
            ' its base plane origin like the box.
            Dim cyl = New Cylinder(New Circle(Plane.WorldXY, (1 / 2)), 1)
            cyl.Height1 = -1 / 2
            cyl.Height2 = 1 / 2
            cyl.Transform(Transform.Rotation(-rot.X, cyl.BasePlane.XAxis, cyl.BasePlane.Origin))
            cyl.Transform(Transform.Rotation(-rot.Y, cyl.BasePlane.YAxis, cyl.BasePlane.Origin))
            cyl.Transform(Transform.Rotation(-rot.Z, cyl.BasePlane.ZAxis, cyl.BasePlane.Origin))
            cyl.Transform(Transform.Scale(cyl.BasePlane, size.X, size.Y, size.Z))
            cyl.Transform(Transform.Translation(posn))
            Return cyl
          Case TextureMappingType.Ocs
            ' An OCS mapping is only a frame: the rotation and translation are applied, and the
            ' size is not used.
            Dim pln = Plane.WorldXY
            pln.Transform(Transform.Rotation(-rot.X, pln.XAxis, pln.Origin))
            pln.Transform(Transform.Rotation(-rot.Y, pln.YAxis, pln.Origin))
            pln.Transform(Transform.Rotation(-rot.Z, pln.ZAxis, pln.Origin))
            pln.Transform(Transform.Translation(posn))
            Return pln
          Case TextureMappingType.CustomMesh
            If Attribs.Geometry Is Nothing Then Return Nothing
            ' Duplicated so the transforms below leave the stored attribute mesh unchanged.
            Dim meshCopy = CType(Attribs.Geometry, Mesh).DuplicateMesh()
            Dim bbox = New Box()
            ' Rotation and scale are taken about the mesh's world-aligned bounding box, not about
            ' the origin.
            meshCopy.GetBoundingBox(Plane.WorldXY, bbox)
            meshCopy.Transform(Transform.Rotation(-rot.X, bbox.Plane.XAxis, bbox.Center))
            ' The box is turned along with the mesh, so the next rotation uses its updated axes
            ' and the same centre.
            bbox.Transform(Transform.Rotation(-rot.X, bbox.Plane.XAxis, bbox.Center))
            meshCopy.Transform(Transform.Rotation(-rot.Y, bbox.Plane.YAxis, bbox.Center))
            bbox.Transform(Transform.Rotation(-rot.Y, bbox.Plane.YAxis, bbox.Center))
            meshCopy.Transform(Transform.Rotation(-rot.Z, bbox.Plane.ZAxis, bbox.Center))
            bbox.Transform(Transform.Rotation(-rot.Z, bbox.Plane.ZAxis, bbox.Center))
            ' Scales about the rotated box plane, after all three rotations.
            meshCopy.Transform(Transform.Scale(bbox.Plane, size.X, size.Y, size.Z))

            meshCopy.Transform(Transform.Translation(posn))
            Return meshCopy
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Returns the absolute value with a floor of 0.001 for finite input: -3 gives 3, and 0.0002
    ''' gives 0.001. Later divisions by a size therefore stay finite.
    ''' </summary>
    Private Shared Function CheckSize(d As Double) As Double
      Return Math.Max(Math.Abs(d), 0.001)
    End Function

    ''' <summary>
    ''' Empty mapping that shares the default attribute set.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Wraps a live mapping with no channel and no local transform.
    ''' </summary>
    Public Sub New(textureMapping As TextureMapping)
      MyBase.New(Attributes.From(textureMapping))
    End Sub

    Public Sub New(textureMapping As TextureMapping, channel As Integer)
      MyBase.New(Attributes.From(textureMapping, channel))
    End Sub

    Public Sub New(textureMapping As TextureMapping, channel As Integer, xform As Transform)
      MyBase.New(Attributes.From(textureMapping, channel, xform))
    End Sub

    ''' <summary>
    ''' Default attributes with the given runtime id.
    ''' </summary>
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub


    Friend Shared ReadOnly Property None As ModelTextureMapping
      Get
        Return _None
      End Get
    End Property
    ''' <summary>
    ''' Mapping with an empty id, returned by None and Unset. The Attributes value becomes a
    ''' ModelTextureMapping through the widening operator below. Shared fields initialize in textual
    ''' order, so this field must stay above _Unset.
    ''' </summary>
    Private Shared ReadOnly _None As ModelTextureMapping = New Attributes() With {
      .RuntimeId = CType(Guid.Empty, ModelContentId)
    }

    Friend Shared ReadOnly Property SurfaceMapping As ModelTextureMapping
      Get
        Return _SurfaceMapping
      End Get
    End Property
    ''' <summary>
    ''' Fixed runtime id for the surface mapping. _Default copies this instance, so the field must
    ''' stay above _Default.
    ''' </summary>
    Private Shared ReadOnly _SurfaceMapping As ModelTextureMapping = New Attributes() With {
      .RuntimeId = CType(New Guid("B988A6C2-61A6-45a7-AAEE-9AED7EF4E316"), ModelContentId)
    }

    Friend Shared ReadOnly Property [Default] As ModelTextureMapping
      Get
        Return _Default
      End Get
    End Property
    Private Shared ReadOnly _Default As ModelTextureMapping = SurfaceMapping

    ''' <summary>
    ''' Gets a value indicating that this content is unset.
    ''' Its Path will be Nothing, its Id will be Guid.Empty.
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelTextureMapping
      Get
        Return _Unset
      End Get
    End Property
    Private Shared ReadOnly _Unset As ModelTextureMapping = None

    Friend Shared ReadOnly Property OCSMappingChannelID As Integer
      Get
        Return _OCSMappingChannelID
      End Get
    End Property
    Private Shared ReadOnly _OCSMappingChannelID As Integer = 100000

    ''' <summary>
    ''' Nothing stays Nothing; any other attribute set is wrapped in a new content object.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelTextureMapping
      If attributes Is Nothing Then Return Nothing
      Return New ModelTextureMapping(attributes)
    End Operator

    ''' <summary>
    ''' Goes through the Attributes conversion, so a Nothing string gives Nothing and any other
    ''' string gives a mapping that carries only that Path.
    ''' </summary>
    Public Shared Widening Operator CType(path As String) As ModelTextureMapping
      Return CType(CType(path, Attributes), ModelTextureMapping)
    End Operator

    ''' <summary>
    ''' Deleted mappings and mappings with a nonzero ReferenceModelSerialNumber give Nothing. A
    ''' mapping outside any document is read into new attributes. A mapping inside a document is
    ''' resolved through ModelManifest, and a missing entry throws InvalidCastException instead of
    ''' returning Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(textureMapping As TextureMapping) As ModelTextureMapping
      If textureMapping Is Nothing Then Return Nothing
      If textureMapping.IsDeleted Then Return Nothing
      If textureMapping.ReferenceModelSerialNumber <> 0 Then Return Nothing
      Dim document = ModelComponentExtension.Document(textureMapping)
      If document Is Nothing Then
        ' The Attributes result becomes a ModelTextureMapping through the widening operator above.
        Return Attributes.From(textureMapping)
      End If
      Dim mapping As ModelTextureMapping = Nothing
      If Not ModelManifest.TryGetReference(document, textureMapping.Id, mapping) Then
        Throw New InvalidCastException($"{textureMapping.Id} not found")
      End If
      Return mapping
    End Operator

    ''' <summary>
    ''' Same checks and lookup as the widening conversion, but the document comes from the caller,
    ''' not from the mapping.
    ''' </summary>
    Friend Shared Shadows Function From(textureMapping As TextureMapping, document As RhinoDoc) As ModelTextureMapping
      If textureMapping Is Nothing Then Return Nothing
      If textureMapping.IsDeleted Then Return Nothing
      If textureMapping.ReferenceModelSerialNumber <> 0 Then Return Nothing
      If document Is Nothing Then
        Return Attributes.From(textureMapping)
      End If
      Dim mapping As ModelTextureMapping = Nothing
      If Not ModelManifest.TryGetReference(document, textureMapping.Id, mapping) Then
        Throw New InvalidCastException($"{textureMapping.Id} not found")
      End If
      Return mapping
    End Function

    ''' <summary>
    ''' Replaces the whole attribute set with one read again from the mapping, channel and xform.
    ''' </summary>
    Friend Sub Update(textureMapping As TextureMapping, channel As Integer, xform As Transform)
      Attribs = Attributes.From(textureMapping, channel, xform)
    End Sub

    ''' <summary>
    ''' Returns one mapping per texture channel of the object. A Nothing object gives Nothing, and
    ''' an object without mappings or without a channel list gives an empty array. Channels whose
    ''' mapping resolves to Nothing are skipped.
    ''' </summary>
    Friend Shared Function Update(rhinoObject As RhinoObject) As ModelTextureMapping()
      If rhinoObject Is Nothing Then Return Nothing
      If Not rhinoObject.HasTextureMapping() Then Return Array.Empty(Of ModelTextureMapping)()
      Dim list = New List(Of ModelTextureMapping)()
      Dim channels = rhinoObject.GetTextureChannels()
      If channels IsNot Nothing Then
        For Each chan In channels
          Dim xform As Transform = Nothing
          ' xform receives the channel's object transform through the ByRef argument.
          Dim texMapping = rhinoObject.GetTextureMapping(chan, xform)
          Dim mapping = From(texMapping, rhinoObject.Document)
          If mapping IsNot Nothing Then
            ' When From returned a manifest instance, this overwrites that instance's attributes
            ' with this channel and transform.
            mapping.Update(texMapping, chan, xform)
            list.Add(mapping)
          End If
        Next
        Return list.ToArray()
      End If
      Return Array.Empty(Of ModelTextureMapping)()
    End Function

    ''' <summary>
    ''' Delegates to the generic ModelContent cast, using this type's attribute class.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelTextureMapping
      Return ModelContent.Cast(Of Attributes, ModelTextureMapping)(source)
    End Function

    ''' <summary>
    ''' Builds a new TextureMapping as a unit primitive of the stored type at the origin. It then
    ''' sets Projection, TextureSpace and Capped, where unset means the enum or Boolean default, and
    ''' the UVW transform. Offset, size and rotation go into PrimitiveTransform, combined with
    ''' xform. Unsupported types and a custom mesh without geometry return Nothing.
    ''' </summary>
    Friend Function ToTextureMapping(xform As Transform) As TextureMapping
      Dim attrs = Attribs
      If attrs Is Nothing Then Return Nothing
      Dim result As TextureMapping = Nothing
      Select Case MappingType
        Case TextureMappingType.Surface
          result = TextureMapping.CreateSurfaceParameterMapping()
        Case TextureMappingType.Box
          Dim geom = New Box(Plane.WorldXY, New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2))
          ' If(Capped, True) treats an unset Capped as capped when building the box primitive.
          result = TextureMapping.CreateBoxMapping(geom.Plane, geom.X, geom.Y, geom.Z, If(Capped, True))
        Case TextureMappingType.Cylinder
          Dim geom = New Cylinder(New Circle(Plane.WorldXY, (1 / 2)), 1)
          result = TextureMapping.CreateCylinderMapping(geom, If(Capped, True))
        Case TextureMappingType.Sphere
          Dim geom = New Sphere(Plane.WorldXY, (1 / 2))
          result = TextureMapping.CreateSphereMapping(geom)
        Case TextureMappingType.Planar
          ' The planar primitive follows the shape that Geometry picked from Capped: a Rectangle3d
          ' selects a flat mapping over a unit Z interval, and a Box selects the capped form.
          If TypeOf Geometry Is Rectangle3d Then
            Dim rect = New Rectangle3d(Plane.WorldXY, New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2))
            result = TextureMapping.CreatePlaneMapping(rect.Plane, rect.X,
                                                             rect.Y, New Interval((-1 / 2), (1 / 2)), False)
          ElseIf TypeOf Geometry Is Box Then
            Dim planeBox = New Box(Plane.WorldXY, New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2), New Interval(-1 / 2, 1 / 2))
            result = TextureMapping.CreatePlaneMapping(planeBox.Plane, planeBox.X, planeBox.Y, planeBox.Z, True)
          End If
        Case TextureMappingType.Ocs
          result = TextureMapping.CreateOcsMapping(Plane.WorldXY)
        Case TextureMappingType.CustomMesh
          ' Geometry returns a transformed duplicate, so transforming geom below does not touch
          ' the stored mesh.
          Dim geom = CType(Geometry, Mesh)
          If geom Is Nothing Then Return Nothing
          ' local becomes the inverse of LocalTransform, or the identity when no local transform
          ' is set.
          Dim local = New Transform()
          If Not LocalTransform.HasValue Then
            local = Transform.Identity
          Else
            LocalTransform.Value.TryGetInverse(local)
          End If
          ' Transform.Multiply puts local on the right, so the inverse object transform acts on
          ' the mesh points before the XYZ texture transform.
          Dim tox = Transform.Multiply(Transform.TextureMapping(If(XYZOffset, Vector3d.Zero), If(XYZSize, New Vector3d(1, 1, 1)), If(XYZRotation, Vector3d.Zero)), local)
          geom.Transform(tox)
          result = TextureMapping.CreateCustomMeshMapping(If(geom, New Mesh()))
        Case Else
          Return Nothing
      End Select
      ' With a default Path, the new mapping keeps the name it was created with.
      If Not attrs.Path.IsDefault Then result.Name = CType(attrs.Path, String)
      result.Projection = Projection.GetValueOrDefault()
      result.TextureSpace = TextureSpace.GetValueOrDefault()
      result.Capped = Capped.GetValueOrDefault()
      ' Unset UVW parts default to a zero offset, unit repeat and zero rotation.
      Dim repeat As Vector3d = If(UVWRepeat, New Vector3d(1, 1, 1))
      result.UvwTransform = Transform.TextureMapping(If(UVWOffset, Vector3d.Zero), repeat, If(UVWRotation, Vector3d.Zero))

      ' For primitive types the stored size is turned back by (1 / s) * 2, the inverse of From, so
      ' 0.5 becomes 4. Custom mesh sizes are passed through unchanged.
      Dim xyz As Vector3d = If(XYZSize, New Vector3d(1, 1, 1))
      If MappingType <> TextureMappingType.CustomMesh Then
        xyz.X = (1 / xyz.X) * 2
        xyz.Y = (1 / xyz.Y) * 2
        xyz.Z = (1 / xyz.Z) * 2
      End If
      ' xform is on the right of the product, so it acts before the texture transform.
      Dim xtoxyz As Transform = Transform.Multiply(Transform.TextureMapping(If(XYZOffset, Vector3d.Zero), xyz, If(XYZRotation, Vector3d.Zero)), xform)
      result.PrimitiveTransform = xtoxyz

      Return result
    End Function
    ''' <summary>
    ''' Reports the runtime id when one is set.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If (Attribs.RuntimeId.HasValue) Then references.Add(Attribs.RuntimeId.Value)
    End Sub
    ''' <summary>
    ''' Writes mappings onto an object's channels, treating a mapping without a Channel as channel
    ''' 1. Channels the object has but no mapping names are cleared first. Each mapping is then
    ''' compared with what the object holds on its channel, read back through Attributes.From.
    ''' Mappings with an Id use DefaultEquivalence, and those without use AlikeEquivalence, where
    ''' unset values match anything. Only mappings that differ are rebuilt and set.
    ''' </summary>
    Friend Shared Sub PushReferences(rhinoObject As RhinoObject, mappings As IEnumerable(Of ModelTextureMapping))
      If rhinoObject Is Nothing OrElse mappings Is Nothing Then Return
      Dim channels = rhinoObject.GetTextureChannels()
      ' Example: object channels {1, 2, 5} and mappings on channels 1, unset and 3 give {1, 3}, so
      ' channels 2 and 5 are cleared.
      Dim goodchans = mappings.Where(Function(m) m IsNot Nothing).Select(Function(m) (m.Channel.GetValueOrDefault(1))).Distinct().ToArray()
      For Each chan In channels.Except(goodchans)
        rhinoObject.SetTextureMapping(chan, CType(Nothing, TextureMapping))
      Next
      For Each mapping In mappings
        If mapping Is Nothing Then Continue For
        Dim ch = mapping.Channel.GetValueOrDefault(1)
        Dim xform As Transform = Nothing
        Dim existing = rhinoObject.GetTextureMapping(ch, xform)
        Dim current = Attributes.From(existing, ch, xform)

        Dim resolve = If(mapping.Id.HasValue, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)

        ' current is Nothing when the channel holds no mapping, and the mapping is then built and
        ' set.
        If current IsNot Nothing AndAlso resolve.Equivalents(mapping, CType(current, ModelTextureMapping)) Then Continue For
        ' Passing the xform read back above keeps the channel's existing object transform.
        Dim map = mapping.ToTextureMapping(xform)
        If map IsNot Nothing Then rhinoObject.SetTextureMapping(ch, map)
      Next
    End Sub

    ''' <summary>
    ''' Bounds whatever Geometry builds; a Plane gives a zero-size box at its origin. Geometry is
    ''' rebuilt for each of the two reads here.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox
      Get
        If Geometry Is Nothing Then Return BoundingBox.Empty

        Dim geom = Geometry
        Select Case True
          Case TypeOf geom Is Rectangle3d
            Return CType(geom, Rectangle3d).BoundingBox
          Case TypeOf geom Is Box
            Return CType(geom, Box).BoundingBox
          Case TypeOf geom Is Cylinder
            Return CType(geom, Cylinder).ToRevSurface().GetBoundingBox(False)
          Case TypeOf geom Is Plane
            Return New BoundingBox(CType(geom, Plane).Origin, CType(geom, Plane).Origin)
          Case TypeOf geom Is GeometryBase
            Return CType(geom, GeometryBase).GetBoundingBox(False)
          Case Else
            Return BoundingBox.Empty
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Edge curves of a Brep, used by the shape overload below.
    ''' </summary>
    Private Shared Function ExtractWires(shape As Brep) As Curve()
      Return shape.Edges.ToArray()
    End Function
    ''' <summary>
    ''' Turns a preview shape into curves. A rectangle gives one closed polyline. Boxes and
    ''' cylinders pass through Breps with or without caps. A mesh gives one line per topology edge,
    ''' and a surface gives its Brep edges. Nothing and other types give an empty array.
    ''' </summary>
    Private Shared Function ExtractWires(shape As Object, withCaps As Boolean) As Curve()
      If shape Is Nothing Then Return Array.Empty(Of Curve)()
      Select Case True
        Case TypeOf shape Is Rectangle3d
          Return {New PolylineCurve(CType(shape, Rectangle3d).ToPolyline())}
        Case TypeOf shape Is Box
          Return ExtractWires(Extrusion.CreateBoxExtrusion(CType(shape, Box), withCaps).ToBrep())
        Case TypeOf shape Is Cylinder
          Return ExtractWires(CType(shape, Cylinder).ToBrep(withCaps, withCaps))
        Case TypeOf shape Is Mesh
          Dim edges As MeshTopologyEdgeList = CType(shape, Mesh).TopologyEdges
          Dim lines() As Curve = New Curve(edges.Count - 1) {}
          For i As Integer = 0 To edges.Count - 1
            lines(i) = New LineCurve(edges.EdgeLine(i))
          Next
          Return lines
        Case TypeOf shape Is Surface
          Return ExtractWires(CType(shape, Surface).ToBrep())
        Case Else
          Return Array.Empty(Of Curve)()
      End Select
    End Function
    ''' <summary>
    ''' Runtime preview wires.
    ''' </summary>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Draws each matching shape type. A sphere arrives as a NURBS Surface and is drawn as Brep
      ' wires. Planes go through GH_Plane.DrawPlane, which is not passed args.Color.
      Dim [object] = Geometry
      If [object] Is Nothing Then Return

      If TypeOf [object] Is Rectangle3d Then
        args.Pipeline.DrawPolygon(CType([object], Rectangle3d).ToPolyline(), args.Color, False)
      End If

      If TypeOf [object] Is Box Then
        args.Pipeline.DrawBox(CType([object], Box), args.Color)
      End If

      If TypeOf [object] Is Cylinder Then
        args.Pipeline.DrawCylinder(CType([object], Cylinder), args.Color)
      End If

      If TypeOf [object] Is Plane Then
        GH_Plane.DrawPlane(args.Pipeline, CType([object], Plane))
      End If

      If TypeOf [object] Is Mesh Then
        args.Pipeline.DrawMeshWires(CType([object], Mesh), args.Color)
      End If

      If TypeOf [object] Is Surface Then
        args.Pipeline.DrawBrepWires(CType([object], Surface).ToBrep(), args.Color)
      End If
    End Sub

    ''' <summary>
    ''' Returns the stored grid material built from the template. The stored material is disposed
    ''' and rebuilt when the diffuse colour differs. A change of transparency alone keeps the old
    ''' material.
    ''' </summary>
    Private Function CreatePreviewMaterial(template As DisplayMaterial) As DisplayMaterial
      If m_preview_material IsNot Nothing Then
        If m_preview_material.Diffuse <> template.Diffuse OrElse template.Diffuse <> m_preview_material.Diffuse Then
          Using m_preview_material
            m_preview_material = Nothing
          End Using
        End If
      End If

      If m_preview_material Is Nothing Then
        ' Basic material whose bitmap slot holds a grid texture alternating the template's diffuse
        ' colour and white.
        Dim rm = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicMaterialType), RenderMaterial)
        Dim gridTexture = CType(RenderContentType.NewContentFromTypeId(ContentUuids.GridTextureType), RenderTexture)
        gridTexture.Fields.[Set]("color-one", New Color4f(template.Diffuse))
        gridTexture.Fields.[Set]("color-two", Color4f.White)
        rm.SetChild(gridTexture, "bitmap-texture")
        rm.SetChildSlotOn("bitmap-texture", True, RenderContent.ChangeContexts.Program)
        rm.Fields.[Set]("transparency", template.Transparency)
        ' Texture generation is disallowed when converting to a plain material.
        m_preview_material = New DisplayMaterial(rm.ToMaterial(RenderTexture.TextureGeneration.Disallow))
      End If

      Return m_preview_material
    End Function

    ''' <summary>
    ''' Builds the preview mesh once and reuses it until DestroyPreviewMeshes clears it, so
    ''' attribute changes show only after that. Returns False when Geometry is Nothing or no mesh
    ''' could be made from it, as for an OCS plane.
    ''' </summary>
    Private Function CreatePreviewMesh(kind As MeshType, parameters As MeshingParameters) As Boolean
      Dim [object] = Geometry
      If [object] Is Nothing Then Return False
      If m_preview_mesh Is Nothing Then
        If TypeOf [object] Is Rectangle3d Then
          m_preview_mesh = Mesh.CreateFromClosedPolyline(CType([object], Rectangle3d).ToPolyline())
        End If

        If TypeOf [object] Is Box Then
          m_preview_mesh = Mesh.CreateFromBox(CType([object], Box), 1, 1, 1)
        End If

        If TypeOf [object] Is Cylinder Then
          m_preview_mesh = Mesh.CreateFromSurface(CType([object], Cylinder).ToRevSurface(), parameters)
        End If

        If TypeOf [object] Is Mesh Then
          ' The Geometry result is already a duplicate, so keeping it here does not share the
          ' stored attribute mesh.
          m_preview_mesh = CType([object], Mesh)
        End If

        If TypeOf [object] Is Surface Then
          m_preview_mesh = Mesh.CreateFromSurface(CType([object], Surface), parameters)
        End If
      End If

      Return m_preview_mesh IsNot Nothing
    End Function

    ''' <summary>
    ''' Shades the preview mesh with the grid material derived from the viewport's material.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If CreatePreviewMesh(MeshType.Preview, args.MeshingParameters) Then
        args.Pipeline.DrawMeshShaded(m_preview_mesh, CreatePreviewMaterial(args.Material))
      End If
    End Sub

    ''' <summary>
    ''' Returns the same preview mesh, built with default meshing parameters when it does not exist
    ''' yet.
    ''' </summary>
    Private Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If CreatePreviewMesh(MeshType.Preview, MeshingParameters.Default) Then
        Return {m_preview_mesh}
      End If

      Return Array.Empty(Of Mesh)()
    End Function

    ''' <summary>
    ''' Disposes and clears both preview fields, so the next draw rebuilds them from the current
    ''' Geometry.
    ''' </summary>
    Private Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      Using m_preview_mesh
        m_preview_mesh = Nothing
      End Using

      Using m_preview_material
        m_preview_material = Nothing
      End Using
    End Sub

    ''' <summary>
    ''' Preview material, excluded from serialization and rebuilt on demand.
    ''' </summary>
    <NonSerialized>
    Private m_preview_material As DisplayMaterial

    ''' <summary>
    ''' Preview mesh, excluded from serialization and rebuilt on demand.
    ''' </summary>
    <NonSerialized>
    Private m_preview_mesh As Mesh
  End Class
End Namespace
