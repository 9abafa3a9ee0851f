' Wraps a texture mapping as Grasshopper model component content. The nested Attributes keep the
' mapping's type, channel, projection, texture space, transform, geometry and vector settings in a
' Properties store, and the outer class reads most of them directly from Properties.Items.
' Instances are built from an Attributes object, a string path or a RhinoCommon TextureMapping.
' The mapping path fills in type, projection, space, channel and transform, and sets the transform
' to identity whenever no document is given. The shared Update walks an object's material channel
' list and builds one mapping per channel.
#Region "Imports"
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
#End Region

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Model Texture Mapping")>
  <TypeDescription("Rhino model texture mapping")>
  Partial Public NotInheritable Class ModelTextureMapping
    Inherits ModelComponentContent
    Implements IGH_PreviewData

#Region " Create, ToString "
    ''' <summary>
    ''' Returns whatever Attribs.Duplicate yields, narrowed to the mapping Attributes type.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Duplicate, Attributes)
    End Function
    ''' <summary>
    ''' Retypes the base attribute storage. The getter narrows MyBase.Attribs and the setter writes
    ''' straight to it, so both views share one value.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' Each call builds a new, unset Attributes of the nested mapping type.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        Return New Attributes()
      End Get
    End Property
    ''' <summary>
    ''' The text comes entirely from the attributes' own ToString.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
      Return Attribs.ToString()
    End Function
    ''' <summary>
    ''' Reads the stored value from Properties.Items rather than through Attribs, then casts it to a
    ''' nullable enum; an unset entry stays Nothing.
    ''' </summary>
    Public ReadOnly Property MappingType As Nullable(Of Rhino.Render.TextureMappingType)
      Get
        Return CType(Properties.Items.MappingType.Value, Nullable(Of Rhino.Render.TextureMappingType))
      End Get
    End Property
    Public ReadOnly Property Channel As Nullable(Of Integer)
      Get
        Return Properties.Items.Channel.Value
      End Get
    End Property
    Public ReadOnly Property Capped As Nullable(Of Boolean)
      Get
        Return Properties.Items.Capped.Value
      End Get
    End Property
    Public ReadOnly Property Projection As Nullable(Of Rhino.Render.Projection)
      Get
        Return CType(Properties.Items.Projection.Value, Nullable(Of Rhino.Render.Projection))
      End Get
    End Property
    Public ReadOnly Property TextureSpace As Nullable(Of Rhino.Render.TextureSpace)
      Get
        Return CType(Properties.Items.TextureSpace.Value, Nullable(Of Rhino.Render.TextureSpace))
      End Get
    End Property
    Public ReadOnly Property LocalTransform As Nullable(Of Rhino.Geometry.Transform)
      Get
        Return Properties.Items.LocalTransform.Value
      End Get
    End Property
    Public ReadOnly Property Position As Nullable(Of Rhino.Geometry.Vector3d)
      Get
        Return Properties.Items.Position.Value
      End Get
    End Property
    Public ReadOnly Property Rotation As Nullable(Of Rhino.Geometry.Vector3d)
      Get
        Return Properties.Items.Rotation.Value
      End Get
    End Property
    Public ReadOnly Property Size As Nullable(Of Rhino.Geometry.Vector3d)
      Get
        Return Properties.Items.Size.Value
      End Get
    End Property
    Public ReadOnly Property Offset As Nullable(Of Rhino.Geometry.Vector3d)
      Get
        Return Properties.Items.Offset.Value
      End Get
    End Property
    Public ReadOnly Property Repeat As Nullable(Of Rhino.Geometry.Vector3d)
      Get
        Return Properties.Items.Repeat.Value
      End Get
    End Property
    Public ReadOnly Property UVWRotation As Nullable(Of Rhino.Geometry.Vector3d)
      Get
        Return Properties.Items.UVWRotation.Value
      End Get
    End Property
    ''' <summary>
    ''' Returned as Object here, while the Attributes property of the same name casts it to
    ''' GeometryBase.
    ''' </summary>
    Public ReadOnly Property Geometry As Object
      Get
        Return Properties.Items.Geometry.Value
      End Get
    End Property

    ''' <summary>
    ''' None, SurfaceMapping, Default and Unset each have their own shared slot, and all four are
    ''' read through GH_Upgrade.RenderMisc.ReturnExisting.
    ''' </summary>
    Private Shared g_none As ModelTextureMapping
    Friend Shared ReadOnly Property None() As ModelTextureMapping
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_none, True)
      End Get
    End Property
    Private Shared g_surface As ModelTextureMapping
    Friend Shared ReadOnly Property SurfaceMapping() As ModelTextureMapping
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_surface, True)
      End Get
    End Property
    Private Shared g_default As ModelTextureMapping
    Friend Shared ReadOnly Property [Default]() As ModelTextureMapping
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_default, True)
      End Get
    End Property
    Private Shared g_unset As ModelTextureMapping
    Public Shared ReadOnly Property Unset() As ModelTextureMapping
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_unset, True)
      End Get
    End Property

    ''' <summary>
    ''' Forwards RhinoCommon's TextureMapping.OcsMappingChannel value.
    ''' </summary>
    Friend Shared ReadOnly Property OCSMappingChannelID As Integer
      Get
        Return Rhino.Render.TextureMapping.OcsMappingChannel
      End Get
    End Property

    ''' <summary>
    ''' Lets any mapping Attributes convert implicitly; the string and TextureMapping conversions
    ''' below both end here.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As ModelTextureMapping
      Return New ModelTextureMapping(attributes)
    End Operator
    ''' <summary>
    ''' A string first becomes Attributes through that type's own string operator and then widens to
    ''' ModelTextureMapping.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal path As String) As ModelTextureMapping
      Return CType(CType(path, Attributes), ModelTextureMapping)
    End Operator

    ''' <summary>
    ''' Passes no document, so the resulting LocalTransform is always the identity transform.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal textureMapping As Rhino.Render.TextureMapping) As ModelTextureMapping
      Return From(textureMapping, Nothing)
    End Operator
    ''' <summary>
    ''' A null mapping gives Nothing. The channel comes from ChannelIndex, and UVWTransform is read
    ''' only when a document is given. Example: From(m, Nothing) gives Channel = m.ChannelIndex and
    ''' LocalTransform = Identity.
    ''' </summary>
    Friend Shared Function [From](ByVal textureMapping As Rhino.Render.TextureMapping, ByVal document As Rhino.RhinoDoc) As ModelTextureMapping
      If (textureMapping IsNot Nothing) Then
        Dim result As Attributes = Attributes.From(textureMapping, New Nullable(Of Integer)(textureMapping.ChannelIndex), New Nullable(Of Rhino.Geometry.Transform)(If((document IsNot Nothing), textureMapping.UVWTransform, Rhino.Geometry.Transform.Identity)), document)
        Return CType(result, ModelTextureMapping)
      End If
      Return Nothing
    End Function
    Friend Sub Update(ByVal textureMapping As Rhino.Render.TextureMapping, ByVal channel As Integer, ByVal xform As Rhino.Geometry.Transform)
    End Sub
    Friend Shared Function Update(ByVal rhinoObject As Rhino.DocObjects.RhinoObject) As ModelTextureMapping()
      ' rhinoObject must not be Nothing, because its Attributes are read at once.
      Dim channels As IList(Of Integer) = rhinoObject.Attributes.MaterialChannelList
      If (channels Is Nothing) Then Return Nothing
      Dim channelsCount As Integer = channels.Count
      ' An empty channel list gives Nothing rather than an empty array.
      If (0 >= channelsCount) Then Return Nothing
      ' A VB array bound is the highest index, so channelsCount - 1 makes exactly channelsCount
      ' slots.
      Dim mappings As ModelTextureMapping() = New ModelTextureMapping(channelsCount - 1) {}

      For i As Integer = 0 To channelsCount - 1
        ' mappings(i) lines up with channels(i), and a channel without a mapping leaves Nothing in
        ' its slot. Example: channels {1, 3} with a mapping only on 3 give {Nothing, mapping}. The
        ' widening conversion passes no document, so each LocalTransform is Identity.
        Dim textureMapping As Rhino.Render.TextureMapping = rhinoObject.Attributes.GetTextureMapping(channels(i), rhinoObject)
        If (textureMapping IsNot Nothing) Then mappings(i) = CType(textureMapping, ModelTextureMapping)
      Next

      Return mappings
    End Function
    ''' <summary>
    ''' Delegates to ModelData.Cast with this type as the target.
    ''' </summary>
    Public Shared Shadows Function Cast(ByVal source As Object) As ModelTextureMapping
      Return ModelData.Cast(Of ModelTextureMapping)(source)
    End Function
#End Region

    ''' <summary>
    ''' Adds nothing to the reference set.
    ''' </summary>
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
    End Sub

#Region " IGH_PreviewData "
    ''' <summary>
    ''' Together with the empty draw methods, the empty box gives a mapping no preview geometry.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    End Sub
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
#End Region

#Region "Attributes"
    Partial Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

#Region " Create, Cast, ToString "
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Builds a display label. Automatic and Box get custom labels, and every other value falls
      ''' back to its enum name.
      ''' </summary>
      Friend Function FormatMappingType(ByVal mapping As Rhino.Render.TextureMappingType) As String
        Select Case (mapping)
          ' The 'None' is not an explicit texture mapping option available from the render texture mapping pages/drop down.
          Case Rhino.Render.TextureMappingType.Automatic
            Return "Auto"
          Case Rhino.Render.TextureMappingType.Box

            ' In the render texture mapping settings page the Box mapping is labeled as 'Cubic'.
            Return "Boxed"
          Case Else

            Return mapping.ToString()
        End Select
      End Function

      Public Property MappingType As Nullable(Of Rhino.Render.TextureMappingType)
        Get
          Return CType(Properties.Items.MappingType.Value, Nullable(Of Rhino.Render.TextureMappingType))
        End Get
        Set(ByVal value As Nullable(Of Rhino.Render.TextureMappingType))
          Properties.Items.MappingType.Value = value
        End Set
      End Property

      Public Property Channel As Nullable(Of Integer)
        Get
          Return Properties.Items.Channel.Value
        End Get
        Set(ByVal value As Nullable(Of Integer))
          Properties.Items.Channel.Value = value
        End Set
      End Property

      Public Property Projection As Nullable(Of Rhino.Render.Projection)
        Get
          Return CType(Properties.Items.Projection.Value, Nullable(Of Rhino.Render.Projection))
        End Get
        Set(ByVal value As Nullable(Of Rhino.Render.Projection))
          Properties.Items.Projection.Value = value
        End Set
      End Property

      Public Property TextureSpace As Nullable(Of Rhino.Render.TextureSpace)
        Get
          Return CType(Properties.Items.TextureSpace.Value, Nullable(Of Rhino.Render.TextureSpace))
        End Get
        Set(ByVal value As Nullable(Of Rhino.Render.TextureSpace))
          Properties.Items.TextureSpace.Value = value
        End Set
      End Property

      Public Property LocalTransform As Nullable(Of Rhino.Geometry.Transform)
        Get
          Return Properties.Items.LocalTransform.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Transform))
          Properties.Items.LocalTransform.Value = value
        End Set
      End Property

      ''' <summary>
      ''' The getter casts the stored object to GeometryBase, and the setter stores the geometry as
      ''' given.
      ''' </summary>
      Public Property Geometry As Rhino.Geometry.GeometryBase
        Get
          Return CType(Properties.Items.Geometry.Value, Rhino.Geometry.GeometryBase)
        End Get
        Set(ByVal value As Rhino.Geometry.GeometryBase)
          Properties.Items.Geometry.Value = value
        End Set
      End Property
      Public Property Capped As Nullable(Of Boolean)
        Get
          Return Properties.Items.Capped.Value
        End Get
        Set(ByVal value As Nullable(Of Boolean))
          Properties.Items.Capped.Value = value
        End Set
      End Property

      Public Property Position As Nullable(Of Rhino.Geometry.Vector3d)
        Get
          Return Properties.Items.Position.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Vector3d))
          Properties.Items.Position.Value = value
        End Set
      End Property
      Public Property Rotation As Nullable(Of Rhino.Geometry.Vector3d)
        Get
          Return Properties.Items.Rotation.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Vector3d))
          Properties.Items.Rotation.Value = value
        End Set
      End Property
      Public Property Size As Nullable(Of Rhino.Geometry.Vector3d)
        Get
          Return Properties.Items.Size.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Vector3d))
          Properties.Items.Size.Value = value
        End Set
      End Property
      Public Property Offset As Nullable(Of Rhino.Geometry.Vector3d)
        Get
          Return Properties.Items.Offset.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Vector3d))
          Properties.Items.Offset.Value = value
        End Set
      End Property
      Public Property Repeat As Nullable(Of Rhino.Geometry.Vector3d)
        Get
          Return Properties.Items.Repeat.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Vector3d))
          Properties.Items.Repeat.Value = value
        End Set
      End Property
      Public Property UVWRotation As Nullable(Of Rhino.Geometry.Vector3d)
        Get
          Return Properties.Items.UVWRotation.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Vector3d))
          Properties.Items.UVWRotation.Value = value
        End Set
      End Property

      ''' <summary>
      ''' An object that is not an Attributes arrives as Nothing through TryCast, and so compares
      ''' unequal.
      ''' </summary>
      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
        Return Equals(TryCast(other, Attributes), comparer)
      End Function
      Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        ' Equality without a comparer forwards Nothing as the comparer argument.
        Return Equals(other, Nothing)
      End Function
      ''' <summary>
      ''' The same reference is equal at once. Otherwise other must be non-null and pass the base
      ''' check, and Properties.Compare must return 0.
      ''' </summary>
      Private Overloads Function Equals(ByVal other As Attributes, ByVal comparer As IEqualityComparer) As Boolean
        If (Not Object.ReferenceEquals(Me, other)) Then
          If (CObj(other) Is Nothing) Then Return False
          If (Not MyBase.Equals(other, comparer)) Then Return False
          Dim result As Boolean
          Dim value As Integer = Properties.Compare(Me, other, comparer, result)
          If (0 <> value) Then Return False
        End If
        Return True
      End Function
      ''' <summary>
      ''' Follows the same steps as Equals but with an equivalence comparer.
      ''' </summary>
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        If (Not Object.ReferenceEquals(Me, other)) Then
          If (CObj(other) Is Nothing) Then Return False
          If (Not MyBase.Equivalents(other, comparer)) Then Return False
          Dim result As Boolean
          Dim value As Integer = Properties.Compare(Me, other, comparer, result)
          If (0 <> value) Then Return False
        End If
        Return True
      End Function

      ''' <summary>
      ''' Hands the string to the Attributes constructor that takes a path.
      ''' </summary>
      Public Overloads Shared Widening Operator CType(ByVal path As String) As Attributes
        Return New Attributes(path)
      End Operator

      ''' <summary>
      ''' The result carries the mapping type, projection and texture space read from the mapping,
      ''' together with the given channel and transform.
      ''' </summary>
      Friend Shared Function [From](ByVal textureMapping As Rhino.Render.TextureMapping, ByVal Optional channel As Integer? = Nothing, ByVal Optional xform As Rhino.Geometry.Transform? = Nothing, ByVal Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        ' Channel and xform are stored as passed, so Nothing leaves them unset. Projection comes
        ' from GetProjection, and texture space comes from GetTextureSpaceType.
        Dim result As Attributes = New Attributes()
        Dim mappingProjection As Rhino.Render.Projection = GetProjection(textureMapping)
        Dim space As Rhino.Render.TextureSpace = GetTextureSpaceType(textureMapping)
        result.Projection = CType(mappingProjection, Rhino.Render.Projection)
        result.TextureSpace = CType(space, Rhino.Render.TextureSpace)
        result.MappingType = textureMapping.MappingType
        result.Channel = channel
        result.LocalTransform = xform
        Return result
      End Function

      Friend Sub SetRotation(ByVal r As Double, ByVal index As Short)
      End Sub
      Friend Sub SetUVWRotation(ByVal r As Double, ByVal index As Short)
      End Sub
#End Region

      ''' <summary>
      ''' Serialization is written entirely through the Properties store.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IWriter) As Boolean
        Return Properties.Write(writer)
      End Function
      Protected Overrides Function ReadData(ByVal reader As GH_IReader) As Boolean
        ' Returns False as soon as Properties.Read fails, and True otherwise.
        If (Not Properties.Read(reader)) Then Return False
        Return True
      End Function
    End Class
#End Region
  End Class
End Namespace
