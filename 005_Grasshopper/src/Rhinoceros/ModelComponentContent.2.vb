' Wraps Rhino document components, such as layers, materials, linetypes, hatch patterns,
' annotation styles, block definitions, texture mappings, objects and lights, as Grasshopper model
' content that also carries user text. One enabler is registered for every ModelComponent when the
' type is first used, and each instance reports it through ContentEnabler. The nested Attributes
' class adds UserText to the base attribute data, to equality, hashing and serialization. Its From
' function picks the concrete attribute factory from the component type. The generic enabler lists
' live, non-reference manifest entries and keeps each component's tracking key in that component's
' user dictionary.
Imports System.Collections.Generic
Imports System.Linq
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Collections

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Represents Rhino model content derived from <see cref="ModelComponent" />.
  ''' </summary>
  <TypeName("Model Content")> <TypeDescription("Rhino model content")>
  Public MustInherit Class ModelComponentContent
    Inherits ModelContent
    Implements IGH_UserTextHolder

    Private Shared ReadOnly SharedContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler

    Shared Sub New()
      ' The enabler is created and registered once, in the shared constructor, so all instances
      ' return the same object from ContentEnabler.
      SharedContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(ModelComponent), New ModelContentEnabler())
    End Sub

#Region "attributes"
    Public Overloads Function ToAttributes() As Attributes
      ' Callers get a clone, so editing the returned attributes cannot change this content's own
      ' attributes.
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Gives the base attributes this class's Attributes type; DirectCast throws if the base holds
    ''' attributes of another type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(attributes, id)
    End Sub

    ''' <summary>
    ''' Gets the user text associated with the current object.
    ''' </summary>
    Public ReadOnly Property UserText As ModelUserText Implements IGH_UserTextHolder.UserText
      Get
        Return Attribs.UserText
      End Get
    End Property

    Private Function IGH_UserTextHolder_SetUserText(newUserText As ModelUserText) As IGH_UserTextHolder Implements IGH_UserTextHolder.SetUserText
      ' When the new text equals the current text, the same instance is returned and no new
      ' content is built.
      If newUserText = UserText Then Return Me
      ' The change is made on a clone, and new content is produced from it by ToModelData, so this
      ' instance is never changed.
      Dim newAttributes = ToAttributes()
      newAttributes.UserText = newUserText
      Return DirectCast(newAttributes.ToModelData(), IGH_UserTextHolder)
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
#End Region

#Region "attributes"
    ''' <summary>
    ''' Defines <see cref="ModelComponent" /> attributes.
    ''' </summary>
    Public MustInherit Shadows Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Each user text pair becomes "  key = value" using literal forms, and every non-blank line
      ''' gets two more spaces. Pair ("a", "b") therefore comes out indented four spaces. Default or
      ''' empty user text gives an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim areas As New List(Of String)
        If Not UserText.IsDefaultOrEmpty Then
          For Each pair In UserText
            areas.Add(String.Format("  {0} = {1}", pair.Key.ToStringLiteral(), pair.Value.ToStringLiteral()))
          Next
        End If

        Return String.Join(Environment.NewLine, areas.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' XOR-ing the UserText hash into the base hash keeps hashing in step with Equivalents,
        ' which also compares UserText with the same comparer.
        Return MyBase.GetHashCode(comparer) Xor comparer.GetHashCode(UserText)
      End Function

      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' TryCast gives Nothing for any other type, and that Nothing is passed on to Equivalents.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        ' The base attributes are compared first, and UserText is checked only when they agree.
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equals(UserText, other.UserText) Then Return False
        Return True
      End Function

      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

#Region "properties"
      ''' <summary>
      ''' Gets or sets associated user text.
      ''' </summary>
      Public Shadows Property UserText As ModelUserText
#End Region

      ''' <summary>
      ''' Returns Nothing for a missing or deleted component, for one with a nonzero reference model
      ''' serial number, and for any type not listed below. Geometry and lights both go through the
      ''' ModelObject factory as RhinoObject.
      ''' </summary>
      Friend Overloads Shared Function From(component As ModelComponent) As ModelContent.Attributes
        If component Is Nothing OrElse
          component.IsDeleted OrElse
          component.ReferenceModelSerialNumber <> 0UL Then Return Nothing
        Select Case component.ComponentType
          Case ModelComponentType.ModelGeometry : Return Model.ModelObject.Attributes.From(DirectCast(component, RhinoObject), Nothing)
          Case ModelComponentType.RenderLight : Return Model.ModelObject.Attributes.From(DirectCast(component, RhinoObject), Nothing)
          Case ModelComponentType.RenderMaterial : Return Render.ModelRenderMaterial.Attributes.From(DirectCast(component, Material), Nothing)
          Case ModelComponentType.LinePattern : Return Drafting.ModelLinetype.Attributes.From(DirectCast(component, Linetype), Nothing)
          Case ModelComponentType.Layer : Return Model.ModelLayer.Attributes.From(DirectCast(component, Layer), Nothing)
          Case ModelComponentType.HatchPattern : Return Drafting.ModelHatchPattern.Attributes.From(DirectCast(component, HatchPattern), Nothing)
          Case ModelComponentType.DimStyle : Return Annotations.ModelAnnotationStyle.Attributes.From(DirectCast(component, DimensionStyle), Nothing)
          Case ModelComponentType.InstanceDefinition : Return Model.ModelInstanceDefinition.Attributes.From(DirectCast(component, InstanceDefinition), Nothing)
          Case ModelComponentType.TextureMapping : Return Render.ModelTextureMapping.Attributes.From(DirectCast(component, Rhino.Render.TextureMapping), Nothing, Nothing, Nothing)
        End Select
        Return Nothing
      End Function

#Region "serialization"
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        ' UserText is written after the base data; ReadData reads it in the same order under the
        ' same chunk name, so the two must change together.
        ModelData.WriteChunk(writer, "UserText", UserText)
        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.ReadChunk(reader, "UserText", UserText)
        Return True
      End Function
#End Region
    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContentEnabler(Of ModelComponentContent, ModelComponent)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.ComponentContent
        End Get
      End Property
    End Class

    Friend MustInherit Shadows Class ModelContentEnabler(Of TModelContent As ModelComponentContent, TContent As ModelComponent)
      Inherits ModelContent.ModelContentEnabler(Of TModelContent, TContent)

      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Yields every manifest entry except deleted and reference components.
      ''' </summary>
      Public Shared Iterator Function Collect(doc As RhinoDoc) As IEnumerable(Of Object)
        For Each component In doc.Manifest
          If component.IsDeleted Then Continue For
          If component.IsReference Then Continue For
          Yield component
        Next
      End Function

      Protected Overrides Function SubId(content As TContent) As Guid
        Return content.Id
      End Function

      Protected Overridable Function UserDictionary(content As TContent) As ArchivableDictionary
        Return content.UserDictionary
      End Function

      ''' <summary>
      ''' A null or empty key removes the tracking entry. Any other key is stored as key, component
      ''' Id and a line feed joined together, so key "K" on component g gives "K" &amp; g &amp;
      ''' vbLf.
      ''' </summary>
      Protected Overrides Sub SubTrackContent(content As TContent, key As String)
        If String.IsNullOrEmpty(key) Then
          UserDictionary(content).Remove(TrackInfo.Key)
        Else
          UserDictionary(content).Set(TrackInfo.Key, String.Format("{0}{1}{2}", key, content.Id, vbLf))
        End If
      End Sub

      Protected Overrides Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
        Return UserDictionary(content).TryGetString(TrackInfo.Key, key)
      End Function

      ''' <summary>
      ''' Deleted and reference components are left untouched for every action.
      ''' </summary>
      Protected Overrides Sub SubAuditTrackInfo(content As TContent, action As TrackingAction)
        If content.IsDeleted OrElse content.IsReference Then Return

        Dim dictionary = Me.UserDictionary(content)

        ' Audit
        If action.HasFlag(TrackingAction.Audit) Then
          Dim trackKey = String.Empty
          ' When an entry under "gh-tracking-key" is found, it is stored again through
          ' SubTrackContent under TrackInfo.Key, and the old entry is then removed.
          If dictionary.TryGetString("gh-tracking-key", TrackInfo.AuditString(trackKey)) Then
            SubTrackContent(content, trackKey)
            dictionary.Remove("gh-tracking-key")
          End If
        End If

        ' Purge
        If action.HasFlag(TrackingAction.Purge) Then
          Dim trackKey = String.Empty
          Dim trackInfoStruct = New TrackInfo
          ' When the stored tracking info parses but names an Id other than this component's, the
          ' Delete flag is added, so the step after this one removes the entry.
          If SubTryGetTrackInfo(content, trackKey) AndAlso
            TrackInfo.TryParse(trackKey, trackInfoStruct) AndAlso
            trackInfoStruct.Id <> content.Id Then action = action Or TrackingAction.Delete
        End If

        ' Delete
        If action.HasFlag(TrackingAction.Delete) Then SubTrackContent(content, Nothing)
      End Sub
    End Class
#End Region

  End Class
End Namespace
