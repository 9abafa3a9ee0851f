' Wraps one piece of Rhino document content as Grasshopper data. This covers objects, materials,
' linetypes, layers, hatch patterns, annotation styles, block definitions, views and display
' modes, and the values live in a nested Attributes object holding path, notes, tags and a runtime
' id. An instance is either self-contained or a reference that stores only ReferenceID.
' LoadReferencedData sends a reference through ContentEnabler, whose SubPullReference finds the
' live item in ModelManifest and adopts its Attribs, and UnloadReferencedData puts
' DefaultAttributes back. Casts turn GH_Guid, GH_String and Rhino objects into content through
' ModelManifest or freshly built attributes. Archives store just the reference id for references
' and otherwise path, notes and tags, and notes and tags also travel in a Rhino user dictionary
' under UserDictionaryKey.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Rhinoceros.Render
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Kernel.Equivalence

Imports Rhino
Imports Rhino.Render
Imports Rhino.Render.CustomRenderMeshes

Imports Rhino.Display
Imports Rhino.DocObjects
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino.Collections
Imports Grasshopper.Rhinoceros.Model.ModelInstanceDefinition


Namespace Grasshopper.Rhinoceros


  ''' <include file='doc/Grasshopper.xml' path='doc/members/member[@name="T:Grasshopper.Rhinoceros.ModelContent"]/*' />
  <DebuggerDisplay("{DisplayName}")>
  <TypeName("Model Content"), TypeDescription("A Rhino model element")>
  Public MustInherit Class ModelContent : Inherits ModelData
    Implements Grasshopper.Kernel.Types.IGH_ReferencedData
    Implements Grasshopper.Kernel.Types.IGH_InternaliseAwareData
    Implements Params.IGH_ModelContentData
    Implements IGH_ModelContent

#Region "Geometry Data Pattern"

    ''' <inheritdoc/>
    Public Shadows Function ToAttributes() As Attributes
      ' Returns the Clone of the held attributes rather than the held instance itself.
      Return DirectCast(attribs.Clone, Attributes)
    End Function

    ''' <inheritdoc/>
    Protected Shadows Property Attribs As Attributes
      Get
        ' The base field is typed as ModelData attributes; DirectCast throws InvalidCastException
        ' if it holds any other attributes type.
        Return DirectCast(MyBase.attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.attribs = value
      End Set
    End Property

    ''' <inheritdoc/>
    Public Overrides Function TooltipString() As String
      Dim _str = TypeName
      ' Example: with TypeName "Model Content" and a path Walls the tooltip reads "Model Content :
      ' Walls"; with a default or empty path it is the type name alone.
      If Not Path.IsDefaultOrEmpty Then _str &= String.Format(" : {0}", Path)
      Return _str
    End Function

    ''' <inheritdoc/>
    Public Overrides Function ToString() As String
      ' Builds "type : path-or-name : {id prefix}", preferring the full path and falling back to
      ' the name only when the path is default or empty.
      Dim _str = TypeName
      If Not Path.IsDefaultOrEmpty Then
        _str &= String.Format(" : {0}", Path)
      ElseIf Not String.IsNullOrWhiteSpace(CStr(Name)) Then
        _str &= String.Format(" : {0}", Name)
      End If
      If Id.HasValue Then
        If Id.Value <> Guid.Empty Then
          ' Guid format "D" starts with eight lower-case hex digits before the first hyphen, so an
          ' id 3f2a1b0c-… appends " : {3f2a1b0c…}"; the doubled braces emit literal braces, and an
          ' empty Guid adds nothing.
          _str &= String.Format(" : {{{0}…}}", Id.Value.ToString("D").Substring(0, 8))
        End If
      End If
      Return _str
    End Function

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Content is valid only if the base data is valid and the path is neither default nor
        ' empty, so unnamed content fails here.
        Return MyBase.IsValid AndAlso Not Attribs.Path.IsDefaultOrEmpty
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' A base reason wins; only when the base has none is the empty-path case reported, as a
        ' message naming the path and the lower-cased type name.
        Dim why_not = MyBase.IsValidWhyNot
        If String.IsNullOrWhiteSpace(why_not) Then
          If Attribs.Path.IsDefaultOrEmpty Then
            why_not = String.Format("'{0}' is not a valid {1} name.", Path, TypeName.ToLowerInvariant())
          Else
            ' A whitespace-only base reason with a usable path is normalized to Nothing, meaning
            ' no problem.
            why_not = Nothing
          End If
        End If
        Return why_not
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the ID of the document content this data refers to.
    ''' </summary>
    Friend Property ReferenceID As Guid

    ''' <inheritdoc/>
    Protected ReadOnly Property IsReferencedData As Boolean Implements Types.IGH_ReferencedData.IsReferencedData
      Get
        ' Guid.Empty marks self-contained data; any other value names the document content this
        ' item mirrors.
        Return Me.ReferenceID <> Guid.Empty
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Property IsReferencedDataLoaded As Boolean Implements Types.IGH_ReferencedData.IsReferencedDataLoaded

    ''' <inheritdoc/>
    Protected Overridable Function LoadReferencedData() As Boolean Implements Types.IGH_ReferencedData.LoadReferencedData
      ' Looks in the active Rhino document; the enabler's SubPullReference decides whether
      ' anything is adopted.
      Return ContentEnabler.PullReference(Me, Instances.ActiveRhinoDoc)
    End Function

    ''' <inheritdoc/>
    Protected Overridable Sub UnloadReferencedData() Implements Types.IGH_ReferencedData.UnloadReferencedData
      ' And evaluates both flags; only a loaded reference is reset. Clearing the flag lets the
      ' next LoadReferencedData pull fresh attributes, and ReferenceID stays, so the item remains
      ' a reference.
      If Me.IsReferencedData And Me.IsReferencedDataLoaded Then
        Me.Attribs = DirectCast(DefaultAttributes, Attributes)
        Me.IsReferencedDataLoaded = False
      End If
    End Sub

    ''' <summary>
    ''' Gets a <see cref="ModelContent"/> instance for the specified document and ID.
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="guid">Must be a runtime ID within the document or a persistent content ID in the filesystem.</param>
    ''' <returns>Returns a <see cref="ModelContent"/> instance that represents the specified Rhino content.</returns>
    Public Shared Function FromId(document As RhinoDoc, guid As Guid) As ModelContent
      ' No document gives Nothing. The Boolean from TryGetReference is not checked, so the result
      ' is whatever it leaves in _model_content, which starts as Nothing.
      If document Is Nothing Then Return Nothing

      Dim _model_content As ModelContent = Nothing
      ModelManifest.TryGetReference(Of ModelContent)(document, guid, _model_content)

      Return _model_content
    End Function

    ''' <summary>
    ''' Gets the document-specific runtime guid for this content if the document matches the serial number of the specified document.
    ''' </summary>
    Protected Friend Overloads Function RuntimeId(document As RhinoDoc) As Guid?
      ' The runtime id pairs a document serial number with a content id, and the id is returned
      ' only for the same document. For example, attributes recorded with serial 3 give Nothing
      ' when asked with a document whose serial is 5.
      If Me.Attribs.RuntimeId.HasValue Then
        If Me.Attribs.RuntimeId.Value.ContainerId = document.RuntimeSerialNumber Then
          Return Me.Attribs.RuntimeId.Value.ContentId
        End If
      End If
      Return Nothing
    End Function

    ''' <inheritdoc/>
    Public ReadOnly Property Id As Guid? Implements IGH_ModelData.Id
      Get
        ' Nothing when the attributes carry no runtime id.
        Return Attribs.RuntimeId?.ContentId
      End Get
    End Property

    ''' <inheritdoc/>
    Public ReadOnly Property Path As ModelContentName
      Get
        Return Attribs.Path
      End Get
    End Property

    ''' <inheritdoc/>
    Public ReadOnly Property Parent As ModelContentName
      Get
        Return Attribs.Parent
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overridable ReadOnly Property Name As ModelContentName Implements IGH_ModelContent.Name
      Get
        Return Attribs.Name
      End Get
    End Property

    ''' <inheritdoc/>
    Public ReadOnly Property Notes As String
      Get
        Return attribs.Notes
      End Get
    End Property

    ''' <inheritdoc/>
    Public ReadOnly Property Tags As ModelTags
      Get
        Return Attribs.Tags
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(CType(attributes, ModelData.Attributes))
    End Sub

    ''' <inheritdoc/>
    Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(CType(attributes, ModelData.Attributes))
      ' Storing the id makes the item a reference, unless the id is Guid.Empty; the attributes
      ' passed in serve until a pull replaces them.
      Me.ReferenceID = id
    End Sub

#Region "IEquatable"

    ''' <inheritdoc/>
    Public Overrides Function GetHashCode() As Integer
      ' References hash by ReferenceID, in step with the ReferenceID branch of Equals, so two
      ' references to one document item share a hash; other data uses the base hash.
      Return If(Me.ReferenceID <> Guid.Empty, Me.ReferenceID.GetHashCode(), MyBase.GetHashCode)
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      Return Equals(TryCast(other, ModelContent))
    End Function

    ''' <inheritdoc/>
    Public Overloads Function Equals(other As ModelContent) As Boolean
      If other Is Nothing Then Return False

      ' Two references to the same id are equal exactly when their runtime types match, without
      ' comparing attributes. A reference compared with self-contained data goes to the base
      ' comparison.
      If Me.IsReferencedData AndAlso other.IsReferencedData AndAlso Me.ReferenceID = other.ReferenceID Then
        Return Me.GetType Is other.GetType
      End If

      Return MyBase.Equals(CType(other, ModelData))
    End Function

#End Region

    ''' <inheritdoc/>
    Friend Shared Function From(content As Object) As ModelContent
      ' Maps a live Rhino object to the ModelContent the manifest keeps for it, reading document
      ' and id from a model component, render content or view.
      If content Is Nothing Then Return Nothing

      Dim rh_document As RhinoDoc = Nothing
      Dim content_id As Guid

      If TypeOf content Is ModelComponent Then
        Dim model_component = CType(content, ModelComponent)
        ' Deleted components and components flagged IsReference are not wrapped and give Nothing.
        If model_component.IsDeleted Then Return Nothing
        If model_component.IsReference Then Return Nothing

        rh_document = model_component.Document
        content_id = model_component.Id
      ElseIf TypeOf content Is RenderContent Then
        Dim render_content = CType(content, RenderContent)

        ' If this is a content reference we ignore it for now.
        If render_content.IsReference() Then Return Nothing

        rh_document = render_content.DocumentOwner
        content_id = render_content.Id

      ElseIf TypeOf content Is RhinoView Then
        Dim rh_view = CType(content, RhinoView)
        rh_document = rh_view.Document
        ' A view is keyed by its main viewport id, the same id Attributes.FromId resolves through
        ' document.Views.Find.
        content_id = rh_view.MainViewport.Id
      End If

      Dim _document_content As ModelContent = Nothing
      If Not ModelManifest.TryGetReference(Of ModelContent)(rh_document, content_id, _document_content) Then
        ' Unlike FromId, a failed lookup here throws InvalidCastException with the id in the
        ' message instead of returning Nothing.
        Throw New InvalidCastException(String.Format("{0} not found", content_id))
      End If

      Return _document_content
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' T passes when GH_Guid is assignable to it, meaning GH_Guid itself or one of its base types
      ' or interfaces. The cast then reports success even without an id, leaving target Nothing.
      If GetType(T).IsAssignableFrom(GetType(GH_Guid)) Then
        If Me.Id.HasValue Then
          target = DirectCast(CObj(New GH_Guid(Me.Id.Value)), T)
        Else
          target = Nothing
        End If
        Return True
      Else
        Return MyBase.CastTo(Of T)(target)
      End If
    End Function

    ''' <exclude/>
    Protected Friend Shared Function Cast(Of A As {Attributes, New}, T As ModelContent)(source As Object) As T
      ' Order of attempts: ModelData's own cast, then a GH_Guid looked up in the active document,
      ' then a GH_String used as a new path; anything else gives Nothing.
      Dim _modelData = ModelData.Cast(Of A, T)(source)
      If _modelData IsNot Nothing Then
        Return _modelData
      End If

      Dim _type As Type = source.GetType()
      If GetType(GH_Guid).IsAssignableFrom(_type) Then
        ' TryCast makes content of a subclass other than T come back as Nothing rather than
        ' throwing.
        Return TryCast(DirectCast(FromId(Instances.ActiveRhinoDoc, CType(source, GH_Guid).Value), Object), T)
      ElseIf GetType(GH_String).IsAssignableFrom(_type) Then
        Try
          ' Builds fresh attributes of type A, sets the path from the text and turns them into
          ' model data; any exception on the way, such as a failed path conversion, yields
          ' Nothing.
          Dim _attributes = System.Activator.CreateInstance(Of A)()
          _attributes.Path = CType(CType(source, GH_String).Value, ModelContentName)
          Return CType(CObj(_attributes.ToModelData()), T)
        Catch
          Return Nothing
        End Try
      Else
        Return Nothing
      End If
    End Function

    ''' <inheritdoc/>
    Public Overloads Shared Function Cast(source As Object) As ModelContent
      Dim _data = ModelData.Cast(Of Attributes, ModelContent)(source)
      If _data IsNot Nothing Then
        Return DirectCast(_data, ModelContent)
      End If

      ' The ?. operator leaves _type Nothing for a null source, and IsAssignableFrom(Nothing) is
      ' False, so a null source that ModelData.Cast rejects ends at Nothing.
      Dim _type = source?.GetType
      If GetType(GH_Guid).IsAssignableFrom(_type) Then
        Return ModelContent.FromId(Instances.ActiveRhinoDoc, CType(source, GH_Guid).Value)
      Else
        Return Nothing
      End If
    End Function

#Region "Input/Output"

    Protected Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' A reference writes only its id and no attributes; the attributes are obtained again by
      ' LoadReferencedData after reading.
      If ReferenceID <> Guid.Empty Then
        writer.SetGuid("ReferenceID", ReferenceID)
        Return True
      End If

      Return MyBase.Write(writer)
    End Function

    Protected Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim ref_id As Guid = Guid.Empty
      ' The presence of a ReferenceID entry decides the shape of the archive: with it nothing else
      ' is read, without it the base reads the full attributes.
      If reader.TryGetGuid("ReferenceID", ref_id) Then
        Me.ReferenceID = ref_id
        Return True
      End If

      Return MyBase.Read(reader)
    End Function

#End Region

#End Region

#Region "IGH_ReferenceData"

    Protected Function InternaliseData() As Boolean Implements Types.IGH_InternaliseAwareData.InternaliseData
      If Me.ReferenceID <> Guid.Empty Then
        ' The attributes are captured before ReferenceID is cleared and set back afterwards. The
        ' item keeps the values it last pulled while from then on hashing, comparing and writing
        ' as self-contained data.
        Dim att_local As Attributes = Me.Attribs
        Me.ReferenceID = Guid.Empty
        Me.Attribs = att_local
      End If

      Return True
    End Function

    Friend ReadOnly Property ContentId As String
      Get
        Dim _id = Me.Id
        ' Guid.ToString() uses format "D", lower-case hex with hyphens; Nothing when there is no
        ' runtime id.
        Return If(_id.HasValue, _id.Value.ToString(), Nothing)
      End Get
    End Property

#End Region

#Region "Override Methods"

    Friend Shared Function ExtendedAttributesEquals(left As ArchivableDictionary, right As ArchivableDictionary) As Boolean
      ' Compares only the "notes" and "tags" strings inside the UserDictionaryKey sub-dictionary
      ' of each side; a missing sub-dictionary, missing key or non-string value counts as Nothing.
      Dim _left_user_dictionary As ArchivableDictionary = Nothing
      left.TryGetDictionary(UserDictionaryKey, _left_user_dictionary)

      Dim _right_user_dictionary As ArchivableDictionary = Nothing
      right.TryGetDictionary(UserDictionaryKey, _right_user_dictionary)

      ' The ?. operator yields a Nothing Boolean when there is no sub-dictionary, which If treats
      ' as False and so picks Nothing.
      Dim _left_notes = If(_left_user_dictionary?.ContainsKey("notes"), TryCast(_left_user_dictionary("notes"), String), Nothing)
      Dim _right_notes = If(_right_user_dictionary?.ContainsKey("notes"), TryCast(_right_user_dictionary("notes"), String), Nothing)
      ' VB string comparison treats Nothing and "" as equal, so absent notes match empty notes.
      If _left_notes <> _right_notes Then Return False

      Dim _left_tags = If(_left_user_dictionary?.ContainsKey("tags"), TryCast(_left_user_dictionary("tags"), String), Nothing)
      Dim _right_tags = If(_right_user_dictionary?.ContainsKey("tags"), TryCast(_right_user_dictionary?("tags"), String), Nothing)
      If _left_tags <> _right_tags Then Return False

      Return True
    End Function

    Friend Shared Sub ExtractExtendedAttributesFrom(userDictionary As ArchivableDictionary, attributes As Attributes)
      Dim user_dictionary_data As ArchivableDictionary = Nothing
      ' Without a sub-dictionary the attributes are left untouched; with one, a missing key sets
      ' that property to Nothing, overwriting earlier notes or tags.
      If userDictionary.TryGetDictionary(UserDictionaryKey, user_dictionary_data) Then
        attributes.Notes = If(user_dictionary_data.ContainsKey("notes"), TryCast(user_dictionary_data("notes"), String), Nothing)
        attributes.Tags = CType(If(user_dictionary_data.ContainsKey("tags"), TryCast(user_dictionary_data("tags"), String), Nothing), ModelTags)
      End If
    End Sub

    Friend Shared Sub ApplyExtendedAttributesTo(userDictionary As ArchivableDictionary, attributes As ModelContent)
      Dim _user_dictionary_data As ArchivableDictionary = Nothing
      ' Starts from any existing sub-dictionary so entries other than notes and tags survive; a
      ' sub-dictionary is created only when there is something to store.
      userDictionary.TryGetDictionary(UserDictionaryKey, _user_dictionary_data)

      If attributes.Notes IsNot Nothing Then
        _user_dictionary_data = If(_user_dictionary_data, New ArchivableDictionary())
        _user_dictionary_data.Set("notes", attributes.Notes)
      End If

      If Not attributes.Tags.IsDefault Then
        _user_dictionary_data = If(_user_dictionary_data, New ArchivableDictionary())
        ' Each Environment.NewLine in the tag text is stored as ";", so tags "a" and "b" on two
        ' lines become "a;b".
        _user_dictionary_data.Set("tags", CStr(attributes.Tags).Replace(Environment.NewLine, ";"))
      End If

      ' Removing and setting again replaces the stored sub-dictionary; with nothing to store the
      ' key ends up absent. Notes of Nothing leave an earlier stored "notes" entry in place.
      userDictionary.Remove(UserDictionaryKey)
      If _user_dictionary_data IsNot Nothing Then userDictionary.Set(UserDictionaryKey, _user_dictionary_data)
    End Sub

#End Region

#Region "Attributes"

    ''' <inheritdoc/>
    Public MustInherit Class Attributes : Inherits ModelData.Attributes : Implements IStructuralEquatable, IEquatable(Of Attributes), IEquivatable(Of Attributes)
      ''' <summary>
      ''' Only derived attribute types can be created, such as the ones FromId and From below
      ''' return.
      ''' </summary>
      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Gets the document runtime ID for this component attributes.
      ''' </summary>
      Friend Property RuntimeId As ModelContentId?

      ''' <inheritdoc/>
      Protected Friend ReadOnly Property Id As Guid?
        Get
          ' Just the content id part of RuntimeId, without the document serial.
          Return Me.RuntimeId?.ContentId
        End Get
      End Property

      ''' <inheritdoc/>
      Public Property Path As ModelContentName

      ''' <inheritdoc/>
      Public Property Parent As ModelContentName
        Get
          ' Parent and Name are views of Path split into parent and stem; setting one rebuilds
          ' Path with "/". For example, setting Name to N on a path with parent P gives P / N and
          ' keeps P.
          Return Me.Path.Parent
        End Get
        Set(value As ModelContentName)
          Me.Path = value / Me.Path.Stem
        End Set
      End Property

      ''' <inheritdoc/>
      Public Property Name As ModelContentName
        Get
          Return Me.Path.Stem
        End Get
        Set(value As ModelContentName)
          Me.Path = Me.Path.Parent / value
        End Set
      End Property

      ''' <inheritdoc/>
      Public Property Notes As String

      ''' <inheritdoc/>
      Public Property Tags As ModelTags

      Public Overrides Function ToString() As String
        If Not Me.Path.IsDefaultOrEmpty Then
          Return CStr(Me.Path)
        End If
        ' Falls back to the id in "B" format (braces around it); with no id, Nothing &
        ' String.Empty gives "", so this never returns Nothing.
        Return Me.Id?.ToString("B") & String.Empty
      End Function

#Region "IEquatable"

      ''' <inheritdoc/>
      Public Overrides Function Equals(ByVal other As Object) As Boolean
        ' Equals(Object) and GetHashCode both use DefaultEquality, keeping equal attributes on
        ' equal hashes.
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <inheritdoc/>
      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <inheritdoc/>
      Protected Overridable Overloads Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        ' XOR of the path, notes and tags hashes, the same three fields Equivalents compares.
        Return comparer.GetHashCode(Me.Path) Xor comparer.GetHashCode(Me.Notes) Xor comparer.GetHashCode(Me.Tags)
      End Function

      ''' <inheritdoc/>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        ' Typed Equals uses DefaultEquivalence, not the DefaultEquality used by Equals(Object).
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <inheritdoc/>
      Protected Overridable Overloads Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        ' A plain IEqualityComparer is adapted by AsEquivalenceComparer; a non-Attributes argument
        ' becomes Nothing and compares False.
        Return Me.Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <inheritdoc/>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        If other Is Nothing Then Return False

        ' Path is compared as text, notes by Equivalents, tags by Equals of the same comparer.
        If Not comparer.Equivalents(Of String)(CStr(Me.Path), CStr(other.Path)) Then Return False
        If Not comparer.Equivalents(Me.Notes, other.Notes) Then Return False
        If Not comparer.Equals(Me.Tags, other.Tags) Then Return False

        Return True
      End Function

#End Region

      ''' <inheritdoc/>
      Friend Shared Shadows Function FromId(document As RhinoDoc, id As Guid) As ModelContent.Attributes
        ' Tries each kind in turn and the first hit wins: manifest component, render material,
        ' view, then display mode.
        Dim _attributes As Attributes = ModelContent.Attributes.From(document.Manifest.FindId(id))

        If _attributes Is Nothing Then _attributes = Render.ModelRenderMaterial.Attributes.From(document.RenderMaterials.Find(id), Nothing)

        If _attributes Is Nothing Then
          Dim view = document.Views.Find(id)
          If view IsNot Nothing Then
            ' Only standard and page viewports are converted; a view of any other viewport type
            ' falls through to the display-mode lookup.
            Select Case view.MainViewport.ViewportType
              Case ViewportType.Standard
                _attributes = ModelStandardViewport.Attributes.From(view.MainViewport, Nothing)
              Case ViewportType.Page
                _attributes = ModelPageViewport.Attributes.From(view.MainViewport, Nothing)
            End Select
          End If
        End If

        If _attributes Is Nothing Then
          _attributes = ModelDisplayMode.Attributes.From(Rhino.Display.DisplayModeDescription.GetDisplayMode(id))
        End If

        If _attributes Is Nothing Then Return Nothing

        ' Only found attributes are stamped with this document and id, which RuntimeId(document)
        ' later checks against the document serial.
        _attributes.RuntimeId = New ModelContentId(document, id)
        Return _attributes
      End Function

      Private Overloads Shared Function From(component As ModelComponent) As ModelContent.Attributes
        ' Null, deleted and reference components yield Nothing; otherwise the component type picks
        ' the matching attributes builder, and unlisted types give Nothing.
        If component Is Nothing Then Return Nothing
        If component.IsDeleted Then Return Nothing
        If component.IsReference Then Return Nothing

        Select Case component.ComponentType
          Case ModelComponentType.ModelGeometry
            Return Model.ModelObject.Attributes.From(CType(component, RhinoObject), Nothing)
          Case ModelComponentType.Material
            Return Render.ModelRenderMaterial.Attributes.From(CType(component, Material), Nothing)
          Case ModelComponentType.LinePattern
            Return Drafting.ModelLinetype.Attributes.From(CType(component, Linetype), Nothing)
          Case ModelComponentType.Layer
            Return Model.ModelLayer.Attributes.From(CType(component, Layer), Nothing)
          Case ModelComponentType.HatchPattern
            Return Drafting.ModelHatchPattern.Attributes.From(CType(component, HatchPattern), Nothing)
          Case ModelComponentType.DimStyle
            Return ModelAnnotationStyle.Attributes.From(CType(component, DimensionStyle), Nothing)
          Case ModelComponentType.InstanceDefinition
            Return ModelInstanceDefinition.Attributes.From(CType(component, InstanceDefinition), Nothing)
          Case Else
            Return Nothing
        End Select
      End Function

      ''' <summary>
      ''' NotOverridable, so each subclass archives base data and Path first and adds its own fields
      ''' in WriteData.
      ''' </summary>
      Protected Friend NotOverridable Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False

        ' Path is written in its string form under "Path" and then reassigned from that local.
        Dim _path As String = CType(Me.Path, String)
        ModelData.Write(writer, "Path", _path)
        Me.Path = CType(_path, ModelContentName)

        Return WriteData(writer)
      End Function

      Protected Overridable Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ModelData.Write(writer, "Notes", Me.Notes)

        Dim _tags As String = CType(Me.Tags, String)
        ModelData.Write(writer, "Tags", _tags)
        Me.Tags = CType(_tags, ModelTags)

        Return True
      End Function

      Protected Friend NotOverridable Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False

        Dim _path As String = Me.Path
        ModelData.Read(reader, "Path", _path)
        Me.Path = CType(_path, ModelContentName)

        ' Read follows Write: base data, Path as text, then ReadData; the local starts at the
        ' current Path.
        Return ReadData(reader)
      End Function

      Protected Overridable Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ModelData.Read(reader, "Notes", Me.Notes)

        Dim _tags As String = Me.Tags
        ModelData.Read(reader, "Tags", _tags)
        Me.Tags = CType(_tags, ModelTags)

        Return True
      End Function
    End Class

#End Region

#Region "GH_ModelContentEnabler"

    Friend Class ModelContentEnabler(Of TModelContent As ModelContent) : Inherits Global.Grasshopper.Rhinoceros.ModelContentEnabler(Of TModelContent)

      ''' <inheritdoc/>
      Protected Overrides Function SubPullContent(reference As ModelContentId) As TModelContent
        Dim _modelContent As TModelContent = Nothing
        ' Looks up the referenced document and content id; Nothing when the manifest has no such
        ' entry of type TModelContent.
        If ModelManifest.TryGetReference(Of TModelContent)(reference.Document, reference.ContentId, _modelContent) Then
          Return _modelContent
        End If
        Return Nothing
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function SubPullReference(modelContent As TModelContent, document As RhinoDoc) As Boolean
        ' Already loaded content returns True at once. For a reference, a missing document or
        ' manifest entry returns False and leaves it unloaded; otherwise it adopts the found
        ' item's attributes object itself, not a copy.
        If Not modelContent.IsReferencedDataLoaded Then
          If modelContent.IsReferencedData Then
            Dim _modelContent As TModelContent = Nothing
            If document Is Nothing Then Return False
            If Not ModelManifest.TryGetReference(Of TModelContent)(document, modelContent.ReferenceID, _modelContent) Then Return False
            modelContent.Attribs = _modelContent.Attribs
          End If

          modelContent.IsReferencedDataLoaded = True ' No data to pull, already owns our own container.
        End If

        Return modelContent.IsReferencedDataLoaded
      End Function
    End Class


#End Region

  End Class
End Namespace
