' Represents a Rhino render TextureMapping as Grasshopper model content. A nested Attributes class
' holds each mapping setting as a nullable value. Attributes.From reads a mapping, with an
' optional channel and object transform, into those values, and ToTextureMapping rebuilds a
' TextureMapping from them. PushReferences combines the two to write only the changed mappings
' onto an object's channels. The Geometry property turns the XYZ offset, size and rotation into a
' preview shape on every read, and ClippingBox, the wire and shaded previews and the planar case
' of ToTextureMapping depend on it. Sizes and repeats are clamped by CheckSize where they are
' used, not where they are stored.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' Runtime wrapper class for Rhino.Render.TextureMapping
  ''' </summary>
  <Global.Grasshopper.Kernel.Types.TypeName("Model Texture Mapping"), Global.Grasshopper.Kernel.Types.TypeDescription("Rhino model texture mapping")>
  Public NotInheritable Class ModelTextureMapping
    Inherits ModelComponentContent
    Implements IGH_PreviewData

    ''' <summary>
    ''' Provides access to all base class values in the <see cref="ModelTextureMapping"/> object.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      ''' <summary>
      ''' The default name is rejected and an empty name is accepted before the base rules apply, so
      ''' unnamed mappings can be read.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Boolean?) As Boolean
        If value.IsDefault Then Return False
        If value.IsEmpty Then Return True
        Return MyBase.IsValidContentName(value, parent)
      End Function

      ''' <summary>
      ''' Gets or sets the texture mapping type
      ''' </summary>
      Public Property MappingType() As Rhino.Render.TextureMappingType?
        Get
          Return _MappingType
        End Get
        Set(ByVal value As Rhino.Render.TextureMappingType?)
          _MappingType = value
        End Set
      End Property

      Private _MappingType As Rhino.Render.TextureMappingType?

      ''' <summary>
      ''' Gets or sets the mapping channel
      ''' </summary>
      Public Property Channel() As Integer?
        Get
          Return _Channel
        End Get
        Set(ByVal value As Integer?)
          _Channel = value
        End Set
      End Property

      Private _Channel As Integer?

      ''' <summary>
      ''' Gets or sets the texture projection
      ''' </summary>
      Public Property Projection() As Rhino.Render.Projection?
        Get
          Return _Projection
        End Get
        Set(ByVal value As Rhino.Render.Projection?)
          _Projection = value
        End Set
      End Property

      Private _Projection As Rhino.Render.Projection?

      ''' <summary>
      ''' Gets or sets the texture space
      ''' </summary>
      Public Property TextureSpace() As Rhino.Render.TextureSpace?
        Get
          Return _TextureSpace
        End Get
        Set(ByVal value As Rhino.Render.TextureSpace?)
          _TextureSpace = value
        End Set
      End Property

      Private _TextureSpace As Rhino.Render.TextureSpace?

      ''' <summary>
      ''' Gets or sets the local transformation
      ''' </summary>
      Public Property LocalTransform() As Rhino.Geometry.Transform?
        Get
          ' The object transform passed to From. ToTextureMapping inverts it for mesh mappings,
          ' and Equivalents compares it within the tolerance.
          Return _LocalTransform
        End Get
        Set(ByVal value As Rhino.Geometry.Transform?)
          _LocalTransform = value
        End Set
      End Property

      Private _LocalTransform As Rhino.Geometry.Transform?

      ''' <summary>
      ''' Gets or sets the geometry that represents the texture mapping.
      ''' </summary>
      Public Property Geometry() As Rhino.Geometry.GeometryBase
        Get
          ' From fills this only for MeshMappingPrimitive, but WriteData serializes it for every
          ' type.
          Return _Geometry
        End Get
        Set(ByVal value As Rhino.Geometry.GeometryBase)
          _Geometry = value
        End Set
      End Property

      Private _Geometry As Rhino.Geometry.GeometryBase


      ''' <summary>
      ''' Gets or sets the Capped parameter of the texture mapping.
      ''' </summary>
      Public Property Capped() As Boolean?
        Get
          Return _Capped
        End Get
        Set(ByVal value As Boolean?)
          _Capped = value
        End Set
      End Property

      Private _Capped As Boolean?

      ''' <summary>
      ''' Gets or sets the position of the texture mapping.
      ''' </summary>
      Public Property XYZOffset() As Rhino.Geometry.Vector3d?
        Get
          Return _Position
        End Get
        Set(ByVal value As Rhino.Geometry.Vector3d?)
          _Position = value
        End Set
      End Property

      Private _Position As Rhino.Geometry.Vector3d?

      ''' <summary>
      ''' Gets or sets the rotation of the texture mapping.
      ''' </summary>
      Public Property XYZRotation() As Rhino.Geometry.Vector3d?
        Get
          ' Angles in radians, as From stores them. Geometry negates each angle before rotating.
          Return _Rotation
        End Get
        Set(ByVal value As Rhino.Geometry.Vector3d?)
          _Rotation = value
        End Set
      End Property

      Private _Rotation As Rhino.Geometry.Vector3d?

      ''' <summary>
      ''' Gets or sets the size of the texture mapping.
      ''' </summary>
      Public Property XYZSize() As Rhino.Geometry.Vector3d?
        Get
          ' Stored as given. Zero or negative components are clamped only when Geometry or
          ' ToTextureMapping reads them through CheckSize.
          Return _Size
        End Get
        Set(ByVal value As Rhino.Geometry.Vector3d?)
          _Size = value
        End Set
      End Property

      Private _Size As Rhino.Geometry.Vector3d?

      ''' <summary>
      ''' Gets or sets the un-rotated offset vector.
      ''' </summary>
      Public Property UVWOffset() As Rhino.Geometry.Vector3d?
        Get
          Return _Offset
        End Get
        Set(ByVal value As Rhino.Geometry.Vector3d?)
          _Offset = value
        End Set
      End Property

      Private _Offset As Rhino.Geometry.Vector3d?

      ''' <summary>
      ''' Gets or sets the repeat.
      ''' </summary>
      Public Property UVWRepeat() As Rhino.Geometry.Vector3d?
        Get
          ' Stored as given. ToTextureMapping clamps each component through CheckSize, so -2
          ' becomes 2 there.
          Return _Repeat
        End Get
        Set(ByVal value As Rhino.Geometry.Vector3d?)
          _Repeat = value
        End Set
      End Property

      Private _Repeat As Rhino.Geometry.Vector3d?

      ''' <summary>
      ''' Gets or sets the Uvw Angles of rotation.
      ''' </summary>
      Public Property UVWRotation() As Rhino.Geometry.Vector3d?
        Get
          Return _UVWRotation
        End Get
        Set(ByVal value As Rhino.Geometry.Vector3d?)
          _UVWRotation = value
        End Set
      End Property

      Private _UVWRotation As Rhino.Geometry.Vector3d?

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Xors the base hash with the enum, flag and vector values. Channel, LocalTransform and
        ' Geometry are not hashed, so they can change Equals without changing the hash.
        Return MyBase.GetHashCode(comparer) Xor
               comparer.GetHashCode(MappingType) Xor
               comparer.GetHashCode(Projection) Xor
               comparer.GetHashCode(TextureSpace) Xor
               comparer.GetHashCode(Capped) Xor
               comparer.GetHashCode(XYZOffset) Xor
               comparer.GetHashCode(XYZRotation) Xor
               comparer.GetHashCode(XYZSize) Xor
               comparer.GetHashCode(UVWOffset) Xor
               comparer.GetHashCode(UVWRepeat) Xor
               comparer.GetHashCode(UVWRotation)
      End Function

      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' Routes the IEqualityComparer form of Equals through the equivalence adapter, so both
        ' equality paths end in Equivalents.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Overloads Function IEquatableEquals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        ' Strict equality for IEquatable, using DefaultEquivalence.
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      Private Shared Function EpsilonEquals(comparer As IEquivalenceComparer, left As Rhino.Geometry.Transform?, right As Rhino.Geometry.Transform?, Optional tol As Double = 2.0 ^ -32) As Boolean
        ' Under AlikeEquivalence an unset side matches anything. Otherwise both must be set or
        ' both unset, and set values are compared row by row as Point4d within tol, 2^-32 by
        ' default.
        If comparer Is EquivalenceComparisons.AlikeEquivalence AndAlso (Not left.HasValue OrElse Not right.HasValue) Then Return True
        If left.HasValue <> right.HasValue Then Return False
        If Not left.HasValue AndAlso Not right.HasValue Then Return True
        Dim l As Transform = left.Value
        Dim r As Transform = right.Value
        If Not New Point4d(l.M00, l.M01, l.M02, l.M03).EpsilonEquals(New Point4d(r.M00, r.M01, r.M02, r.M03), tol) Then Return False
        If Not New Point4d(l.M10, l.M11, l.M12, l.M13).EpsilonEquals(New Point4d(r.M10, r.M11, r.M12, r.M13), tol) Then Return False
        If Not New Point4d(l.M20, l.M21, l.M22, l.M23).EpsilonEquals(New Point4d(r.M20, r.M21, r.M22, r.M23), tol) Then Return False
        If Not New Point4d(l.M30, l.M31, l.M32, l.M33).EpsilonEquals(New Point4d(r.M30, r.M31, r.M32, r.M33), tol) Then Return False
        Return True
      End Function

      Private Shared Function Vector3dEquals(comparer As IEquivalenceComparer, left As Rhino.Geometry.Vector3d?, right As Rhino.Geometry.Vector3d?, Optional tol As Double = 2.0 ^ -32) As Boolean
        ' Same unset rules as the transform check; the three components are compared as one point.
        If comparer Is EquivalenceComparisons.AlikeEquivalence AndAlso (Not left.HasValue OrElse Not right.HasValue) Then Return True
        If left.HasValue <> right.HasValue Then Return False
        If Not left.HasValue AndAlso Not right.HasValue Then Return True
        Dim l As Vector3d = left.Value
        Dim r As Vector3d = right.Value
        If Not New Point3d(l.X, l.Y, l.Z).EpsilonEquals(New Point3d(r.X, r.Y, r.Z), tol) Then Return False
        Return True
      End Function

      Private Shared Function GeometryEquals(comparer As IEquivalenceComparer, left As GeometryBase, right As GeometryBase, Optional tol As Double = 2.0 ^ -32) As Boolean
        ' Unset sides follow the transform rules. Only meshes are compared in detail: face count
        ' and indices must be exact, while vertices and texture coordinates are compared within
        ' tol as single precision. Other geometry of the same type counts as equal.
        If comparer Is EquivalenceComparisons.AlikeEquivalence AndAlso (left Is Nothing OrElse right Is Nothing) Then Return True
        If (left Is Nothing) <> (right Is Nothing) Then Return False
        If left Is Nothing AndAlso right Is Nothing Then Return True
        ' The runtime types must be identical, not merely compatible.
        If Not left.GetType() Is right.GetType() Then Return False
        If TypeOf left Is Mesh Then
          Dim l As Mesh = DirectCast(left, Mesh)
          Dim r As Mesh = DirectCast(right, Mesh)
          If l.Vertices.Count <> r.Vertices.Count OrElse l.Faces.Count <> r.Faces.Count Then Return False
          For i As Integer = 0 To l.Faces.Count - 1
            If l.Faces(i).A <> r.Faces(i).A Then Return False
            If l.Faces(i).B <> r.Faces(i).B Then Return False
            If l.Faces(i).C <> r.Faces(i).C Then Return False
            If l.Faces(i).D <> r.Faces(i).D Then Return False
          Next
          For i As Integer = 0 To l.Vertices.Count - 1
            If Not l.Vertices(i).EpsilonEquals(r.Vertices(i), CSng(tol)) Then Return False
          Next
          ' The vertex counts already match here, but the texture coordinate counts can still
          ' differ.
          If l.TextureCoordinates.Count <> r.TextureCoordinates.Count Then Return False
          For i As Integer = 0 To l.TextureCoordinates.Count - 1
            If Not l.TextureCoordinates(i).EpsilonEquals(r.TextureCoordinates(i), CSng(tol)) Then Return False
          Next
        End If
        Return True
      End Function

      Private Shared Function CreateTransform(position As Vector3d?, size As Vector3d?, rotation As Vector3d?) As Rhino.Geometry.Transform?
        ' Nothing when all three parts are unset, so an unset block stays unset in the comparison.
        ' Otherwise the missing parts default to a zero offset, unit size and zero rotation.
        If position.HasValue OrElse size.HasValue OrElse rotation.HasValue Then Return Rhino.Geometry.Transform.TextureMapping(If(position, Vector3d.Zero), If(size, New Vector3d(1, 1, 1)), If(rotation, Vector3d.Zero))
        Return Nothing
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        ' Offsets, sizes and rotations are compared as composed matrices, so different component
        ' sets that give the same matrix within tolerance count as equal.
        Dim otherOffsetRepeatRotUVW As Transform? = CreateTransform(other.UVWOffset, other.UVWRepeat, other.UVWRotation)
        Dim offsetRepeatRotUVW As Transform? = CreateTransform(UVWOffset, UVWRepeat, UVWRotation)
        Dim otherPositionSizeRotation As Transform? = CreateTransform(other.XYZOffset, other.XYZSize, other.XYZRotation)
        Dim positionSizeRotation As Transform? = CreateTransform(XYZOffset, XYZSize, XYZRotation)
        ' MappingType is compared as Integer?. An unset type makes the comparison Nothing, and the
        ' XYZ matrix branch runs.
        If CType(MappingType, Integer?) = CType(TextureMappingType.MeshMappingPrimitive, Integer?) Then
          If Not GeometryEquals(comparer, Geometry, other.Geometry) Then Return False
        Else
          If Not EpsilonEquals(comparer, positionSizeRotation, otherPositionSizeRotation) Then Return False
        End If

        ' AndAlso stops at the first mismatch, and the UVW matrices built at the top are checked
        ' last.
        Return MyBase.Equivalents(other, comparer) _
               AndAlso comparer.Equivalents(MappingType, other.MappingType) _
               AndAlso EpsilonEquals(comparer, LocalTransform, other.LocalTransform) _
               AndAlso comparer.Equivalents(Projection, other.Projection) _
               AndAlso comparer.Equivalents(TextureSpace, other.TextureSpace) _
               AndAlso comparer.Equivalents(Capped, other.Capped) _
               AndAlso EpsilonEquals(comparer, offsetRepeatRotUVW, otherOffsetRepeatRotUVW)
      End Function

      Private Function EquivalentTo(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Adds one line for each of type, channel, capped, projection and texture space that is set.
      ''' Offsets, sizes, rotations and the transform are not listed.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim info As New List(Of String)
        If MappingType.HasValue Then
          info.Add($"Mapping Type = {FormatMappingType(MappingType.Value)}")
        End If
        If Channel.HasValue Then
          info.Add($"Channel = {GH_Format.FormatInteger(Channel.Value)}")
        End If
        If Capped.HasValue Then
          info.Add($"Capped = {GH_Format.FormatBoolean(Capped.Value)}")
        End If
        If Projection.HasValue Then
          info.Add($"Projection = {Projection.ToString()}")
        End If
        If TextureSpace.HasValue Then
          info.Add($"Texture Space = {TextureSpace.ToString()}")
        End If
        ' Blank entries are dropped and each line is indented by two spaces, so nothing set gives
        ' an empty string.
        Return String.Join(Environment.NewLine, From s In info Where Not String.IsNullOrWhiteSpace(s) Select $"  {s}")
      End Function

      ''' <summary>
      ''' An instance method, because the plane label depends on this set's Capped: True gives
      ''' "Planar (UVW)", and False or unset gives "Planar (UV)". Unknown values fall back to the
      ''' enum's ToString.
      ''' </summary>
      Friend Function FormatMappingType(mapping As TextureMappingType) As String
        Select Case mapping
          Case TextureMappingType.None : Return "None"
          Case TextureMappingType.BoxMapping : Return "Box"
          Case TextureMappingType.SurfaceParameters : Return "Surface Parameters"
          Case TextureMappingType.PlaneMapping : Return If(If(Capped, False), "Planar (UVW)", "Planar (UV)")
          Case TextureMappingType.CylinderMapping : Return "Cylinder"
          Case TextureMappingType.SphereMapping : Return "Sphere"
          Case TextureMappingType.MeshMappingPrimitive : Return "Mesh"
          Case TextureMappingType.BrepMappingPrimitive : Return "Brep"
          Case TextureMappingType.SurfaceMappingPrimitive : Return "Surface"
          Case TextureMappingType.OcsMapping : Return "OCS"
          Case TextureMappingType.FalseColors : Return "False Colors"
          Case Else : Return mapping.ToString()
        End Select
      End Function

      Public Overrides Function ToModelData() As ModelData
        ' Wraps this attribute set in a new ModelTextureMapping.
        Return New ModelTextureMapping(Me)
      End Function

      Public Shared Widening Operator CType(path As String) As Attributes
        ' Lets a name string stand for a mapping that carries only a Path. A Nothing string stays
        ' Nothing.
        If path Is Nothing Then Return Nothing
        Return New Attributes() With {.Path = CType(path, ModelContentName)}
      End Operator

      Friend Shared Function From(textureMapping As Rhino.Render.TextureMapping, Optional channel As Integer? = Nothing, Optional xform As Rhino.Geometry.Transform? = Nothing, Optional document As RhinoDoc = Nothing) As Attributes
        ' Reads a live mapping into a detached attribute set. A Nothing mapping gives Nothing, and
        ' only mesh mappings get Geometry.
        If textureMapping Is Nothing Then Return Nothing

        Dim mappingPosition, mappingRotation, mappingSize, mappingOffset, mappingUVWRotation, mappingRepeat As Rhino.Geometry.Vector3d
        document = If(textureMapping.Document(), document)
        ' Without an xform the identity is used for decomposing, and LocalTransform stays Nothing
        ' because xform is stored as passed.
        textureMapping.Decompose(If(xform, Rhino.Geometry.Transform.Identity), mappingPosition, mappingSize, mappingRotation, mappingOffset, mappingRepeat, mappingUVWRotation)
        ' Scaling by ToRadians(1.0) reads the angles as degrees, so 90 becomes about 1.5708
        ' radians, the unit Geometry passes to Transform.Rotation.
        mappingRotation *= RhinoMath.ToRadians(1.0)
        mappingUVWRotation *= RhinoMath.ToRadians(1.0)
        ' The size is stored inverted as 2 / s: 4 becomes 0.5, and 0 is raised to 0.001 and
        ' becomes 2000. The XYZSize setter does not clamp, so 1e6 is stored as 2e-6 until a reader
        ' clamps it.
        mappingSize.X = 2.0 / ModelTextureMapping.CheckSize(mappingSize.X)
        mappingSize.Y = 2.0 / ModelTextureMapping.CheckSize(mappingSize.Y)
        mappingSize.Z = 2.0 / ModelTextureMapping.CheckSize(mappingSize.Z)

        Dim result As New Attributes() With {
          .Path = ModelContentName.From(textureMapping),
          .MappingType = textureMapping.MappingType,
          .Channel = channel,
          .LocalTransform = xform,
          .Capped = textureMapping.Capped,
          .Projection = textureMapping.Projection,
          .TextureSpace = textureMapping.TextureSpace,
          .XYZOffset = mappingPosition,
          .XYZSize = mappingSize,
          .XYZRotation = mappingRotation,
          .UVWOffset = mappingOffset,
          .UVWRepeat = mappingRepeat,
          .UVWRotation = mappingUVWRotation
        }

        If textureMapping.MappingType = TextureMappingType.MeshMappingPrimitive Then
          Dim mappingMesh As Rhino.Geometry.Mesh = Nothing
          ' If TryGetMappingMesh fails, Geometry stays Nothing.
          If textureMapping.TryGetMappingMesh(mappingMesh) Then
            result.Geometry = mappingMesh
          End If
        End If

        ' Extra user-dictionary entries are copied onto the result after the fixed values.
        ModelContent.ExtractExtendedAttributesFrom(textureMapping.UserDictionary, result)
        Return result
      End Function

      ''' <summary>
      ''' Sets a single component of the rotation vector.
      ''' </summary>
      Friend Sub SetRotation(r As Double, index As Short)
        ' Index 0, 1 and 2 set X, Y and Z, and any other index is ignored. With no rotation set
        ' the others start at zero: SetRotation(1.5, 2) gives (0, 0, 1.5).
        If index >= 0 AndAlso index <= 2 Then
          Dim angles As Rhino.Geometry.Vector3d = If(Me.XYZRotation.HasValue, Me.XYZRotation.Value, Vector3d.Zero)
          angles(index) = r
          Me.XYZRotation = angles
        End If
      End Sub

      ''' <summary>
      ''' Sets a single component of the UVW rotation vector.
      ''' </summary>
      Friend Sub SetUVWRotation(r As Double, index As Short)
        ' Same rules as SetRotation, applied to the UVW angles.
        If index >= 0 AndAlso index <= 2 Then
          Dim angles As Rhino.Geometry.Vector3d = If(Me.UVWRotation.HasValue, Me.UVWRotation.Value, Vector3d.Zero)
          angles(index) = r
          Me.UVWRotation = angles
        End If
      End Sub

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Writes the base data first and returns False if that fails. Geometry is written for
        ' every type, and the vectors use the keys Position, Rotation, Size, Offset and Repeat.
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, "MappingType", MappingType)
        ModelData.Write(writer, "Channel", Channel)
        ModelData.Write(writer, "LocalTransform", LocalTransform)
        ModelData.Write(writer, "Projection", Projection)
        ModelData.Write(writer, "TextureSpace", TextureSpace)
        ModelData.Write(writer, "Capped", Capped)
        WriteGeometry(writer, "Geometry", Geometry)
        ModelData.Write(writer, "Position", XYZOffset)
        ModelData.Write(writer, "Rotation", XYZRotation)
        ModelData.Write(writer, "Size", XYZSize)
        ModelData.Write(writer, "Offset", UVWOffset)
        ModelData.Write(writer, "Repeat", UVWRepeat)
        ModelData.Write(writer, "UVWRotation", UVWRotation)

        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' Reads the same keys that WriteData writes. Values pass through the property setters,
        ' which store them unchanged.
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "MappingType", MappingType)
        ModelData.Read(reader, "Channel", Channel)
        ModelData.Read(reader, "LocalTransform", LocalTransform)
        ModelData.Read(reader, "Projection", Projection)
        ModelData.Read(reader, "TextureSpace", TextureSpace)
        ModelData.Read(reader, "Capped", Capped)
        ReadGeometry(reader, "Geometry", Geometry)
        ModelData.Read(reader, "Position", XYZOffset)
        ModelData.Read(reader, "Rotation", XYZRotation)
        ModelData.Read(reader, "Size", XYZSize)
        ModelData.Read(reader, "Offset", UVWOffset)
        ModelData.Read(reader, "Repeat", UVWRepeat)
        ModelData.Read(reader, "UVWRotation", UVWRotation)

        Return True
      End Function
    End Class

    Public Function ToAttributes() As Attributes
      ' Returns a clone, so a caller can edit the result without changing this instance.
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Accesses the Model Attributes of this ModelContent
    ''' </summary>
    Protected Overloads Property Attribs() As Attributes
      Get
        ' The cast fails if the base holds a different attribute class.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Default attributes.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        ' Shared empty attribute set, also used by the parameterless and id constructors.
        Return _DefaultAttribs
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides Function ToString() As String
      ' A Box mapping named Wood reads "Box Mapping (Wood)". Without a name the text ends in a
      ' trailing space, and without a type the base text is used.
      If MappingType.HasValue Then
        Return $"{Attribs.FormatMappingType(MappingType.Value)} Mapping {(If(String.IsNullOrEmpty(Name), String.Empty, $"({Name.ToString()})"))}"
      Else
        Return MyBase.ToString()
      End If
    End Function

    Private Shared ReadOnly _DefaultAttribs As New Attributes
    ''' <summary>
    ''' Each Attributes value becomes a ModelTextureMapping through the widening operator further
    ''' down.
    ''' </summary>
    Friend Shared ReadOnly Property None As ModelTextureMapping = New Attributes() With {.RuntimeId = CType(Guid.Empty, ModelContentId)}
    ''' <summary>
    ''' Fixed runtime id for the surface mapping; Default returns this same instance.
    ''' </summary>
    Friend Shared ReadOnly Property SurfaceMapping As ModelTextureMapping = New Attributes() With {.RuntimeId = CType(New Guid("B988A6C2-61A6-45A7-AAEE-9AED7EF4E316"), ModelContentId)}
    ''' <summary>
    ''' Shared initializers run in textual order, so SurfaceMapping is already set when it is copied
    ''' here. Moving this line above SurfaceMapping would leave Default as Nothing.
    ''' </summary>
    Friend Shared ReadOnly Property [Default] As ModelTextureMapping = SurfaceMapping
    ''' <summary>
    ''' Depends on None being initialized on the line above.
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelTextureMapping = None 'We have no "Unset" mapping in RDK, but None is probably the most sensible thing to use here in its place.
    Friend Shared ReadOnly Property OCSMappingChannelID As Integer = 100000

    ''' <summary>
    ''' Gets the mapping type.
    ''' </summary>
    Public Overloads ReadOnly Property MappingType() As Rhino.Render.TextureMappingType?
      Get
        Return Attribs.MappingType
      End Get
    End Property

    ''' <summary>
    ''' Gets the mapping channel.
    ''' </summary>
    Public Overloads ReadOnly Property Channel() As Integer?
      Get
        Return Attribs.Channel
      End Get
    End Property

    ''' <summary>
    ''' Gets the capped parameter.
    ''' </summary>
    Public Overloads ReadOnly Property Capped() As Boolean?
      Get
        Return Attribs.Capped
      End Get
    End Property

    ''' <summary>
    ''' Gets the texture projection.
    ''' </summary>
    Public Overloads ReadOnly Property Projection() As Rhino.Render.Projection?
      Get
        Return Attribs.Projection
      End Get
    End Property

    ''' <summary>
    ''' Gets the texture space
    ''' </summary>
    Public Overloads ReadOnly Property TextureSpace() As Rhino.Render.TextureSpace?
      Get
        Return Attribs.TextureSpace
      End Get
    End Property

    ''' <summary>
    ''' Gets the local transformation
    ''' </summary>
    Public Overloads ReadOnly Property LocalTransform() As Rhino.Geometry.Transform?
      Get
        Return Attribs.LocalTransform
      End Get
    End Property

    ''' <summary>
    ''' Gets the position of the texture mapping.
    ''' </summary>
    Public Overloads ReadOnly Property XYZOffset() As Rhino.Geometry.Vector3d?
      Get
        Return Attribs.XYZOffset
      End Get
    End Property

    ''' <summary>
    ''' Gets the rotation of the texture mapping.
    ''' </summary>
    Public Overloads ReadOnly Property XYZRotation() As Rhino.Geometry.Vector3d?
      Get
        Return Attribs.XYZRotation
      End Get
    End Property

    ''' <summary>
    ''' Gets the size of the texture mapping geometry.
    ''' </summary>
    Public Overloads ReadOnly Property XYZSize() As Rhino.Geometry.Vector3d?
      Get
        Return Attribs.XYZSize
      End Get
    End Property

    ''' <summary>
    ''' Gets the un-rotated offset vector.
    ''' </summary>
    Public Overloads ReadOnly Property UVWOffset() As Rhino.Geometry.Vector3d?
      Get
        Return Attribs.UVWOffset
      End Get
    End Property

    ''' <summary>
    ''' Gets the repeat.
    ''' </summary>
    Public Overloads ReadOnly Property UVWRepeat() As Rhino.Geometry.Vector3d?
      Get
        Return Attribs.UVWRepeat
      End Get
    End Property

    ''' <summary>
    ''' Gets the Uvw Angles of rotation.
    ''' </summary>
    Public Overloads ReadOnly Property UVWRotation() As Rhino.Geometry.Vector3d?
      Get
        Return Attribs.UVWRotation
      End Get
    End Property

    Public ReadOnly Property Geometry As Object
      Get
        ' Builds a new shape on every read. A unit primitive centred at the origin is rotated by
        ' the negated X, then Y, then Z angle, scaled along its own axes and moved by the offset.
        ' Unset parts fall back to a zero offset, zero rotation and unit scale.
        Dim translation As Vector3d = If(Me.XYZOffset, Vector3d.Zero)
        Dim angles As Vector3d = If(Me.XYZRotation, Vector3d.Zero)
        Dim scale As Vector3d = If(Me.XYZSize, New Vector3d(1, 1, 1))

        ' Check sizes so that we don't get NANs
        scale.X = CheckSize(scale.X)
        scale.Y = CheckSize(scale.Y)
        scale.Z = CheckSize(scale.Z)

        ' MappingType is compared as Integer?, so an unset type matches no case and falls to Case
        ' Else.
        Select Case CType(MappingType, Integer?)
          Case CType(TextureMappingType.SurfaceParameters, Integer?)
            ' Surface-parameter mappings have no shape, so the previews and ClippingBox show
            ' nothing for them.
            Return Nothing
          Case CType(TextureMappingType.BoxMapping, Integer?)
            ' Edges of length 1 centred on the origin, so a scale of (2, 3, 4) gives a 2 x 3 x 4
            ' box.
            Dim mappingBox As New Rhino.Geometry.Box(Rhino.Geometry.Plane.WorldXY, New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5))
            mappingBox.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, mappingBox.Plane.XAxis, mappingBox.Center))
            mappingBox.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, mappingBox.Plane.YAxis, mappingBox.Center))
            mappingBox.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, mappingBox.Plane.ZAxis, mappingBox.Center))
            ' The scale uses the box plane as it stands after the three rotations, so the size
            ' runs along the turned axes.
            mappingBox.Transform(Rhino.Geometry.Transform.Scale(mappingBox.Plane, scale.X, scale.Y, scale.Z))
            mappingBox.Transform(Rhino.Geometry.Transform.Translation(translation))
            Return mappingBox
          Case CType(TextureMappingType.PlaneMapping, Integer?)
            ' An unset Capped makes Not Capped evaluate to Nothing, which If treats as false, so
            ' an unset value takes the capped box branch.
            If Not Capped Then
              Dim rectangle As New Rhino.Geometry.Rectangle3d(Rhino.Geometry.Plane.WorldXY, New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5))
              rectangle.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, rectangle.Plane.XAxis, rectangle.Plane.Origin))
              rectangle.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, rectangle.Plane.YAxis, rectangle.Plane.Origin))
              rectangle.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, rectangle.Plane.ZAxis, rectangle.Plane.Origin))
              rectangle.Transform(Rhino.Geometry.Transform.Scale(rectangle.Plane, scale.X, scale.Y, scale.Z))
              rectangle.Transform(Rhino.Geometry.Transform.Translation(translation))
              Return rectangle
            Else
              ' A capped planar mapping is shown as a box one unit deep over the unit square.
              Dim mappingBox As New Rhino.Geometry.Box(Rhino.Geometry.Plane.WorldXY, New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(0.0, 1.0))
              mappingBox.Plane.Translate(New Vector3d(0.0, 0.0, -0.5))
              mappingBox.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, mappingBox.Plane.XAxis, mappingBox.Plane.Origin))
              mappingBox.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, mappingBox.Plane.YAxis, mappingBox.Plane.Origin))
              mappingBox.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, mappingBox.Plane.ZAxis, mappingBox.Plane.Origin))
              mappingBox.Transform(Rhino.Geometry.Transform.Scale(mappingBox.Plane, scale.X, scale.Y, scale.Z))
              mappingBox.Transform(Rhino.Geometry.Transform.Translation(translation))
              Return mappingBox
            End If
          Case CType(TextureMappingType.SphereMapping, Integer?)
            ' Radius 0.5 gives a default diameter of 1, the same extent as the other unit
            ' primitives.
            Dim mappingSphere As New Rhino.Geometry.Sphere(Rhino.Geometry.Plane.WorldXY, 0.5)
            mappingSphere.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, mappingSphere.EquatorialPlane.XAxis, mappingSphere.Center))
            mappingSphere.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, mappingSphere.EquatorialPlane.YAxis, mappingSphere.Center))
            mappingSphere.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, mappingSphere.EquatorialPlane.ZAxis, mappingSphere.Center))
            mappingSphere.Transform(Rhino.Geometry.Transform.Translation(translation))
            ' Sphere has no non-uniform scale, so it is converted to NURBS first. The scale is
            ' then taken about the equatorial plane after the move, that is about the translated
            ' centre.
            Dim nurbs As NurbsSurface = mappingSphere.ToNurbsSurface()
            nurbs.Transform(Rhino.Geometry.Transform.Scale(mappingSphere.EquatorialPlane, scale.X, scale.Y, scale.Z))
            Return nurbs
          Case CType(TextureMappingType.CylinderMapping, Integer?)
            ' A base circle of radius 0.5 on world XY and height 1, so before any transform the
            ' cylinder spans z 0 to 1.
            Dim mappingCylinder As New Rhino.Geometry.Cylinder(New Rhino.Geometry.Circle(Rhino.Geometry.Plane.WorldXY, 0.5), 1.0)
            ' The pivot height is 1 / scale.Z: a Z scale of 2 puts it at z 0.5, and a Z scale of 1
            ' at z 1.
            Dim pivotPoint As New Rhino.Geometry.Point3d(0.0, 0.0, 1.0 / (scale.Z * 2.0 * 0.5))
            mappingCylinder.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, mappingCylinder.BasePlane.XAxis, pivotPoint))
            mappingCylinder.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, mappingCylinder.BasePlane.YAxis, pivotPoint))
            mappingCylinder.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, mappingCylinder.BasePlane.ZAxis, pivotPoint))
            ' Without rotation, a Z scale of 2 makes the cylinder span z 0 to 2. The move below
            ' subtracts 1, so with a zero offset it ends at z -1 to 1, centred on the offset.
            mappingCylinder.Transform(Rhino.Geometry.Transform.Scale(mappingCylinder.BasePlane, scale.X, scale.Y, scale.Z))
            mappingCylinder.Transform(Rhino.Geometry.Transform.Translation(translation.X, translation.Y, translation.Z - scale.Z * 0.5)) ' For some reason we need to subtract half the Z-scale from the Z-translation here for it to be correct.
            Return mappingCylinder
          Case CType(TextureMappingType.OcsMapping, Integer?)
            ' An OCS mapping is only a frame: rotation and translation are applied, and the scale
            ' is not used.
            Dim ocs As Rhino.Geometry.Plane = Rhino.Geometry.Plane.WorldXY
            ocs.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, ocs.XAxis, ocs.Origin))
            ocs.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, ocs.YAxis, ocs.Origin))
            ocs.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, ocs.ZAxis, ocs.Origin))
            ocs.Transform(Rhino.Geometry.Transform.Translation(translation))
            Return ocs
          Case CType(TextureMappingType.MeshMappingPrimitive, Integer?)
            ' A mesh mapping without stored geometry has no shape.
            If Attribs.Geometry Is Nothing Then Return Nothing
            ' Duplicated so the transforms below leave the stored attribute mesh unchanged.
            Dim clone As Mesh = DirectCast(Attribs.Geometry, Rhino.Geometry.Mesh).DuplicateMesh()
            Dim worldPlane As Rhino.Geometry.Plane = Rhino.Geometry.Plane.WorldXY
            Dim bbox As Rhino.Geometry.Box = Nothing
            ' Rotation and scale are taken about the mesh's world-aligned bounding box, not about
            ' the origin.
            clone.GetBoundingBox(worldPlane, bbox)
            clone.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, bbox.Plane.XAxis, bbox.Center))
            ' The box turns along with the mesh, so each later rotation uses its updated axes
            ' around the same centre.
            bbox.Transform(Rhino.Geometry.Transform.Rotation(-angles.X, bbox.Plane.XAxis, bbox.Center))
            clone.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, bbox.Plane.YAxis, bbox.Center))
            bbox.Transform(Rhino.Geometry.Transform.Rotation(-angles.Y, bbox.Plane.YAxis, bbox.Center))
            clone.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, bbox.Plane.ZAxis, bbox.Center))
            bbox.Transform(Rhino.Geometry.Transform.Rotation(-angles.Z, bbox.Plane.ZAxis, bbox.Center))
            ' Scales about the rotated box plane, after all three rotations.
            clone.Transform(Rhino.Geometry.Transform.Scale(bbox.Plane, scale.X, scale.Y, scale.Z))
            clone.Transform(Rhino.Geometry.Transform.Translation(translation))
            Return clone
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    ''' <summary>
    ''' This property is used to obtain the bounding box of the texture mapping, which is used when clipping bounding boxes.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Bounds the shape that Geometry builds, which rebuilds it on each of the two reads here.
        ' A Plane gives a zero-size box at its origin, and other objects give an empty box.
        If Geometry Is Nothing Then
          Return BoundingBox.Empty
        End If

        Dim g As Object = Geometry
        If TypeOf g Is Rhino.Geometry.Rectangle3d Then
          Return DirectCast(g, Rhino.Geometry.Rectangle3d).BoundingBox
        ElseIf TypeOf g Is Rhino.Geometry.Box Then
          Return DirectCast(g, Rhino.Geometry.Box).BoundingBox
        ElseIf TypeOf g Is Rhino.Geometry.Cylinder Then
          Return DirectCast(g, Rhino.Geometry.Cylinder).ToRevSurface().GetBoundingBox(False)
        ElseIf TypeOf g Is Rhino.Geometry.Plane Then
          Return New Rhino.Geometry.BoundingBox(DirectCast(g, Rhino.Geometry.Plane).Origin, DirectCast(g, Rhino.Geometry.Plane).Origin)
        ElseIf TypeOf g Is Rhino.Geometry.GeometryBase Then
          Return DirectCast(g, Rhino.Geometry.GeometryBase).GetBoundingBox(False)
        Else
          Return BoundingBox.Empty
        End If
      End Get
    End Property

    Private Shared Function ExtractWires(ByVal shape As Brep) As Curve()
      ' Edge curves of a Brep, used by the shape overload below.
      Return shape.Edges.ToArray()
    End Function

    Private Shared Function ExtractWires(ByVal shape As Object, ByVal withCaps As Boolean) As Curve()
      ' A rectangle gives one closed polyline, and boxes and cylinders pass through Breps with or
      ' without caps. A mesh gives one line per topology edge, a surface gives its Brep edges, and
      ' other input gives an empty array.
      If shape Is Nothing Then Return Array.Empty(Of Curve)()

      If TypeOf shape Is Rhino.Geometry.Rectangle3d Then
        Dim rectangle As Rhino.Geometry.Rectangle3d = DirectCast(shape, Rhino.Geometry.Rectangle3d)
        Return {New PolylineCurve(rectangle.ToPolyline())}
      ElseIf TypeOf shape Is Rhino.Geometry.Box Then
        Dim mappingBox As Rhino.Geometry.Box = DirectCast(shape, Rhino.Geometry.Box)
        Return ExtractWires(Extrusion.CreateBoxExtrusion(mappingBox, withCaps).ToBrep())
      ElseIf TypeOf shape Is Rhino.Geometry.Cylinder Then
        Dim mappingCylinder As Rhino.Geometry.Cylinder = DirectCast(shape, Rhino.Geometry.Cylinder)
        Return ExtractWires(mappingCylinder.ToBrep(withCaps, withCaps))
      ElseIf TypeOf shape Is Mesh Then
        Dim mappingMesh As Mesh = DirectCast(shape, Mesh)
        With mappingMesh.TopologyEdges
          Dim wires(.Count - 1) As Curve
          For i As Integer = 0 To .Count - 1
            wires(i) = New LineCurve(.EdgeLine(i))
          Next
          Return wires
        End With
      ElseIf TypeOf shape Is Rhino.Geometry.Surface Then
        Dim mappingSurface As Rhino.Geometry.Surface = DirectCast(shape, Rhino.Geometry.Surface)
        Return ExtractWires(mappingSurface.ToBrep())
      Else
        Return Array.Empty(Of Curve)()
      End If
    End Function

    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Draws each matching shape type. A sphere arrives as a NURBS Surface and is drawn as Brep
      ' wires. Planes go through GH_Plane.DrawPlane, which is not passed args.Color.
      If Geometry Is Nothing Then Return

      Dim shape As Object = Geometry
      If TypeOf shape Is Rhino.Geometry.Rectangle3d Then
        Dim rectangle As Rhino.Geometry.Rectangle3d = DirectCast(shape, Rhino.Geometry.Rectangle3d)
        args.Pipeline.DrawPolygon(rectangle.ToPolyline(), args.Color, False)
      End If
      If TypeOf shape Is Rhino.Geometry.Box Then
        Dim mappingBox As Rhino.Geometry.Box = DirectCast(shape, Rhino.Geometry.Box)
        args.Pipeline.DrawBox(mappingBox, args.Color)
      End If
      If TypeOf shape Is Rhino.Geometry.Cylinder Then
        Dim mappingCylinder As Rhino.Geometry.Cylinder = DirectCast(shape, Rhino.Geometry.Cylinder)
        args.Pipeline.DrawCylinder(mappingCylinder, args.Color)
      End If
      If TypeOf shape Is Rhino.Geometry.Plane Then
        Dim mappingPlane As Rhino.Geometry.Plane = DirectCast(shape, Rhino.Geometry.Plane)
        Global.Grasshopper.Kernel.Types.GH_Plane.DrawPlane(args.Pipeline, mappingPlane)
      End If
      If TypeOf shape Is Mesh Then
        Dim mappingMesh As Mesh = DirectCast(shape, Mesh)
        args.Pipeline.DrawMeshWires(mappingMesh, args.Color)
      End If
      If TypeOf shape Is Rhino.Geometry.Surface Then
        Dim mappingSurface As Rhino.Geometry.Surface = DirectCast(shape, Rhino.Geometry.Surface)
        args.Pipeline.DrawBrepWires(mappingSurface.ToBrep(), args.Color)
      End If
    End Sub

    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Builds new Breps on every draw; nothing is kept between draws. Boxes and cylinders get
      ' caps only when Capped is True. Meshes are shaded directly, and surfaces such as the sphere
      ' are shaded through their Brep. Rectangles and planes get no shaded preview.
      If Geometry Is Nothing Then Return

      Dim shape As Object = Geometry
      If TypeOf shape Is Rhino.Geometry.Box Then
        Dim mappingBox As Rhino.Geometry.Box = DirectCast(shape, Rhino.Geometry.Box)
        Dim shaded As Brep = Extrusion.CreateBoxExtrusion(mappingBox, Capped.GetValueOrDefault()).ToBrep()
        If shaded IsNot Nothing Then args.Pipeline.DrawBrepShaded(shaded, args.Material)
      End If
      If TypeOf shape Is Rhino.Geometry.Cylinder Then
        Dim mappingCylinder As Rhino.Geometry.Cylinder = DirectCast(shape, Rhino.Geometry.Cylinder)
        Dim shaded As Brep = mappingCylinder.ToBrep(Capped.GetValueOrDefault(), Capped.GetValueOrDefault())
        If shaded IsNot Nothing Then args.Pipeline.DrawBrepShaded(shaded, args.Material)
      End If
      If TypeOf shape Is Mesh Then
        Dim mappingMesh As Mesh = DirectCast(shape, Mesh)
        args.Pipeline.DrawMeshShaded(mappingMesh, args.Material)
      End If
      If TypeOf shape Is Rhino.Geometry.Surface Then
        Dim mappingSurface As Rhino.Geometry.Surface = DirectCast(shape, Rhino.Geometry.Surface)
        Dim shaded As Brep = mappingSurface.ToBrep()
        If shaded IsNot Nothing Then args.Pipeline.DrawBrepShaded(shaded, args.Material)
      End If
    End Sub

    ''' <summary>
    ''' This function verifies that a value is higher than 0.001, which is the minimum
    ''' value needed, so that we don't run into weird NANs
    ''' </summary>
    Private Shared Function CheckSize(d As Double) As Double
      ' For finite input this returns the absolute value with a floor of 0.001: -3 gives 3, and
      ' 0.0002 or 0 gives 0.001.
      If Math.Abs(d) < 0.001 Then d = 0.001
      Return Math.Abs(d)
    End Function

    Public Sub New()
      ' Empty mapping that shares the default attribute set.
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(textureMapping As Rhino.Render.TextureMapping)
      ' Wraps a live mapping with no channel and no local transform.
      MyBase.New(Attributes.From(textureMapping))
    End Sub

    Public Sub New(textureMapping As Rhino.Render.TextureMapping, channel As Integer)
      MyBase.New(Attributes.From(textureMapping, channel))
    End Sub

    Public Sub New(textureMapping As Rhino.Render.TextureMapping, channel As Integer, xform As Rhino.Geometry.Transform)
      MyBase.New(Attributes.From(textureMapping, channel, xform))
    End Sub
    Public Sub New(id As Guid)
      ' Default attributes with the given runtime id.
      MyBase.New(_DefaultAttribs, id)
    End Sub

    Public Shared Widening Operator CType(attributes As Attributes) As ModelTextureMapping
      ' Nothing stays Nothing; any other attribute set is wrapped in a new content object.
      Return If(attributes Is Nothing, Nothing, New ModelTextureMapping(attributes))
    End Operator

    Public Shared Widening Operator CType(path As String) As ModelTextureMapping
      ' Goes through the Attributes conversion, so a Nothing string gives Nothing and any other
      ' string gives a mapping that carries only that Path.
      Return CType(CType(path, Attributes), ModelTextureMapping)
    End Operator

    Public Shared Widening Operator CType(textureMapping As Rhino.Render.TextureMapping) As ModelTextureMapping
      ' Deleted mappings and mappings with a nonzero ReferenceModelSerialNumber give Nothing.
      ' Outside a document the mapping is read into new attributes. Inside one it is resolved
      ' through ModelManifest, and a missing entry throws InvalidCastException.
      If textureMapping Is Nothing Then Return Nothing
      If textureMapping.IsDeleted Then Return Nothing
      If textureMapping.ReferenceModelSerialNumber <> 0 Then Return Nothing
      Dim doc As RhinoDoc = textureMapping.Document()
      If doc Is Nothing Then Return Attributes.From(textureMapping)
      Dim reference As ModelTextureMapping = Nothing
      If Not ModelManifest.TryGetReference(doc, textureMapping.Id, reference) Then Throw New InvalidCastException($"{textureMapping.Id} not found")
      Return reference
    End Operator

    Friend Shared Function From(textureMapping As Rhino.Render.TextureMapping, document As RhinoDoc) As ModelTextureMapping
      ' Same checks and lookup as the widening conversion, but the caller supplies the document.
      If textureMapping Is Nothing Then Return Nothing
      If textureMapping.IsDeleted Then Return Nothing
      If textureMapping.ReferenceModelSerialNumber <> 0 Then Return Nothing
      If document Is Nothing Then Return Attributes.From(textureMapping)
      Dim reference As ModelTextureMapping = Nothing
      If Not ModelManifest.TryGetReference(document, textureMapping.Id, reference) Then Throw New InvalidCastException($"{textureMapping.Id} not found")
      Return reference
    End Function

    Friend Sub Update(textureMapping As Rhino.Render.TextureMapping, channel As Integer, xform As Rhino.Geometry.Transform)
      ' Replaces the whole attribute set with one read again from the mapping, channel and xform.
      Attribs = Attributes.From(textureMapping, channel, xform)
    End Sub

    Friend Shared Function Update(rhinoObject As Rhino.DocObjects.RhinoObject) As ModelTextureMapping()
      ' Returns one mapping per texture channel of the object, each resolved through From and then
      ' given that channel and its object transform. A Nothing object gives Nothing, an object
      ' without mappings or a channel list gives an empty array, and unresolved channels are
      ' skipped.
      If rhinoObject Is Nothing Then Return Nothing
      If rhinoObject.HasTextureMapping Then
        Dim mappings As New List(Of ModelTextureMapping)
        Dim channels As Integer() = rhinoObject.GetTextureChannels()
        If channels IsNot Nothing Then
          For Each channel As Integer In channels
            Dim xform As Rhino.Geometry.Transform = Nothing
            ' xform receives the channel's object transform through the ByRef argument.
            Dim mapping As Rhino.Render.TextureMapping = rhinoObject.GetTextureMapping(channel, xform)
            Dim modelMapping As ModelTextureMapping = ModelTextureMapping.From(mapping, rhinoObject.Document)
            If modelMapping Is Nothing Then Continue For
            ' When From returned a manifest instance, this overwrites that instance's attributes
            ' with this channel and transform.
            modelMapping.Update(mapping, channel, xform)
            mappings.Add(modelMapping)
          Next
          Return mappings.ToArray()
        End If
      End If
      Return Array.Empty(Of ModelTextureMapping)()
    End Function

    ''' <summary>
    ''' Attempts to cast the given source to a TextureMapping value.
    ''' </summary>
    ''' <param name="source">The source to cast</param>
    Public Shared Function Cast(source As Object) As ModelTextureMapping
      ' Delegates to the generic ModelContent cast, using this type's attribute class.
      Return ModelContent.Cast(Of Attributes, ModelTextureMapping)(source)
    End Function

    Friend Function ToTextureMapping(xform As Rhino.Geometry.Transform) As Rhino.Render.TextureMapping
      ' Builds a new TextureMapping as a unit primitive of the stored type at the origin. It then
      ' sets projection, texture space, capped, the UVW transform and a PrimitiveTransform that
      ' holds offset, inverted size and rotation combined with xform. Unsupported types and a mesh
      ' mapping without geometry return Nothing.
      Dim mappingAttributes As ModelTextureMapping.Attributes = Attribs
      If mappingAttributes Is Nothing Then Return Nothing
      Dim result As Rhino.Render.TextureMapping = Nothing

      Dim repeatScale, scale As Rhino.Geometry.Vector3d
      Dim positionSizeRotation As Rhino.Geometry.Transform

      ' An unset MappingType is read as the enum's default value.
      Select Case Me.MappingType.GetValueOrDefault()
        Case TextureMappingType.SurfaceParameters ' Surface Parameter Mapping, a.k.a. UVW-mapping
          result = TextureMapping.CreateSurfaceParameterMapping()
        Case TextureMappingType.BoxMapping ' Box Mapping
          Dim mappingBox As New Rhino.Geometry.Box(Rhino.Geometry.Plane.WorldXY, New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5))
          ' GetValueOrDefault(True) treats an unset Capped as capped when building the box
          ' primitive; the cylinder below does the same.
          result = TextureMapping.CreateBoxMapping(mappingBox.Plane, mappingBox.X, mappingBox.Y, mappingBox.Z, Capped.GetValueOrDefault(True))
        Case TextureMappingType.CylinderMapping
          Dim mappingCylinder As New Rhino.Geometry.Cylinder(New Rhino.Geometry.Circle(Rhino.Geometry.Plane.WorldXY, 0.5), 1.0)
          result = TextureMapping.CreateCylinderMapping(mappingCylinder, Capped.GetValueOrDefault(True))
        Case TextureMappingType.SphereMapping
          result = TextureMapping.CreateSphereMapping(New Rhino.Geometry.Sphere(Rhino.Geometry.Plane.WorldXY, 0.5))
        Case TextureMappingType.PlaneMapping
          ' The planar primitive follows the shape that Geometry picked from Capped: a Rectangle3d
          ' selects a flat mapping over a unit Z interval, and a Box selects the capped form.
          If TypeOf Geometry Is Rhino.Geometry.Rectangle3d Then
            Dim rect As New Rhino.Geometry.Rectangle3d(Rhino.Geometry.Plane.WorldXY, New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5))
            result = TextureMapping.CreatePlaneMapping(rect.Plane, rect.X, rect.Y, New Rhino.Geometry.Interval(-0.5, 0.5), False)
          ElseIf TypeOf Geometry Is Rhino.Geometry.Box Then
            Dim mappingBox As New Rhino.Geometry.Box(Rhino.Geometry.Plane.WorldXY, New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5), New Rhino.Geometry.Interval(-0.5, 0.5))
            result = TextureMapping.CreatePlaneMapping(mappingBox.Plane, mappingBox.X, mappingBox.Y, mappingBox.Z, True)
          End If
        Case TextureMappingType.OcsMapping
          result = TextureMapping.CreateOcsMapping(Rhino.Geometry.Plane.WorldXY)
        Case TextureMappingType.MeshMappingPrimitive
          ' Geometry returns a transformed duplicate, so transforming customMesh below does not
          ' touch the stored mesh.
          Dim customMesh As Rhino.Geometry.Mesh = DirectCast(Geometry, Rhino.Geometry.Mesh)
          If customMesh Is Nothing Then Return Nothing
          Dim inverseTransform As Rhino.Geometry.Transform = Nothing
          ' The inverse of LocalTransform, or the identity when none is set, is applied to the
          ' mesh points first.
          If Not Me.LocalTransform.HasValue Then
            inverseTransform = Rhino.Geometry.Transform.Identity
          Else
            Me.LocalTransform.Value.TryGetInverse(inverseTransform)
          End If

          Dim meshPosition As Vector3d = If(Me.XYZOffset, Vector3d.Zero)
          Dim meshSize As Vector3d = If(Me.XYZSize, New Vector3d(1, 1, 1))
          ' Transform.Multiply puts inverseTransform on the right, so it acts before the XYZ
          ' texture transform. The mesh size is used as stored, without inversion.
          Dim xf As Rhino.Geometry.Transform = Rhino.Geometry.Transform.Multiply(Rhino.Geometry.Transform.TextureMapping(meshPosition, meshSize, If(Me.XYZRotation, Vector3d.Zero)), inverseTransform)
          customMesh.Transform(xf)
          result = TextureMapping.CreateCustomMeshMapping(If(customMesh, New Rhino.Geometry.Mesh()))
        Case Else
          Return Nothing
      End Select

      ' With a default Path, the new mapping keeps the name it was created with.
      If Not mappingAttributes.Path.IsDefault Then
        result.Name = CType(mappingAttributes.Path, String)
      End If

      ' Unset values become the enum or Boolean defaults, so an unset Capped is written as False
      ' here.
      result.Projection = Projection.GetValueOrDefault()
      result.TextureSpace = TextureSpace.GetValueOrDefault()
      result.Capped = Capped.GetValueOrDefault()

      ' Each repeat component is clamped through CheckSize: -2 becomes 2, and 0 becomes 0.001. An
      ' unset repeat is (1, 1, 1).
      If UVWRepeat.HasValue Then
        repeatScale = UVWRepeat.Value
        repeatScale.X = CheckSize(repeatScale.X)
        repeatScale.Y = CheckSize(repeatScale.Y)
        repeatScale.Z = CheckSize(repeatScale.Z)
      Else
        repeatScale = New Vector3d(1, 1, 1)
      End If

      result.UvwTransform = Rhino.Geometry.Transform.TextureMapping(If(UVWOffset, Vector3d.Zero), repeatScale, If(UVWRotation, Vector3d.Zero))

      If XYZSize.HasValue Then
        scale = XYZSize.Value
      Else
        scale = New Vector3d(1, 1, 1)
      End If

      ' For primitive types the stored size is turned back by 1 / s * 2, the inverse of From: 0.5
      ' becomes 4, and 0 is raised to 0.001 and becomes 2000. Mesh sizes pass through unchanged.
      If Me.MappingType.GetValueOrDefault() <> TextureMappingType.MeshMappingPrimitive Then
        scale.X = 1 / CheckSize(scale.X) * 2
        scale.Y = 1 / CheckSize(scale.Y) * 2
        scale.Z = 1 / CheckSize(scale.Z) * 2
      End If

      ' xform is on the right of the product, so it acts before the texture transform.
      positionSizeRotation = Rhino.Geometry.Transform.Multiply(Rhino.Geometry.Transform.TextureMapping(If(XYZOffset, Vector3d.Zero), scale, If(XYZRotation, Vector3d.Zero)), xform)
      result.PrimitiveTransform = positionSizeRotation
      Return result
    End Function

    Friend Shared Sub PushReferences(rhinoObject As RhinoObject, mappings As IEnumerable(Of ModelTextureMapping))
      ' Writes mappings onto an object's channels, treating a mapping without a Channel as channel
      ' 1. Channels the object has but no mapping names are cleared first. Each mapping is then
      ' compared with what the object holds on its channel. Mappings with an Id use
      ' DefaultEquivalence, and those without use AlikeEquivalence, where unset values match
      ' anything. Only mappings that differ are rebuilt and set.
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
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Reports the runtime id when one is set.
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub

  End Class
End Namespace
