' Wraps a Rhino model element as Grasshopper data whose attributes hold an optional id, a path
' (parent plus name), notes and tags. An element either holds its attributes directly or carries a
' Reference to an actual element. LoadReferencedData lets the content enabler copy the referenced
' attributes from ModelManifest and mark them loaded, and UnloadReferencedData puts defaults back.
' A referenced element serializes as a single reference id, while a standalone one writes its full
' attributes through the nested Attributes class. Attributes.FromId resolves a guid against the
' document's manifest, render materials, views and display modes in turn. Notes and tags can also
' be mirrored into a nested user dictionary.
Option Infer On

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros


  '''<summary>Provides a base Rhino model element class. This class is abstract and cannot be instantiated.</summary>
  <DebuggerDisplay("{DisplayName}")>
  <TypeName("Model Content")>
  <TypeDescription("A Rhino model element")>
  Partial Public MustInherit Class GH_ModelContent : Inherits GH_ModelData : Implements Params.IGH_ModelContentData, Kernel.Types.IGH_InternaliseAwareData, IGH_ModelContent


    '''<summary>Provides access to the original attributes of this model element.</summary>
    Public Overloads Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
    ''' <inheritdoc cref="GH_ModelData.Attribs"/>
    Protected Overloads Property Attribs() As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property


    '''<summary>Provides a tooltip description of this model element.</summary>
    Public Overrides Function TooltipString() As String
      ' Builds the type name, followed by " : path" only when the path is set.
      Dim result As String
      result = Me.TypeName
      If (Not Me.Path.IsDefaultOrEmpty) Then
        result &= $" : {Me.Path}"
      End If
      Return result
    End Function
    ''' <inheritdoc/>
    Public Overrides Function ToString() As String
      ' Adds the path if set, else a non-blank name, then the first eight characters of the id in
      ' "D" format. Example: a path Walls and an id starting 1a2b3c4d give "<type> : Walls :
      ' {1a2b3c4d…}".
      Dim description As String
      description = Me.TypeName
      If (Not Me.Path.IsDefaultOrEmpty) Then
        description &= $" : {Me.Path}"
      ElseIf (Not String.IsNullOrWhiteSpace(CStr(Me.Name))) Then
        description &= $" : {Me.Name}"
      End If
      If (Me.Id IsNot Nothing) Then
        If (Me.Id.Value <> Nothing) Then
          description &= $" : {{{ (Me.Id.Value.ToString("D").Substring(0, 8))}…}}"
        End If
      End If
      Return description
    End Function

    ''' <summary>
    ''' An element with a default or empty path is never valid, whatever the base reports.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return MyBase.IsValid AndAlso Not Me.Attribs.Path.IsDefaultOrEmpty
      End Get
    End Property
    ''' <summary>
    ''' Gives the base reason first and only falls back to the path message when the base has none.
    ''' </summary>
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim reason As String = MyBase.IsValidWhyNot
        If (Not String.IsNullOrWhiteSpace(reason)) Then Return reason

        If (Me.Attribs.Path.IsDefaultOrEmpty) Then
          Return $"'{Me.Path}' is not a valid {Me.TypeName.ToLowerInvariant()} name."
        End If

        Return Nothing
      End Get
    End Property


    '''<summary>Identifies the actual Rhino model element this element refers to.</summary>
    Friend Property Reference As ModelContentId
    '''<summary>Returns whether this element provides a reference to an actual Rhino model element.</summary>
    Protected ReadOnly Property IsReferencedData As Boolean
      Get
        ' Any Reference that is not Nothing counts as referenced, even before its attributes have
        ' been loaded.
        Return (Me.Reference <> Nothing)
      End Get
    End Property
    '''<summary>Returns whether this original attributes of this reference element are synced with those of the actual Rhino element.</summary>
    Protected Property IsReferencedDataLoaded As Boolean
    '''<summary>Uses a containing <see cref="ModelContentEnabler(Of TModelContent)"/> to either resolve this element to an actual Rhino element, or to register itself thereas.</summary>
    Protected Overridable Function LoadReferencedData() As Boolean Implements IGH_ReferencedData.LoadReferencedData
      ' The enabler's SubPullContent is the step that copies attributes from the manifest and sets
      ' IsReferencedDataLoaded.
      Return Me.ContentEnabler.PullContent(Me)
    End Function
    '''<summary>Resets modifiable attributes to their defaults if this element is resolved to an actual Rhino element.</summary>
    Protected Overridable Sub UnloadReferencedData() Implements IGH_ReferencedData.UnloadReferencedData
      ' Only a referenced element that has been loaded is reset. Clearing the flag makes the next
      ' LoadReferencedData pull the attributes again.
      If (Me.IsReferencedData And Me.IsReferencedDataLoaded) Then
        Me.Attribs = DirectCast(Me.DefaultAttributes, Attributes)
        Me.IsReferencedDataLoaded = False
      End If
    End Sub
    '''<summary>Returns the model element with the specified id in the specified document.</summary>
    Public Shared Function FromId(document As RhinoDoc, guid As Guid) As GH_ModelContent
      ' Returns Nothing for a missing document or when the manifest has no element with that guid.
      If (document Is Nothing) Then Return Nothing

      Dim content As GH_ModelContent = Nothing
      ModelManifest.TryGetReference(document, guid, content)
      Return content
    End Function


#Region "CMS"
    ''' <inheritdoc cref="ModelContentId.ContentId"/>
    Public ReadOnly Property Id As Guid?
      Get
        Return Attribs.Id
      End Get
    End Property

    ''' <inheritdoc cref="GH_ModelContent.Attributes.Path"/>
    Public ReadOnly Property Path As ModelContentName
      Get
        Return Attribs.Path
      End Get
    End Property
    ''' <inheritdoc cref="GH_ModelContent.Attributes.Parent"/>
    Public ReadOnly Property Parent As ModelContentName
      Get
        Return Attribs.Parent
      End Get
    End Property
    ''' <inheritdoc cref="GH_ModelContent.Attributes.Name"/>
    Public Overridable ReadOnly Property Name As ModelContentName
      Get
        Return Attribs.Name
      End Get
    End Property


    ''' <inheritdoc cref="GH_ModelContent.Attributes.Notes"/>
    Public ReadOnly Property Notes As String
      Get
        Return Attribs.Notes
      End Get
    End Property

    ''' <inheritdoc cref="GH_ModelContent.Attributes.Tags"/>
    Public ReadOnly Property Tags As ModelTags
      Get
        Return Attribs.Tags
      End Get
    End Property
#End Region


    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Friend Sub New(attributes As Attributes, id As ModelContentId)
      MyBase.New(attributes)

      Me.Reference = id
    End Sub


#Region "Operators"
    '''<inheritdoc/>
    Public Overrides Function GetHashCode() As Integer
      ' A referenced element hashes by its Reference alone, which fits Equals comparing Reference
      ' for such elements.
      If (Me.Reference <> Nothing) Then
        Return Me.Reference.GetHashCode()
      Else
        Return MyBase.GetHashCode()
      End If
    End Function
    '''<summary>Determines whether the specified object is equal to the current object.</summary>
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      Return Me.Equals(TryCast(other, GH_ModelContent))
    End Function
    '''<summary>Implements the equality operator.</summary>
    Public Overloads Function Equals(ByVal other As GH_ModelContent) As Boolean
      ' A referenced element equals another only when both have the same runtime type and the same
      ' Reference. Otherwise the base comparison decides.
      If (other Is Nothing) Then
        Return False
      ElseIf (Me.Reference <> Nothing) Then
        Return (Me.GetType() = other.GetType() AndAlso Me.Reference = other.Reference)
      Else
        Return MyBase.Equals(other)
      End If
    End Function


    ''' <summary>
    ''' Any target that can hold a GH_Guid gets the element id. Without an id the target becomes
    ''' Nothing, yet True is still returned.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Guid)) Then
        If (Me.Id IsNot Nothing) Then
          target = DirectCast(CObj(New Kernel.Types.GH_Guid(Me.Id.Value)), T)
        Else
          target = Nothing
        End If

        Return True
      Else
        Return MyBase.CastTo(target)
      End If
    End Function

    ''' <summary>
    ''' Tries three routes in order: the base cast, a GH_Guid looked up in the active document, and
    ''' a GH_String used as the path of a fresh A. If converting that string throws, the result is
    ''' Nothing.
    ''' </summary>
    Protected Friend Overloads Shared Function PreferredCast(Of A As {New, Attributes}, T As GH_ModelContent)(source As Object) As T
      Dim model As T = GH_ModelData.PreferredCast(Of A, T)(source)
      If (model IsNot Nothing) Then Return model

      Dim sourceType As Type = source.GetType()
      If (GetType(Kernel.Types.GH_Guid).IsAssignableFrom(sourceType)) Then
        Return TryCast(FromId(Instances.ActiveRhinoDoc, DirectCast(source, Kernel.Types.GH_Guid).Value), T)
      End If

      If (GetType(Kernel.Types.GH_String).IsAssignableFrom(sourceType)) Then
        Try
          Dim contentAttributes As New A
          contentAttributes.Path = CType(DirectCast(source, Kernel.Types.GH_String).Value, ModelContentName)
          Return DirectCast(CObj(contentAttributes.ToModelData), T)
        Catch
          Return Nothing
        End Try
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the generic overload, this one has no string route; only the base cast and a guid
    ''' lookup can give a result.
    ''' </summary>
    Public Overloads Shared Function PreferredCast(source As Object) As GH_ModelContent
      Dim model As GH_ModelContent = GH_ModelData.PreferredCast(Of Attributes, GH_ModelContent)(source)
      If (model IsNot Nothing) Then Return model

      Dim sourceType As Type = source?.GetType()
      If (GetType(Kernel.Types.GH_Guid).IsAssignableFrom(sourceType)) Then
        Return FromId(Instances.ActiveRhinoDoc, DirectCast(source, Kernel.Types.GH_Guid).Value)
      End If

      Return Nothing
    End Function
#End Region

#Region "IO"
    Protected Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' A reference with container 0 and a set content id is written as only "ReferenceID". Any
      ' other element writes its full attributes.
      If (Me.Reference.ContainerId = 0) AndAlso (Me.Reference.ContentId <> Nothing) Then
        writer.SetGuid("ReferenceID", Me.Reference.ContentId)
        Return True
      Else
        Return MyBase.Write(writer)
      End If
    End Function

    Protected Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim referenceId As Guid = Nothing
      ' When "ReferenceID" is present, only the reference is restored, with container 0. Its
      ' attributes arrive later through LoadReferencedData.
      If (reader.TryGetGuid("ReferenceID", referenceId)) Then
        Me.Reference = New ModelContentId(0, referenceId)
        Return True
      Else
        Return MyBase.Read(reader)
      End If
    End Function
#End Region

#Region "Internalisation"
    ''' <summary>
    ''' Detaches a referenced element from its Rhino element while keeping its current attributes.
    ''' It then serializes in full instead of as a reference id.
    ''' </summary>
    Protected Function InternaliseData() As Boolean Implements Kernel.Types.IGH_InternaliseAwareData.InternaliseData
      If (Me.Reference <> Nothing) Then
        ' The attributes are held first and reassigned once Reference is Nothing, so the element
        ' keeps the values it showed while referenced.
        Dim originalAttributes As Attributes = Me.Attribs

        Me.Reference = Nothing
        Me.Attribs = originalAttributes
      End If

      Return True
    End Function
#End Region


    Public ReadOnly Property ContentId As String Implements Params.IGH_ModelContentData.ContentId
      Get
        Dim contentGuid = Me.Attribs.Id
        ' Gives Nothing when there is no id, so callers can tell that case apart from a guid
        ' string.
        If contentGuid Is Nothing Then Return Nothing

        Return contentGuid.ToString()
      End Get
    End Property


#Region "Dictionary extensions"
    ''' <summary>
    ''' Compares only the "notes" and "tags" strings kept in the nested dictionary under
    ''' UserDictionaryKey. A missing dictionary or key reads as Nothing. Because VB string
    ''' comparison treats Nothing as "", a missing note and an empty note count as equal.
    ''' </summary>
    Friend Shared Function ExtendedAttributesEquals(left As ArchivableDictionary, right As ArchivableDictionary) As Boolean
      Dim leftAttributes As ArchivableDictionary = Nothing
      left.TryGetDictionary(UserDictionaryKey, leftAttributes)
      Dim rightAttributes As ArchivableDictionary = Nothing
      right.TryGetDictionary(UserDictionaryKey, rightAttributes)

      Dim leftNotes As String = If(leftAttributes?.ContainsKey("notes"), TryCast(leftAttributes("notes"), String), Nothing)
      Dim rightNotes As String = If(rightAttributes?.ContainsKey("notes"), TryCast(rightAttributes("notes"), String), Nothing)
      If leftNotes <> rightNotes Then Return False

      Dim leftTags As String = If(leftAttributes?.ContainsKey("tags"), TryCast(leftAttributes("tags"), String), Nothing)
      Dim rightTags As String = If(rightAttributes?.ContainsKey("tags"), TryCast(rightAttributes?("tags"), String), Nothing)
      If leftTags <> rightTags Then Return False

      Return True
    End Function

    ''' <summary>
    ''' When the nested dictionary is absent, the attributes are left as they were. When it is
    ''' present, a missing key sets that field to Nothing.
    ''' </summary>
    Friend Shared Sub ExtractExtendedAttributesFrom(userDictionary As ArchivableDictionary, attributes As Attributes)
      Dim customAttributes As ArchivableDictionary = Nothing
      If (userDictionary.TryGetDictionary(UserDictionaryKey, customAttributes)) Then
        attributes.Notes = If(customAttributes.ContainsKey("notes"), TryCast(customAttributes("notes"), String), Nothing)
        attributes.Tags = CType(If(customAttributes.ContainsKey("tags"), TryCast(customAttributes("tags"), String), Nothing), ModelTags)
      End If
    End Sub
    ''' <summary>
    ''' Creates the nested dictionary only when there are notes or non-default tags to store. Line
    ''' breaks in tags are stored as ";". The entry is removed and then set again, so it disappears
    ''' when nothing was gathered.
    ''' </summary>
    Friend Shared Sub ApplyExtendedAttributesTo(userDictionary As ArchivableDictionary, attributes As GH_ModelContent)
      Dim customAttributes As ArchivableDictionary = Nothing
      userDictionary.TryGetDictionary(UserDictionaryKey, customAttributes)

      If (attributes.Notes IsNot Nothing) Then
        customAttributes = If(customAttributes, New ArchivableDictionary())
        customAttributes.Set("notes", attributes.Notes)
      End If

      If (Not attributes.Tags.IsDefault) Then
        customAttributes = If(customAttributes, New ArchivableDictionary())
        customAttributes.Set("tags", CStr(attributes.Tags).Replace(Environment.NewLine, ";"))
      End If

      userDictionary.Remove(UserDictionaryKey)
      If (customAttributes IsNot Nothing) Then
        userDictionary.Set(UserDictionaryKey, customAttributes)
      End If
    End Sub
#End Region


    '''<summary>Serves as a base Rhino model content attributes class. This class is abstract and cannot be instantiated.</summary>
    Public MustInherit Class Attributes : Inherits GH_ModelData.Attributes
      Implements Equivalence.IEquivatable(Of GH_ModelContent.Attributes)

      '''<summary>Initializes a new instance of the <see cref="GH_ModelContent.Attributes"/> class.</summary>
      Protected Sub New()
      End Sub


#Region "CMS"
      ''' <inheritdoc cref="_Id"/>
      Public Property Id As Guid?


      ''' <inheritdoc cref="_Path"/>
      Public Property Path As ModelContentName
      ''' <inheritdoc cref="_Path"/>
      Public Property Parent As ModelContentName
        Get
          ' The parent is derived from Path rather than stored, so Parent, Name and Path always
          ' stay consistent.
          Return Me.Path.Parent
        End Get
        Set(value As ModelContentName)
          ' Keeps the current stem and replaces everything above it. For a path with parent P and
          ' stem S, setting Parent to Q gives Q / S.
          Me.Path = (value / Me.Path.Stem)
        End Set
      End Property
      ''' <inheritdoc cref="_Path"/>
      Public Property Name As ModelContentName
        Get
          Return Me.Path.Stem
        End Get
        Set(value As ModelContentName)
          ' Keeps the current parent and replaces the stem. For a path P / S, setting Name to N
          ' gives P / N.
          Me.Path = (Me.Path.Parent / value)
        End Set
      End Property


      ''' <inheritdoc cref="_Notes"/>
      Public Property Notes As String

      ''' <inheritdoc cref="_Tags"/>
      Public Property Tags As ModelTags
#End Region


      '''<inheritdoc/>
      Public Overrides Function ToString() As String
        If (Not Me.Path.IsDefaultOrEmpty) Then
          Return CStr(Me.Path)
        Else
          ' Without a path the id is shown in "B" format (braces). With neither a path nor an id,
          ' the result is an empty string.
          Return If(Me.Id?.ToString("B"), String.Empty)
        End If
      End Function


      ''' <summary>
      ''' Sources are tried in a fixed order: manifest components, render materials, views (only
      ''' standard and page main viewports), then display modes. The first match wins, and its Id is
      ''' then set to the guid that was asked for.
      ''' </summary>
      Friend Shared Function FromId(document As RhinoDoc, id As Guid) As Attributes
        Dim found As Attributes = From(document.Manifest.FindId(id))
        If found Is Nothing Then found = Render.GH_ModelRenderMaterial.Attributes.From(document.RenderMaterials.Find(id), Nothing)
        If found Is Nothing Then
          Dim view As RhinoView = document.Views.Find(id)
          If view IsNot Nothing Then
            Select Case view.MainViewport.ViewportType
              Case ViewportType.StandardModelingViewport
                found = Display.GH_ModelStandardViewport.Attributes.From(view.MainViewport, Nothing)
              Case ViewportType.PageViewMainViewport
                found = Display.GH_ModelPageViewport.Attributes.From(view.MainViewport, Nothing)
            End Select
          End If
        End If
        If found Is Nothing Then found = Display.GH_ModelDisplayMode.Attributes.From(DisplayModeDescription.GetDisplayMode(id))
        If found Is Nothing Then Return Nothing

        found.Id = id
        Return found
      End Function
      ''' <summary>
      ''' Deleted and reference components give Nothing. Of the rest, only the seven component types
      ''' listed are converted, each by its own attributes class.
      ''' </summary>
      Private Shared Function From(component As ModelComponent) As Attributes
        If component Is Nothing Then Return Nothing
        If component.IsDeleted Then Return Nothing
        If component.IsReference Then Return Nothing

        Select Case component.ComponentType
          Case ModelComponentType.ModelGeometry
            Return Model.GH_ModelObject.Attributes.From(CType(component, RhinoObject), Nothing)
          Case ModelComponentType.Material
            Return Render.GH_ModelRenderMaterial.Attributes.From(CType(component, Material), Nothing)
          Case ModelComponentType.LinePattern
            Return Drafting.GH_ModelLinetype.Attributes.From(CType(component, Linetype), Nothing)
          Case ModelComponentType.Layer
            Return Model.GH_ModelLayer.Attributes.From(CType(component, Layer), Nothing)
          Case ModelComponentType.HatchPattern
            Return Drafting.GH_ModelHatchPattern.Attributes.From(CType(component, HatchPattern), Nothing)
          Case ModelComponentType.DimStyle
            Return Annotations.GH_ModelDimensionStyle.Attributes.From(CType(component, DimensionStyle), Nothing)
          Case ModelComponentType.InstanceDefinition
            Return Model.GH_ModelInstanceDefinition.Attributes.From(CType(component, InstanceDefinition), Nothing)

          Case Else
            Return Nothing
        End Select
      End Function


#Region "Operators"
      '''<inheritdoc/>
      Public Overrides Function GetHashCode() As Integer
        ' Hashes Path, Notes and Tags but not Id, which matches Equivalents ignoring Id.
        Dim algorithm As System.Collections.IEqualityComparer = Equivalence.EquivalenceComparisons.DefaultEquality
        Return (algorithm.GetHashCode(Me.Path) Xor algorithm.GetHashCode(Me.Notes) Xor algorithm.GetHashCode(Me.Tags))
      End Function
      '''<summary>Determines whether the specified object is equal to the current object.</summary>
      Public Overrides Function Equals(ByVal other As Object) As Boolean
        Return Me.Equals(TryCast(other, GH_ModelContent.Attributes))
      End Function
      '''<summary>Implements the equality operator.</summary>
      Public Overloads Function Equals(ByVal other As GH_ModelContent.Attributes) As Boolean
        If (other Is Nothing) Then
          Return False
        Else
          Return Me.Equivalents(other, Equivalence.EquivalenceComparisons.DefaultEquivalence)
        End If
      End Function

      Friend Overloads Function Equivalents(ByVal other As GH_ModelContent.Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean
        ' Requires the exact runtime type, so attributes of a subclass never equal attributes of
        ' its base class.
        If (Me.GetType IsNot other.GetType) Then Return False

        ' Paths are compared as text through the comparer, notes likewise, and tags with the
        ' comparer's Equals.
        If Not comparer.Equivalents(CStr(Path), CStr(other.Path)) Then Return False

        If Not comparer.Equivalents(Notes, other.Notes) Then Return False
        If Not comparer.Equals(Tags, other.Tags) Then Return False
        Return True
      End Function
      Private Overloads Function IEquivatable_Equivalents(ByVal other As GH_ModelContent.Attributes, ByVal comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of GH_ModelContent.Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function
#End Region

#Region "IO"
      ''' <summary>
      ''' Sealed so that the order never changes: base data, Id, Path, then the WriteData hook that
      ''' subclasses extend. Read follows the same order.
      ''' </summary>
      Protected Friend NotOverridable Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False

        GH_ModelData.Write(writer, NameOf(Id), Me.Id)

        Dim pathText As String = CStr(Me.Path)
        GH_ModelData.Write(writer, NameOf(Path), pathText)
        ' Path is reassigned from its text form, so the value in memory matches what was written.
        Me.Path = CType(pathText, ModelContentName)

        If (Not Me.WriteData(writer)) Then Return False

        Return True
      End Function

      Protected Overridable Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        GH_ModelData.Write(writer, NameOf(Notes), Me.Notes)

        Dim tagsText As String = CStr(Me.Tags)
        GH_ModelData.Write(writer, NameOf(Tags), tagsText)
        Me.Tags = CType(tagsText, ModelTags)

        Return True
      End Function

      Protected Friend NotOverridable Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False

        GH_ModelData.Read(reader, NameOf(Id), Me.Id)

        ' pathText starts from the current path, and whatever Read leaves in it is converted back
        ' into a ModelContentName.
        Dim pathText As String = CStr(Me.Path)
        GH_ModelData.Read(reader, NameOf(Path), pathText)
        Me.Path = CType(pathText, ModelContentName)

        If (Not Me.ReadData(reader)) Then Return False

        Return True
      End Function

      Protected Overridable Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        GH_ModelData.Read(reader, NameOf(Notes), Me.Notes)

        Dim tagsText As String = CStr(Me.Tags)
        GH_ModelData.Read(reader, NameOf(Tags), tagsText)
        Me.Tags = CType(tagsText, ModelTags)

        Return True
      End Function
#End Region

    End Class

    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelContent) : Inherits Rhinoceros.ModelContentEnabler(Of TModelContent)

#Region "Pulling"
      ''' <inheritdoc/>
      Protected Overrides Function SubPullReference(reference As ModelContentId) As TModelContent
        Dim referenceContent As TModelContent = Nothing
        ' Looks up the reference's document and content id in ModelManifest, giving Nothing when
        ' the lookup fails.
        If (ModelManifest.TryGetReference(Of TModelContent)(reference.Document, reference.ContentId, referenceContent)) Then
          Return referenceContent
        Else
          Return Nothing
        End If
      End Function
      ''' <inheritdoc/>
      Protected Overrides Function SubPullContent(modelContent As TModelContent) As Boolean
        ' Once loaded, the content returns True with no lookup. Standalone content is marked
        ' loaded at once. Referenced content copies its attributes from the manifest entry. If
        ' that lookup fails, the method returns False and leaves the flag unset, so a later call
        ' tries again.
        If Not modelContent.IsReferencedDataLoaded Then
          If modelContent.IsReferencedData Then
            Dim referenceContent As TModelContent = Nothing
            If Not ModelManifest.TryGetReference(Of TModelContent)(modelContent.Reference.Document, modelContent.Reference.ContentId, referenceContent) Then Return False
            modelContent.Attribs = referenceContent.Attribs
          End If
          modelContent.IsReferencedDataLoaded = True
        End If

        Return modelContent.IsReferencedDataLoaded
      End Function
#End Region

    End Class

  End Class


End Namespace
