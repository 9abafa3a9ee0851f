' Wraps one piece of Rhino document content as Grasshopper data. Its values sit in a nested
' Attributes object with path, notes, tags, a deleted flag and a runtime id tying them to a
' document. An item is either self-contained or a reference holding only ReferenceID.
' PullReference and LoadReferencedData go through the subclass's ContentEnabler, whose
' SubPullReference looks the id up in ModelManifest under a synchronized scope and adopts the live
' attributes, while UnloadReferencedData restores DefaultAttributes. ToAttributes hands out clones
' or frozen attributes and AsFrozen yields frozen content; casts resolve GH_Guid, Guid, text and
' Rhino objects, and IGH_ItemDescription supplies display text.
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Collections

Namespace Grasshopper.Rhinoceros
  <TypeName("Model Content")>
  <TypeDescription("A Rhino model element")>
  <DebuggerDisplay("{DebuggerDisplay, nq}")>
  Partial Public MustInherit Class ModelContent : Inherits ModelData
    Implements Params.IGH_ModelContentData, IGH_ModelContent, IGH_ReferencedData, IGH_InternaliseAwareData, IGH_ItemDescription

#Region "IGH_Goo"
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private ReadOnly Property DebuggerDisplay As String
      Get
        ' Attributes of Nothing is shown as disposed rather than throwing inside the debugger.
        If Attribs Is Nothing Then Return "⚠ Disposed"

        ' Example: content with a runtime id 3f2a1b0c-… at path Walls of type ModelLayer shows 📌
        ' {Id = {3F2A1B0C…} Path = "Walls" Type = ModelLayer}. ❎ marks deleted attributes, and
        ' "(unnamed)" replaces a default or empty path.
        Return String.Format("{0}{1}{{{2}Path = {3} Type = {4}}}",
                             If(Attribs.RuntimeId.HasValue, "📌 ", String.Empty),
                             If(Attribs.Deleted, "❎ ", String.Empty),
                             If(Attribs.Id.HasValue, String.Format("Id = {{{0}…}} ", Attribs.Id.Value.ToString.Substring(0, 8).ToUpperInvariant), String.Empty),
                             If(Attribs.Path.IsDefaultOrEmpty, "(unnamed)", String.Format("""{0}""", Path)),
                             Me.GetType.Name)
      End Get
    End Property

    Public Function ToAttributes() As Attributes Implements IGH_ModelContent.ToAttributes
      ' Returns Attribs.Clone, never the held attributes themselves.
      Return CType(Attribs.Clone, Attributes)
    End Function

    Friend Function ToAttributes(ByVal keepId As Boolean, Optional ByVal frozen As Boolean = False) As Attributes Implements Params.IGH_ModelContentData.ToAttributes
      Dim result As Attributes
      ' There are three cases. A mutable request gets a clone, and a frozen request on a reference
      ' gets the manifest's frozen counterpart. For own data it gets the frozen attributes, cloned
      ' when AsFrozen returns the held instance itself.
      If Not frozen Then 'return a mutable instance
        result = ToAttributes()
      Else
        If IsReferencedData Then
          result = ModelManifest.TryGetFrozen(Of ModelContent)(Me).ToAttributes()
        Else 'not referenced data
          Dim frozenData As Attributes = Nothing
          frozenData = Me.Attribs.AsFrozen

          result = If(ReferenceEquals(Me.Attribs, frozenData), ToAttributes(), frozenData)
        End If
      End If

      ' WithRuntimeId edits result in place, dropping the runtime id when keepId is False; result
      ' is never Me.Attribs, so this item's id is unaffected.
      Return result.WithRuntimeId(keepId)
    End Function

    Public Function AsFrozen(Optional ByVal deep As Boolean = True) As ModelContent
      ' A reference yields the manifest's frozen copy, and deep False returns Me unchanged.
      ' Otherwise new content is built only when AsFrozen returns a different attributes object,
      ' and Me is returned when it returns the same instance.
      If IsReferencedData Then Return ModelManifest.TryGetFrozen(Of ModelContent)(Me)
      If Not deep Then Return Me

      Dim frozenData As Attributes = Attribs.AsFrozen()
      Return If(ReferenceEquals(Attribs, frozenData), Me, CType(frozenData.ToModelData, ModelContent))
    End Function

    Protected Friend Shadows Property Attribs As Attributes
      Get
        ' CType raises InvalidCastException when the base attributes are of another type.
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Text added to the tooltip and to the text of this item by derived content (for example what it casts to); none here.
    ''' </summary>
    Protected Overridable Function CastTooltip() As String
      Return String.Empty
    End Function
    Protected Overridable Function CastRepresentation() As String
      Return String.Empty
    End Function

    Public Overrides Function TooltipString() As String
      Dim result As String = TypeName
      If Not Path.IsDefaultOrEmpty Then
        result &= String.Format(" : {0}", Path)
      End If

      ' CastTooltip's text is appended after the type and path.
      Return result & CastTooltip()
    End Function
    Public Overrides Function ToString() As String
      Dim result As String = TypeName
      If Not Path.IsDefaultOrEmpty Then
        result &= String.Format(" : {0}", Path)
      ElseIf Not Name.IsDefaultOrEmpty Then
        result &= String.Format(" : {0}", Name)
      End If

      Dim currentId = Me.Id
      ' Comparing a Guid with Nothing tests for Guid.Empty; otherwise the first eight characters
      ' of format "D" are appended, e.g. " : {3f2a1b0c…}".
      If currentId.HasValue AndAlso Not (currentId.Value = Nothing) Then result &= String.Format(" : {{{0}…}}", currentId.Value.ToString("D").Substring(0, 8))

      ' Deleted attributes get a ❌ prefix, and CastRepresentation's text ends the string.
      Return String.Format("{0}{1}",
                           If(Attribs.Deleted, "❌ ", String.Empty),
                           result & CastRepresentation())
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Validity is the base's alone; an empty path is reported only through IsValidWhyNot.
        Return MyBase.IsValid
      End Get
    End Property
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim result As String = MyBase.IsValidWhyNot
        ' A non-blank base reason wins; after it comes the empty-path message, then Nothing.
        If Not String.IsNullOrWhiteSpace(result) Then Return result


        If Attribs.Path.IsDefaultOrEmpty Then
          Return String.Format("'{0}' is not a valid {1} name.", Path, TypeName.ToLowerInvariant)
        End If

        Return Nothing
      End Get
    End Property
    Friend Function IsValidContentName(ByVal value As ModelContentName, ByVal parent As Boolean?) As Boolean
      ' Defers to the attributes, so attribute subclasses that override IsValidContentName set the
      ' rule.
      Return Attribs.IsValidContentName(value, parent)
    End Function
#End Region

#Region "Referenced data"
    Friend Property ReferenceID As Guid
    Protected ReadOnly Property IsReferencedData As Boolean Implements IGH_ReferencedData.IsReferencedData
      Get
        ' A Guid compared with Nothing is compared with Guid.Empty, so any non-empty id makes the
        ' item a reference.
        Return ReferenceID <> Nothing
      End Get
    End Property
    Protected ReadOnly Property IsReferencedDataLoaded As Boolean Implements IGH_ReferencedData.IsReferencedDataLoaded
      Get
        ' Loaded is derived, not stored: a reference counts as loaded while IsDefault is False for
        ' its current attributes, so unloading only has to replace the attributes.
        Return IsReferencedData AndAlso Not (IsDefault)
      End Get
    End Property

    Protected Overridable Function LoadReferencedData() As Boolean Implements IGH_ReferencedData.LoadReferencedData
      ' Pulls from the active document.
      Return ContentEnabler.PullReference(Me, Instances.ActiveRhinoDoc)
    End Function

    Protected Overridable Sub UnloadReferencedData() Implements IGH_ReferencedData.UnloadReferencedData
      If IsReferencedData Then
        ' ReferenceID is kept, so the item can be loaded again later.
        Attribs = CType(DefaultAttributes, Attributes)
      End If
    End Sub

    Public Shared Function FromId(ByVal document As RhinoDoc, ByVal guid As Guid) As ModelContent
      If document Is Nothing Then Return Nothing

      Dim target As ModelContent = Nothing
      ' target starts as Nothing and is returned as TryGetReference leaves it; the Boolean result
      ' is not checked.
      ModelManifest.TryGetReference(document, guid, target)
      Return target
    End Function
    Protected Friend Function RuntimeId(ByVal document As RhinoDoc) As Guid?
      If Not Attribs.RuntimeId.HasValue Then Return Nothing

      ' Accepts ids recorded for this document and ids whose ContainerId is the default value,
      ' which match any document. An id recorded with serial 3 asked for by a document with serial
      ' 5 gives Nothing.
      If Attribs.RuntimeId.Value.ContainerId = document.RuntimeSerialNumber OrElse Attribs.RuntimeId.Value.ContainerId = Nothing Then
        Return Attribs.RuntimeId.Value.ContentId
      End If

      Return Nothing
    End Function
#End Region

#Region "Tracking properties"
    Public ReadOnly Property Id As Guid?
      Get
        Dim runtime = Attribs.RuntimeId

        Return runtime?.ContentId
      End Get
    End Property
    Public ReadOnly Property Path As ModelContentName Implements IGH_ModelContent.Path
      Get
        Return Attribs.Path
      End Get
    End Property
    Public ReadOnly Property Parent As ModelContentName
      Get
        Return Attribs.Parent
      End Get
    End Property
    Public Overridable ReadOnly Property Name As ModelContentName
      Get
        Return Attribs.Name
      End Get
    End Property

    Public ReadOnly Property Notes As String Implements IGH_ModelContent.Notes
      Get
        Return Attribs.Notes
      End Get
    End Property
    Public ReadOnly Property Tags As ModelTags Implements IGH_ModelContent.Tags
      Get
        Return Attribs.Tags
      End Get
    End Property

    Friend ReadOnly Property ContentId As String Implements Params.IGH_ModelContentData.ContentId, IGH_ModelContent.ContentId
      Get
        Dim currentId = Me.Id
        ' GetValueOrDefault.ToString uses format "D"; Nothing when there is no runtime id.
        Return If(currentId.HasValue, currentId.GetValueOrDefault.ToString(), Nothing)
      End Get
    End Property

    ''' <summary>
    ''' The enabler that moves this kind of content between the model and Grasshopper.
    ''' </summary>
    Friend MustOverride ReadOnly Property ContentEnabler As ModelContentEnabler Implements IGH_ModelContent.ContentEnabler

    ''' <summary>
    ''' Adds the ids of the model content this item needs in the model, its own included.
    ''' </summary>
    Friend Overridable Sub GetReferences(references As ISet(Of ModelContentId)) Implements IGH_ModelContent.GetReferences
      ' ISet.Add ignores an id already present, so content shared by several items is collected
      ' once.
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub

    ''' <summary>
    ''' Writes this content to the context's target document through its enabler; contentId gets its id there.
    ''' </summary>
    Friend Function PushContent(context As PushContentContext, ByRef contentId As String) As Boolean Implements IGH_ModelContent.PushContent
      Return ContentEnabler.PushContent(Me, context, contentId)
    End Function

    ''' <summary>
    ''' Loads the data of the document content this item references, from document (the active one when Nothing).
    ''' </summary>
    Friend Function PullReference(document As RhinoDoc) As Boolean
      ' If picks the active document only when document is Nothing.
      Return ContentEnabler.PullReference(Me, If(document, Instances.ActiveRhinoDoc))
    End Function
#End Region

#Region "Creation & comparison"
    Friend Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Friend Sub New(ByVal attributes As Attributes, ByVal id As Guid)
      Me.New(attributes)

      ' A non-empty id turns the new item into a reference; its attributes serve until a pull
      ' replaces them.
      Me.ReferenceID = id
    End Sub
    Public Overrides Function GetHashCode() As Integer
      ' References hash by ReferenceID, so two references to one document item share a hash;
      ' self-contained data uses the base hash.
      Return If(ReferenceID = Nothing, MyBase.GetHashCode(), ReferenceID.GetHashCode())
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, ModelContent))
    End Function
    Public Overloads Function Equals(other As ModelContent) As Boolean
      ' Null compares False; everything else, references included, goes to ModelData equality.
      If other Is Nothing Then Return False

      Return MyBase.Equals(CType(other, ModelData))
    End Function
#End Region

#Region "Casting"
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' T passes when it can hold a GH_Guid, meaning GH_Guid or one of its base types or
      ' interfaces. Success is reported even without an id, leaving target Nothing.
      If GetType(T).IsAssignableFrom(GetType(GH_Guid)) Then
        If Id.HasValue Then
          target = CType(CObj(New GH_Guid(Id.GetValueOrDefault)), T)
        Else
          target = Nothing
        End If
        Return True
      Else
        Return MyBase.CastTo(target)
      End If
    End Function

    Protected Friend Shared Shadows Function SubCast(Of A As Attributes, T As ModelContent)(ByVal source As Object) As T
      ' Tries ModelData's cast, then a GH_Guid or a boxed Guid resolved in the active document;
      ' TryCast turns content of a type other than T into Nothing.
      Dim target = ModelData.Cast(Of A, T)(source)
      If target IsNot Nothing Then Return target

      Dim sourceType = source.GetType
      If GetType(GH_Guid).IsAssignableFrom(sourceType) Then
        Return TryCast(FromId(Instances.ActiveRhinoDoc, CType(source, GH_Guid).Value), T)
      ElseIf GetType(Guid).IsAssignableFrom(sourceType) Then
        Return TryCast(FromId(Instances.ActiveRhinoDoc, CType(source, Guid)), T)
      End If

      Return Nothing
    End Function
    Protected Friend Overloads Shared Function Cast(Of A As {New, Attributes}, T As ModelContent)(ByVal source As Object) As T
      Dim target = SubCast(Of A, T)(source)
      If target IsNot Nothing Then Return target

      Dim sourceType = source.GetType
      If GetType(GH_String).IsAssignableFrom(sourceType) Then
        Try
          ' The text becomes the Path of new attributes. The Path setter throws ArgumentException
          ' for a name failing ModelComponent.IsValidComponentName, and the Catch turns that into
          ' Nothing.
          Dim content = New A With {.Path = CType(CType(source, GH_String).Value, ModelContentName)}
          Return DirectCast(CObj(content.ToModelData), T)
        Catch
          Return Nothing
        End Try
      ElseIf GetType(String).IsAssignableFrom(sourceType) Then
        Try
          ' Same for a plain String, so a name Rhino rejects as a component name casts to Nothing.
          Dim content = New A With {.Path = CType(CType(source, String), ModelContentName)}
          Return DirectCast(CObj(content.ToModelData), T)
        Catch
          Return Nothing
        End Try
      End If

      Return Nothing
    End Function
    Public Overloads Shared Function Cast(ByVal source As Object) As ModelContent
      'Returns nothing if the cast fails
      If source Is Nothing Then Return Nothing

      ' Attributes go through ModelData.Cast and a GH_Guid through FromId in the active document;
      ' Rhino objects are handled below.
      If TypeOf source Is Attributes Then Return ModelData.Cast(Of Attributes, ModelContent)(source)
      If TypeOf source Is GH_Guid Then Return FromId(Instances.ActiveRhinoDoc, CType(source, GH_Guid).Value)

      Dim document As RhinoDoc = Nothing
      Dim targetId As Guid
      If TypeOf source Is Rhino.DocObjects.ModelComponent Then
        Dim component As Rhino.DocObjects.ModelComponent = CType(source, Rhino.DocObjects.ModelComponent)
        If component.IsDeleted Then Return Nothing
        ' Deleted components and components from a reference model (non-zero
        ' ReferenceModelSerialNumber) are not wrapped.
        If component.ReferenceModelSerialNumber <> 0UL Then Return Nothing

        document = component.Document
        ' A component without a document has no manifest entry, so it is converted directly from
        ' its attributes.
        If document Is Nothing Then Return TryCast(ModelComponentContent.Attributes.From(component)?.ToModelData(), ModelContent)
        targetId = component.Id
      ElseIf TypeOf source Is Rhino.Render.RenderContent Then
        Dim content As Rhino.Render.RenderContent = CType(source, Rhino.Render.RenderContent)
        If content.IsReference Then Return Nothing

        document = content.DocumentOwner
        ' Same for render content with no owning document; content references were already
        ' rejected.
        If document Is Nothing Then Return TryCast(Rhinoceros.Render.ModelRenderContent.Attributes.From(content, Nothing)?.ToModelData(), ModelContent)
        targetId = content.Id
      ElseIf TypeOf source Is Rhino.Display.RhinoView Then
        Dim view As Rhino.Display.RhinoView = CType(source, Rhino.Display.RhinoView)
        ' Only standard modeling and page main viewports become content; other view kinds give
        ' Nothing.
        If view.MainViewport.ViewportType <> Rhino.Display.ViewportType.StandardModelingViewport AndAlso
           view.MainViewport.ViewportType <> Rhino.Display.ViewportType.PageViewMainViewport Then Return Nothing

        document = view.Document
        targetId = view.MainViewport.Id
      Else
        Return Nothing
      End If

      Dim result As ModelContent = Nothing
      Try
        ' A failed lookup throws InvalidCastException, which the empty Catch swallows, so the
        ' method returns result instead of throwing.
        If Not ModelManifest.TryGetReference(document, targetId, result) Then Throw New InvalidCastException(String.Format("{0} not found", targetId))
      Catch
      End Try
      Return result
    End Function

    Protected Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' A reference writes only its id under "ReferenceID" and skips the attributes.
      If (ReferenceID <> Nothing) Then
        writer.SetGuid(NameOf(ReferenceID), ReferenceID)
        Return True
      End If

      Return MyBase.Write(writer)
    End Function
    Protected Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim temp_id As Guid = Nothing
      ' With a ReferenceID entry nothing else is read; the attributes come later through a pull.
      If reader.TryGetGuid(NameOf(ReferenceID), temp_id) Then
        Me.ReferenceID = temp_id
        Return True
      End If

      Return MyBase.Read(reader)
    End Function

    Protected Function InternaliseData() As Boolean Implements IGH_InternaliseAwareData.InternaliseData
      If (ReferenceID <> Nothing) Then
        ' The attributes are kept across the clear, so the item holds on to its current values and
        ' from then on writes and hashes as self-contained data.
        Dim backup = Attribs

        ReferenceID = Nothing 'clear this so the data object 'Type' property changes
        Attribs = backup
      End If

      Return True
    End Function
#End Region

#Region "Model Content Serialization"
    ''' <summary>
    ''' Key of the dictionary, in the user dictionary of a model component, that holds the notes and tags of its content.
    ''' </summary>
    Friend Const UserDictionaryKey As String = "Grasshopper.ModelContent"

    Friend Shared Function ExtendedAttributesEquals(ByVal left As ArchivableDictionary, ByVal right As ArchivableDictionary) As Boolean
      ' Only the "notes" and "tags" strings in each side's UserDictionaryKey sub-dictionary are
      ' compared; missing dictionaries, keys or non-string values count as Nothing.
      Dim leftd As ArchivableDictionary = Nothing
      left.TryGetDictionary(UserDictionaryKey, leftd)
      Dim rightd As ArchivableDictionary = Nothing
      right.TryGetDictionary(UserDictionaryKey, rightd)

      Dim leftText As String = If(leftd?.ContainsKey("notes"), TryCast(leftd("notes"), String), Nothing)
      Dim rightText As String = If(rightd?.ContainsKey("notes"), TryCast(rightd("notes"), String), Nothing)
      ' VB string comparison treats Nothing and "" as equal, so no notes matches empty notes.
      If leftText <> rightText Then Return False

      leftText = If(leftd?.ContainsKey("tags"), TryCast(leftd("tags"), String), Nothing)
      rightText = If(rightd?.ContainsKey("tags"), TryCast(rightd?("tags"), String), Nothing)
      If leftText <> rightText Then Return False

      Return True
    End Function
    Friend Shared Sub ExtractExtendedAttributesFrom(ByVal userDictionary As ArchivableDictionary, ByVal attributes As Attributes)
      Dim enclosure As ArchivableDictionary = Nothing
      ' Without a sub-dictionary the attributes keep their current notes and tags; with one, a
      ' missing key sets that property to Nothing.
      If Not userDictionary.TryGetDictionary(UserDictionaryKey, enclosure) Then Return

      attributes.Notes = If(enclosure.ContainsKey("notes"), TryCast(enclosure("notes"), String), Nothing)
      attributes.Tags = CType(If(enclosure.ContainsKey("tags"), TryCast(enclosure("tags"), String), Nothing), ModelTags)
    End Sub
    Friend Shared Sub ApplyExtendedAttributesTo(ByVal userDictionary As ArchivableDictionary, ByVal attributes As ModelContent)
      Dim enclosure As ArchivableDictionary = Nothing
      ' An existing sub-dictionary is reused so unrelated entries survive; a new one is made only
      ' when notes or tags need storing.
      userDictionary.TryGetDictionary(UserDictionaryKey, enclosure)

      If attributes.Notes IsNot Nothing Then
        enclosure = If(enclosure, New ArchivableDictionary())
        enclosure.Set("notes", attributes.Notes)
      End If

      If Not attributes.Tags.IsDefault Then
        enclosure = If(enclosure, New ArchivableDictionary())
        ' Each Environment.NewLine in the tag text is stored as ";", so tags "a" and "b" on two
        ' lines become "a;b".
        enclosure.Set("tags", CStr(attributes.Tags).Replace(Environment.NewLine, ";"))
      End If

      ' Remove then Set replaces the stored entry; with no sub-dictionary to store the key ends up
      ' absent. Notes of Nothing leave a stored "notes" value in place.
      userDictionary.Remove(UserDictionaryKey)
      If enclosure IsNot Nothing Then userDictionary.Set(UserDictionaryKey, enclosure)
    End Sub
#End Region

#Region "GH_ItemDescription"
    Private ReadOnly Property IGH_ItemDescription_Name As String Implements IGH_ItemDescription.Name
      Get
        Return CStr(Path)
      End Get
    End Property
    Private ReadOnly Property IGH_ItemDescription_Identity As String Implements IGH_ItemDescription.Identity
      Get
        If Not Id.HasValue Then Return String.Empty

        ' ToString on a Guid? with a value gives format "D", so the identity is its first group in
        ' braces, e.g. {3f2a1b0c…}.
        Return String.Format("{{{0}…}}", Id.ToString.Substring(0, 8))
      End Get
    End Property

    Private ReadOnly Property IGH_ItemDescription_Description As String Implements IGH_ItemDescription.Description
      Get
        ' Only references describe their source: the active document's name, or "Untitled.3dm"
        ' when there is no active document or its name is Nothing.
        If Not IsReferencedData Then Return String.Empty

        Return If(RhinoDoc.ActiveDoc?.Name, "Untitled.3dm")
      End Get
    End Property

    Private Function IGH_ItemDescription_GetTypeIcon(ByVal size As Size) As Bitmap Implements IGH_ItemDescription.GetTypeIcon
      Return Nothing
    End Function

    Protected Overridable Function RenderItem(ByVal graphics As Graphics, ByVal area As RectangleF, ByVal alpha As Integer) As Boolean
      ' Draws nothing and returns False; subclasses override RenderItem, which the
      ' IGH_ItemDescription.Render implementation below calls.
      Return False
    End Function

    Private Function IGH_ItemDescription_Render(ByVal graphics As Graphics, ByVal area As RectangleF, ByVal alpha As Integer) As Boolean Implements IGH_ItemDescription.Render
      Return RenderItem(graphics, area, alpha)
    End Function
#End Region

#Region "Model Content data"
    Public MustInherit Class Attributes : Inherits ModelData.Attributes
      Implements IEquatable(Of Attributes), Equivalence.IEquivatable(Of Attributes), IStructuralEquatable

#Region "Life cycle"
    Protected Sub New()
    End Sub
    Friend Function WithRuntimeId(ByVal keepId As Boolean) As Attributes
      ' Edits this instance in place and returns it rather than a copy; keepId False clears
      ' RuntimeId.
      If Not keepId Then RuntimeId = Nothing
      Return Me
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Deleted is read by ToString and the debugger text, and it makes SubPullReference refuse a
    ''' reference to deleted content.
    ''' </summary>
    Friend Property Deleted As Boolean
    Friend Property Notifying As Boolean
    Friend Property RuntimeId As ModelContentId?
    Friend ReadOnly Property Id As Guid?
      Get
        Dim runtime = RuntimeId
        Return runtime?.ContentId
      End Get
    End Property

    ''' <summary>
    ''' Friend field: Read stores into it directly, bypassing the validation in the Path setter.
    ''' </summary>
    Friend _Path As ModelContentName
    Public Property Path As ModelContentName
      Get
        Return _Path
      End Get
      Set(ByVal value As ModelContentName)
        ' A default value is accepted and clears the path; any other value must pass
        ' IsValidContentName with parent Nothing, the full component-name check.
        If Not value.IsDefault Then
          If Not IsValidContentName(value, Nothing) Then Throw New ArgumentException(String.Format("'{0}' is not a valid content path.", value), NameOf(Value))
        End If
        _Path = value
      End Set
    End Property
    Public Property Parent As ModelContentName
      Get
        Return _Path.Parent
      End Get
      Set(ByVal value As ModelContentName)
        ' The new parent is checked on the combined path with parent True, so an empty parent,
        ' which moves the item to the top, is allowed.
        Dim newPath As ModelContentName = value / _Path.Stem

        If Not IsValidContentName(newPath, True) Then Throw New ArgumentException(String.Format("'{0}' is not a valid content parent name.", value), NameOf(Value))
        _Path = newPath
      End Set
    End Property
    Public Property Name As ModelContentName
      Get
        Return _Path.Stem
      End Get
      Set(ByVal value As ModelContentName)
        ' Renaming keeps the parent and checks the combined path with parent False.
        Dim newPath As ModelContentName = _Path.Parent / value
        If Not IsValidContentName(newPath, False) Then Throw New ArgumentException(String.Format("'{0}' is not a valid content name.", value), NameOf(Value))
        _Path = newPath
      End Set
    End Property
    Protected Friend Overridable Function IsValidContentName(ByVal value As ModelContentName, ByVal parent As Boolean?) As Boolean
      ' A default name is always invalid, and with parent True an empty name is valid. With parent
      ' Nothing the text must pass Rhino's IsValidComponentName, and every other case is accepted.
      ' For example, the Name setter passes False, so any non-default path passes there.
      If value.IsDefault Then Return False
      If parent.HasValue AndAlso parent.Value AndAlso value.IsEmpty Then Return True

      If parent Is Nothing Then Return Rhino.DocObjects.ModelComponent.IsValidComponentName(CStr(value))
      Return True
    End Function

    Public Property Notes As String
    Public Property Tags As ModelTags
    ''' <summary>
    ''' Preview image drawn for this content, kept until a preview of another size is asked for.
    ''' </summary>
    Friend Property PreviewBitmap As Bitmap

    Public Overrides Function ToString() As String
      ' CStr of Path only, without the type or id that ModelContent.ToString adds.
      Return CStr(Path)
    End Function
#End Region

#Region "Equality"
    Public Overrides Function Equals(other As Object) As Boolean
      ' Equals(Object) and GetHashCode share DefaultEquality, keeping equal attributes on equal
      ' hashes.
      Return Equals(other, Equivalence.EquivalenceComparisons.DefaultEquality)
    End Function
    Public Overrides Function GetHashCode() As Integer
      Return GetHashCode(Equivalence.EquivalenceComparisons.DefaultEquality)
    End Function
    Protected Overridable Overloads Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer
      ' XOR of the hashes of path, notes and tags, the three fields Equivalents compares.
      Return comparer.GetHashCode(Path) _
     Xor comparer.GetHashCode(Notes) _
     Xor comparer.GetHashCode(Tags)
    End Function
    Private Function IStructuralEquatable_GetHashCode(ByVal comparer As System.Collections.IEqualityComparer) As Integer Implements System.Collections.IStructuralEquatable.GetHashCode
      Return GetHashCode(comparer)
    End Function

    Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
      ' Typed Equals uses DefaultEquivalence rather than the DefaultEquality of Equals(Object).
      Return Equivalents(other, Equivalence.EquivalenceComparisons.DefaultEquivalence)
    End Function
    Protected Overridable Overloads Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
      ' A non-Attributes argument becomes Nothing and compares False; the comparer is adapted by
      ' AsEquivalenceComparer.
      Return Equivalents(TryCast(other, Attributes), Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
    End Function
    Private Overloads Function IStructuralEquatable_Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean Implements System.Collections.IStructuralEquatable.Equals
      Return Equals(other, comparer)
    End Function

    Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As Equivalence.IEquivalenceComparer) As Boolean
      If other Is Nothing Then Return False
      ' Path is compared as text first, then notes by Equivalents and tags by Equals.
      If Not comparer.Equivalents(CStr(Path), CStr(other.Path)) Then Return False

      Return comparer.Equivalents(Notes, other.Notes) AndAlso
             comparer.Equals(Tags, other.Tags)
    End Function
    Private Overloads Function Equivalent(ByVal other As Attributes, ByVal comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
      Return Equivalents(other, comparer)
    End Function
#End Region

#Region "Creation"
    Friend Overloads Shared Function FromId(Of T As ModelContent)(ByVal document As RhinoDoc, ByVal id As Guid) As Attributes
      Dim target As Attributes = Nothing

      Dim component As Rhino.DocObjects.ModelComponent = Nothing
      ' T picks which lookup runs; for example, a display-mode T only queries
      ' DisplayModeDescription.GetDisplayMode. A T outside these kinds tries component, render
      ' content, viewport and display mode in that order, and the first hit wins.
      If GetType(ModelComponentContent).IsAssignableFrom(GetType(T)) Then
        component = document.Manifest.FindId(id)
        target = ModelComponentContent.Attributes.From(component)
      ElseIf GetType(Render.ModelRenderContent).IsAssignableFrom(GetType(T)) Then
        target = Render.ModelRenderContent.Attributes.FromId(document, id)
      ElseIf GetType(Display.ModelViewport).IsAssignableFrom(GetType(T)) Then
        target = Display.ModelViewport.Attributes.From(document.Views.Find(id)?.MainViewport, Nothing)
      ElseIf GetType(Display.ModelDisplayMode).IsAssignableFrom(GetType(T)) Then
        target = Display.ModelDisplayMode.Attributes.From(Rhino.Display.DisplayModeDescription.GetDisplayMode(id))
      Else
        component = document.Manifest.FindId(id)
        target = ModelComponentContent.Attributes.From(component)
        If target Is Nothing Then target = Render.ModelRenderContent.Attributes.FromId(document, id)
        If target Is Nothing Then target = Display.ModelViewport.Attributes.From(document.Views.Find(id)?.MainViewport, Nothing)
        If target Is Nothing Then target = Display.ModelDisplayMode.Attributes.From(Rhino.Display.DisplayModeDescription.GetDisplayMode(id))
      End If

      If target Is Nothing Then Return Nothing

      ' The runtime id is stamped unless a component found by the manifest lookup is a reference
      ' component; branches that never query the manifest leave component Nothing and always stamp
      ' it.
      If component Is Nothing OrElse Not component.IsReference Then target.RuntimeId = New ModelContentId(document, id)
      Return target
    End Function

    Protected Friend NotOverridable Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then Return False

      ' Path is written straight from _Path under "Path", after the base data.
      ModelData.Write(writer, NameOf(Path), _Path)

      ' Subclasses add fields through WriteData and ReadData, since Write and Read are
      ' NotOverridable.
      Return WriteData(writer)
    End Function
    Protected Overridable Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ModelData.Write(writer, NameOf(Notes), Notes)
      ModelData.Write(writer, NameOf(Tags), Tags)

      Return True
    End Function
    Protected Friend NotOverridable Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then Return False

      ' Read fills _Path directly, so a stored path is not revalidated on load.
      ModelData.Read(reader, NameOf(Path), _Path)

      Return ReadData(reader)
    End Function
    Protected Overridable Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ModelData.Read(reader, NameOf(Notes), Notes)
      ModelData.Read(reader, NameOf(Tags), Tags)

      Return True
    End Function
#End Region


    Friend Overridable Function AsFrozen() As Attributes
      ' Base attributes have no separate frozen form and return themselves; AsFrozen and
      ' ToAttributes on the content detect that by reference and reuse or clone accordingly.
      Return Me
    End Function
    Protected Friend Shared Function CloneOnWrite(Of A As Attributes)(ByRef cloned As Boolean, ByRef attributes As A) As A
      ' The first call clones and sets cloned, and later calls with the same flag reuse that
      ' clone. Two property changes in a row therefore clone only once.
      If Not cloned Then
        attributes = DirectCast(attributes.Clone, A)
        cloned = True
      End If

      Return attributes
    End Function
    End Class
#End Region


#Region "Content enabling"
    ''' <summary>
    ''' Enabler base for content kinds wrapping a Rhino type TContent; both pulls resolve ids
    ''' through ModelManifest.
    ''' </summary>
    Friend MustInherit Class ModelContentEnabler(Of TModelContent As ModelContent, TContent As Class)
      Inherits Rhinoceros.ModelContentEnabler(Of TModelContent, TContent)

      Protected Sub New()
      End Sub
      Protected Overrides Function SubPullContent(ByVal reference As ModelContentId) As TModelContent
        Dim target As TModelContent = Nothing
        ' Nothing when the manifest has no TModelContent for the document and id.
        If ModelManifest.TryGetReference(reference.Document, reference.ContentId, target) Then
          Return target
        Else
          Return Nothing
        End If
      End Function

      Protected Overrides Function SubPullReference(ByVal modelContent As TModelContent, ByVal document As RhinoDoc) As Boolean
        If modelContent.IsReferencedDataLoaded Then Return True
        ' A self-contained item ends False here, since IsReferencedDataLoaded requires
        ' IsReferencedData.
        If Not modelContent.IsReferencedData Then Return modelContent.IsReferencedDataLoaded

        Dim reference As TModelContent = Nothing
        If document Is Nothing Then Return False

        ' The lookup and adoption run inside ModelManifest.SynchronizedScope(True), which Using
        ' disposes even on an early Return.
        Using ModelManifest.SynchronizedScope(True)
          ' A missing or deleted target leaves the item unloaded; otherwise it shares the target's
          ' attributes object rather than a copy.
          If Not ModelManifest.TryGetReference(document, modelContent.ReferenceID, reference) OrElse reference.Attribs.Deleted Then Return False

          modelContent.Attribs = reference.Attribs
        End Using

        ' Returns the derived loaded state, which follows IsDefault for the adopted attributes.
        Return modelContent.IsReferencedDataLoaded
      End Function
    End Class
#End Region
  End Class
End Namespace
