' Wraps Rhino model components such as layers, materials, linetypes and block definitions as
' Grasshopper content, adding user text to the attributes shared by all model content. The nested
' Attributes class carries that user text into equality, hashing, detail text and serialization.
' Its From factory picks the matching subtype's attribute builder from the component type. A
' shared enabler, registered for the ModelComponent type, collects live non-reference components
' from the document manifest and stores a tracking string in each component's user dictionary.
' Audit and purge passes move an older tracking key to the current one and drop tracking strings
' whose recorded id is not the component's own id.
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.DocObjects

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Provides generic access to a Rhino.DocObjects.ModelComponent.
  ''' </summary>
  <Kernel.Types.TypeName("Model Content")>
  <Kernel.Types.TypeDescription("Rhino model content")>
  Public MustInherit Class ModelComponentContent : Inherits ModelContent : Implements IGH_UserTextHolder

    ''' <summary>
    ''' Returns a clone, so callers such as SetUserText can change the copy without touching this
    ''' content's attributes.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Re-types the base Attribs as this class's Attributes; the DirectCast throws if the base
    ''' holds some other attribute type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Registration with ModelContentEnabler.Add runs when this type's shared fields are
    ''' initialized, and ContentEnabler hands the same instance to every content object.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(ModelComponent), New ModelContentEnabler)

    Friend Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Friend Sub New(ByVal attributes As Attributes, ByVal id As Guid)
      MyBase.New(attributes, id)
    End Sub

    Public Shadows ReadOnly Property UserText As ModelUserText Implements IGH_UserTextHolder.UserText
      Get
        Return Attribs.UserText
      End Get
    End Property

    Private Function SetUserText(ByVal newText As ModelUserText) As IGH_UserTextHolder Implements IGH_UserTextHolder.SetUserText
      ' Equal user text returns this same instance instead of building new content.
      If newText = UserText Then
        Return Me
      End If
      ' Works on a cloned attribute set, so the current content is left unchanged and ToModelData
      ' builds the new content from the copy.
      With ToAttributes()
        .UserText = newText
        Return CType(CObj(.ToModelData()), IGH_UserTextHolder)
      End With
    End Function

    Friend Overloads Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Public MustInherit Class Attributes : Inherits ModelContent.Attributes : Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Each user text entry becomes "key = value" with both sides written as string literals,
      ''' then gets two more leading spaces from the join, so entries end up indented by four;
      ''' default or empty user text gives an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)
        If Not UserText.IsDefaultOrEmpty Then
          For Each item In UserText
            lines.Add(String.Format("  {0} = {1}", item.Key.ToStringLiteral, item.Value.ToStringLiteral))
          Next
        End If
        Return String.Join(Environment.NewLine, From x In lines Where Not String.IsNullOrWhiteSpace(x) Select "  " & x)
      End Function

      Protected Overrides Function GetHashCode(ByVal comparer As System.Collections.IEqualityComparer) As Integer
        ' The user text hash is XORed into the base hash so that attributes which differ only in
        ' user text tend to hash apart, matching Equivalents which compares it too.
        Return MyBase.GetHashCode(comparer) Xor
               comparer.GetHashCode(UserText)
      End Function

      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As System.Collections.IEqualityComparer) As Boolean
        ' Converts the non-generic comparer into an equivalence comparer so both Equals paths go
        ' through the same Equivalents check.
        Return Equivalents(TryCast(other, Attributes), Kernel.Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, Kernel.Equivalence.EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Base attributes are compared first, and user text is compared only when they already
      ''' match.
      ''' </summary>
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then
          Return False
        End If
        If Not comparer.Equals(UserText, other.UserText) Then
          Return False
        End If
        Return True
      End Function

      Private Function IEquivatable_Equivalents(ByVal other As Attributes, ByVal comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      Public Property UserText As ModelUserText

      ''' <summary>
      ''' Gives Nothing for a null or deleted component, for one from a referenced model (nonzero
      ''' reference serial number) and for any component type not listed below.
      ''' </summary>
      Friend Shared Overloads Function From(ByVal component As ModelComponent) As ModelContent.Attributes

        If component Is Nothing Then
          Return Nothing
        End If
        If component.IsDeleted Then
          Return Nothing
        End If
        If component.ReferenceModelSerialNumber <> 0 Then
          Return Nothing
        End If

        Select Case component.ComponentType

          Case ModelComponentType.ModelGeometry
            ' Geometry and render lights both become object attributes; casting through Object
            ' leaves the conversion to run time.
            Return ModelObject.Attributes.From(CType(CObj(component), RhinoObject), Nothing)

          Case ModelComponentType.RenderLight
            Return ModelObject.Attributes.From(CType(CObj(component), RhinoObject), Nothing)

          Case ModelComponentType.RenderMaterial
            Return Render.ModelRenderMaterial.Attributes.From(CType(CObj(component), Material), Nothing)

          Case ModelComponentType.LinePattern
            Return Drafting.ModelLinetype.Attributes.From(CType(CObj(component), Linetype), Nothing)

          Case ModelComponentType.Layer
            Return ModelLayer.Attributes.From(CType(CObj(component), Layer), Nothing)

          Case ModelComponentType.HatchPattern
            Return Drafting.ModelHatchPattern.Attributes.From(CType(CObj(component), HatchPattern), Nothing)

          Case ModelComponentType.DimStyle
            Return Annotations.ModelAnnotationStyle.Attributes.From(CType(CObj(component), DimensionStyle), Nothing)

          Case ModelComponentType.SectionStyle
            Return Drafting.ModelSectionStyle.Attributes.From(CType(CObj(component), SectionStyle), Nothing)

          Case ModelComponentType.InstanceDefinition
            Return ModelInstanceDefinition.Attributes.From(CType(CObj(component), InstanceDefinition), Nothing)

          Case ModelComponentType.TextureMapping
            ' The texture mapping builder takes three extra arguments, all passed as Nothing here.
            Return Render.ModelTextureMapping.Attributes.From(CType(CObj(component), Rhino.Render.TextureMapping), Nothing, Nothing, Nothing)

        End Select

        Return Nothing
      End Function
      ''' <summary>
      ''' User text is written after the base data under the chunk name "UserText", the same name
      ''' ReadData looks for.
      ''' </summary>
      Protected Overloads Overrides Function WriteData(ByVal writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then
          Return False
        End If
        ModelData.WriteChunk(writer, "UserText", UserText)
        Return True
      End Function

      Protected Overloads Overrides Function ReadData(ByVal reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then
          Return False
        End If
        ModelData.ReadChunk(reader, "UserText", UserText)
        Return True
      End Function

    End Class

    ''' <summary>
    ''' Concrete enabler for plain model components, reporting them as component content.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler : Inherits ModelContentEnabler(Of ModelComponentContent, ModelComponent)
      Public Sub New()
      End Sub

      Public Overloads Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.ComponentContent
        End Get
      End Property
    End Class

    Friend MustInherit Class ModelContentEnabler(Of TModelContent As ModelComponentContent, TContent As ModelComponent) : Inherits ModelContent.ModelContentEnabler(Of TModelContent, TContent)
      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Enumerates the document manifest and yields each component that is neither deleted nor a
      ''' reference, typed as Object.
      ''' </summary>
      Public Shared Overloads Iterator Function Collect(ByVal doc As RhinoDoc) As IEnumerable(Of Object)
        For Each component As ModelComponent In doc.Manifest
          If component.IsDeleted OrElse component.IsReference Then Continue For
          Yield component
        Next
      End Function

      Protected Overrides Function SubId(ByVal content As TContent) As Guid
        Return content.Id
      End Function

      Protected Overridable Function UserDictionary(ByVal content As TContent) As Rhino.Collections.ArchivableDictionary
        Return content.UserDictionary
      End Function

      ''' <summary>
      ''' A null or empty key removes the tracking entry; otherwise the stored string is the key
      ''' followed by the component id and a line feed, so key "k" gives "k" &amp; id &amp; vbLf.
      ''' </summary>
      Protected Overrides Sub SubTrackContent(ByVal content As TContent, ByVal key As String)
        If String.IsNullOrEmpty(key) Then
          UserDictionary(content).Remove(TrackInfo.Key)
        Else
          UserDictionary(content).Set(TrackInfo.Key, key & content.Id.ToString & vbLf)
        End If
      End Sub

      Protected Overrides Function SubTryGetTrackInfo(ByVal content As TContent, <Out> ByRef key As String) As Boolean
        Return UserDictionary(content).TryGetString(TrackInfo.Key, key)
      End Function

      ''' <summary>
      ''' Deleted and reference components are never audited. Steps run in order so that a Delete
      ''' flag added by the purge step is still acted on at the end.
      ''' </summary>
      Protected Overrides Sub SubAuditTrackInfo(ByVal content As TContent, ByVal action As ModelContentEnabler.TrackingAction)
        If content.IsDeleted OrElse content.IsReference Then Return

        Dim dict = UserDictionary(content)

        'UPDATE REV 1: Remove old tracking key.
        If action.HasFlag(ModelContentEnabler.TrackingAction.Audit) Then

          Dim value = String.Empty
          ' When the older "gh-tracking-key" entry is present, its value is stored again under
          ' TrackInfo.Key through SubTrackContent and the old entry is removed.
          If dict.TryGetString("gh-tracking-key", TrackInfo.AuditString(value)) Then
            SubTrackContent(content, value)
            dict.Remove("gh-tracking-key")
          End If

        End If

        If action.HasFlag(ModelContentEnabler.TrackingAction.Purge) Then

          'UPDATE REV 2: Find errant duplicated components
          '              Rhino keeps duplicating groups of Grasshopper
          '              components with the same tracking key. This
          '              is probably a Rhino bug with the way render
          '              materials (frdm_sworks.cpp) are de-serialized.
          '              Until it's fixed, this fix is in place.
          Dim infoString = String.Empty
          Dim info As TrackInfo = Nothing
          ' A tracking string that parses but records another id belongs to a different component,
          ' for example a copy that carried the dictionary along, so the Delete flag is added and
          ' the entry is removed below.
          If SubTryGetTrackInfo(content, infoString) AndAlso
             TrackInfo.TryParse(infoString, info) Then

            If info.Id <> content.Id Then
              action = action Or ModelContentEnabler.TrackingAction.Delete
            End If

          End If

        End If

        ' Passing Nothing as the key makes SubTrackContent remove the tracking entry.
        If action.HasFlag(ModelContentEnabler.TrackingAction.Delete) Then
          SubTrackContent(content, Nothing)
        End If

      End Sub

    End Class

  End Class

End Namespace
