' Models a Rhino render content for Grasshopper: the abstract ModelRenderContent keeps its data in
' nested Attributes and reads fields, child textures and materials, texture slots and units from
' the Rhino content those attributes hold. Attributes keep the content's name, notes and tags in
' the base Path, Notes and Tags and clear them on the held content, writing them back only onto
' the copy made by SubClone; they compare by base data plus content and persist the content as
' XML. The nested enablers register the class under the RenderContent type, gather a document's
' render contents with their children, maintain a hidden tracking field on each, and push model
' data back into a document content through ReplaceContent.
Option Explicit On
Option Compare Binary
Option Strict On
Option Infer Off

Imports Grasshopper.Kernel.Types

Imports Rhino.Render
Imports Rhino.Render.Fields

Imports Grasshopper.Rhinoceros.Render


Namespace Grasshopper.Rhinoceros.Render

    ''' <summary>
    ''' Represents a rhino render content model.
    ''' </summary>
    <TypeName("Render Content")>
    <TypeDescription("Rhino render content")>
    Partial Public MustInherit Class ModelRenderContent
        Inherits ModelContent

#Region "statics"
        ''' <summary>
        ''' Assigned once by the shared constructor and returned by ContentEnabler, so every
        ''' instance shares one enabler.
        ''' </summary>
        Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler
        Shared Sub New()
            ' Runs before the class is first used and registers the enabler for the RenderContent
            ' type.
            SharedContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RenderContent), New ModelContentEnabler())
        End Sub
#End Region
        ''' <summary>
        ''' Gets the content attributes.
        ''' </summary>
        ''' <returns>The attributes.</returns>
        Public Function ToAttributes() As ModelRenderContent.Attributes
            ' Callers get a clone rather than the attributes this model holds.
            Return DirectCast(Attribs.Clone(), ModelRenderContent.Attributes)
        End Function

        ''' <summary>
        ''' Gets the content attributes.
        ''' </summary>
        ''' <value>The attributes.</value>
        Protected Shadows Property Attribs As ModelRenderContent.Attributes
            Get
                ' Converts the base attributes to this class's Attributes type; a base value of
                ' another attributes type makes the conversion fail.
                Return CType(MyBase.Attribs, ModelRenderContent.Attributes)
            End Get
            Set(ByVal value As Attributes)
                MyBase.Attribs = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the type name of the reference.
        ''' </summary>
        Public Overrides ReadOnly Property TypeName As String
            Get
                ' Null when there is no content or it has no type name.
                Dim name As String = Attribs.RenderContent?.TypeName
                If (String.IsNullOrEmpty(name)) Then
                    ' Assigning to the property name sets its return value and Exit Property
                    ' returns it, so the base name is used here.
                    TypeName = MyBase.TypeName
                    Exit Property
                End If
                ' A content whose type name is "Texture" gives "Model Texture".
                Return $"Model {name}"
            End Get
        End Property

        ''' <summary>
        ''' Gets a field of the render content.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="name">The name of the field.</param>
        ''' <param name="missing">Value of the field when it
        ''' isn't available in the render content.</param>
        ''' <returns>The value of the field if it exists; otherwise the value
        ''' of missing.
        ''' </returns> 
        Friend Function GetFieldValue(Of T As Structure)(ByVal name As String, Optional ByVal missing As T? = Nothing) As T?
            ' Without content the result is Nothing even when missing is given; missing only
            ' covers content that lacks the field.
            If Attribs.RenderContent Is Nothing Then
                Return Nothing
            End If

            Dim field As Field = Attribs.RenderContent.Fields.GetField(name)
            If field Is Nothing Then
                Return missing
            End If

            ' The field's stored object is converted to T.
            Return CType(field.ValueAsObject(), T)
        End Function

        ''' <summary>
        ''' Gets a field of the render content.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="name">The name of the field.</param>
        ''' <param name="missing">Value of the field when it
        ''' isn't available in the render content.</param>
        ''' <returns>The value of the field if it exists; otherwise the value
        ''' of missing.
        ''' </returns>
        Friend Function GetFieldValue(Of T As Class)(ByVal name As String, Optional ByVal missing As T = Nothing) As T
            ' Same null rules as the Structure overload: Nothing without content, missing when the
            ' field is absent.
            If Attribs.RenderContent Is Nothing Then
                Return Nothing
            End If

            Dim field As Field = Attribs.RenderContent.Fields.GetField(name)
            If field Is Nothing Then
                Return missing
            End If

            Return CType(field.ValueAsObject(), T)
        End Function

        ''' <summary>
        ''' Initializes a new render content.
        ''' </summary>
        ''' <param name="attributes"></param>
        Friend Sub New(ByVal attributes As Attributes)
            ' Widens to the base attributes type for the base constructor.
            MyBase.New(CType(attributes, ModelContent.Attributes))
        End Sub
        ''' <summary>
        ''' Initializes a new render content.
        ''' </summary>
        ''' <param name="attributes"></param>
        ''' <param name="id"></param>
        Friend Sub New(ByVal attributes As Attributes, ByVal id As Guid)
            MyBase.New(CType(attributes, ModelContent.Attributes), id)
        End Sub

        Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
            Get
                ' Returns the enabler registered by the shared constructor.
                Return ModelRenderContent.SharedContentEnabler
            End Get
        End Property

#Region "types"
        Public MustInherit Class Attributes
            Inherits ModelContent.Attributes
            Implements IEquatable(Of Attributes), Grasshopper.Kernel.Equivalence.IEquivatable(Of Attributes)

            Public Overrides Function ToDetails() As String
                Dim items As List(Of String) = New List(Of String)()

                ' Blank entries are dropped and each remaining line is indented by two spaces;
                ' with the list as built here, the join gives an empty string.
                Dim lines As IEnumerable(Of String) = items.Where(Function(x) Not (String.IsNullOrWhiteSpace(x))).Select(Function(x) "  " & x)
                Return String.Join(Environment.NewLine, lines)
            End Function
            Protected Friend Sub New()

            End Sub
            ''' <summary>
            ''' Initializes a new instance of the <see cref="ModelRenderContent.Attributes"/> class.
            ''' </summary>
            ''' <param name="content">The rhinocommon content.</param>
            Protected Sub New(ByVal content As Rhino.Render.RenderContent)
                ' set path
                Me._Path = CType(If(content.Name, String.Empty), ModelContentName)
                ' Notes are taken as the content holds them, so null notes stay null here.
                Me.Notes = content.Notes
                Me.Tags = CType(content.Tags, ModelTags)

                ' set content
                Me.RenderContent = content
                ' The auto-property keeps the passed object, so this clears name, notes and tags
                ' on that content itself, after they were copied into Path, Notes and Tags above.
                If RenderContent IsNot Nothing Then
                    RenderContent.Name = String.Empty
                    RenderContent.Notes = String.Empty
                    RenderContent.Tags = String.Empty
                End If
            End Sub
            ''' <summary>
            ''' Simplify access to the content referenced by these attributes.
            ''' </summary>
            ''' <value>The referenced content or null.</value>
            Protected Friend Property RenderContent As Rhino.Render.RenderContent

            ''' <summary>
            ''' Gets a value that can be used as a hash code for this object.
            ''' </summary>
            ''' <param name="comparer">The comparer.</param>
            ''' <returns>A hash code for the current System.Object.</returns>
            Protected Overloads Overrides Function GetHashCode(
              ByVal comparer As System.Collections.IEqualityComparer) As Integer

                ' XORs the base hash with the content's hash from the comparer Equivalents uses,
                ' reading the auto-property's backing field.
                Return MyBase.GetHashCode(comparer) Xor
                  RenderContentComparer.NoIdentity.GetHashCode(
                    Me._RenderContent)
            End Function
            ''' <summary>
            ''' Determines whether the specified object is equal to the current object.
            ''' </summary>
            ''' <param name="other">The attributes to compare to.</param>
            ''' <param name="comparer">The comparer.</param>
            ''' <returns>true if the specified object is equal to the current object; 
            ''' otherwise, false.</returns>
            Protected Overloads Overrides Function Equals(
              ByVal other As Object, ByVal comparer As System.Collections.IEqualityComparer) As Boolean

                ' An other that is not Attributes arrives in Equivalents as Nothing.
                Return Me.Equivalents(TryCast(other, Attributes),
                  Grasshopper.Kernel.Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
            End Function
            Private Overloads Function Equals(ByVal other As Attributes) _
              As Boolean Implements IEquatable(Of Attributes).Equals

                ' The plain IEquatable check uses DefaultEquivalence.
                Return Me.Equivalents(other,
                  Grasshopper.Kernel.Equivalence.EquivalenceComparisons.DefaultEquivalence)
            End Function

            Friend Overloads Function Equivalents(ByVal other As Attributes,
              ByVal comparer As Grasshopper.Kernel.Equivalence.IEquivalenceComparer) As Boolean

                ' Base attributes are compared first, and the content only when they match.
                If (Not MyBase.Equivalents(other, comparer)) Then
                    Return False
                End If

                ' The content comparison uses RenderContentComparer.NoIdentity, as GetHashCode
                ' does.
                If (Not RenderContentComparer.NoIdentity.Equals(
                  Me._RenderContent, other._RenderContent)) Then
                    Return False
                End If

                Return True
            End Function
            Private Function IEquivatable_Equivalents(
              ByVal other As Attributes, ByVal comparer As Grasshopper.Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Grasshopper.Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents

                ' Routes the interface call to the Friend Equivalents.
                Return Me.Equivalents(other, comparer)
            End Function

            ''' <summary>
            ''' Attempts to create attributes from the rhino component with the given id.
            ''' </summary>
            ''' <param name="document"></param>
            ''' <param name="id"></param>
            ''' <returns>The attributes or null.</returns>
            Friend Shared Function FromId _
              (ByVal document As Rhino.RhinoDoc, ByVal id As Guid) As Attributes

                ' Finds the content by id in the document, then lets From pick the attributes
                ' type.
                Return From(Rhino.Render.RenderContent.FromId(document, id), document)
            End Function

            ''' <summary>
            ''' Extracts the content from the rhino component.
            ''' </summary>
            ''' <param name="component">The component to extract the content from.</param>
            ''' <param name="document">The document to use as athe starting point.</param>
            ''' <returns>The attributes on success; otherwise null.</returns>
            Friend Shared Function From(ByVal component As Rhino.Render.RenderContent,
              Optional ByVal document As Rhino.RhinoDoc = Nothing) As ModelRenderContent.Attributes

                ' Null and reference content give no attributes.
                If (component Is Nothing) Then
                    Return Nothing
                End If
                If (component.IsReference()) Then
                    Return Nothing
                End If

                Dim attributes As Attributes = Nothing

                ' The runtime type picks the attributes class, checked as material, then
                ' environment, then texture; any other kind returns Nothing.
                If TypeOf (component) Is RenderMaterial Then
                    attributes = ModelRenderMaterial.Attributes.From(CType(component, RenderMaterial), document)
                    Return attributes
                End If
                If TypeOf (component) Is RenderEnvironment Then
                    attributes = ModelRenderEnvironment.Attributes.From(CType(component, RenderEnvironment), document)
                    Return attributes
                End If
                If TypeOf (component) Is RenderTexture Then
                    attributes = ModelRenderTexture.Attributes.From(CType(component, RenderTexture), document)
                    Return attributes
                End If

                Return Nothing
            End Function

            ''' <summary>
            ''' Override of <see cref="ModelData.Attributes.WriteData"/>.
            ''' </summary>
            Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
                ' The key is written only when there is content, and the result is True either
                ' way.
                If Me.RenderContent IsNot Nothing Then
                    ModelData.Write(writer, "ContentXML", Me.RenderContent.Xml)
                End If

                Return True
            End Function
            ''' <summary>
            ''' Override of <see cref="ModelData.Attributes.ReadData"/>.
            ''' </summary>
            Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
                Dim xml As String = Nothing
                ModelData.Read(reader, "ContentXML", xml)

                ' XML is parsed with no document, and the result is stored as is through the
                ' auto-property.
                RenderContent = Rhino.Render.RenderContent.FromXml(xml, CType(Nothing, Rhino.RhinoDoc))

                Return True
            End Function

            ''' <summary>
            ''' Extracts the content from the attributes.
            ''' </summary>
            ''' <returns>The content.</returns>
            Protected Overrides Function SubClone() As ModelData.Attributes
                Dim attributes As Attributes = DirectCast(MyBase.SubClone(), Attributes)

                ' MakeCopy gives the clone its own content object.
                attributes.RenderContent = Me.RenderContent?.MakeCopy()
                If attributes.RenderContent IsNot Nothing Then
                    ' Unlike the held content, the copy gets Path, Notes and Tags written back;
                    ' null notes and default or empty tags become an empty string.
                    attributes.RenderContent.Name = CStr(Me.Path)
                    attributes.RenderContent.Notes = If(Me.Notes, String.Empty)
                    attributes.RenderContent.Tags = If(Me.Tags.IsDefaultOrEmpty, String.Empty, CStr(Me.Tags))
                End If

                Return attributes
            End Function
        End Class

#End Region
#Region "content access"
        Friend NotInheritable Class ModelContentEnabler
            Inherits ModelContentEnabler(Of ModelRenderContent, RenderContent)
            Public Sub New()
            End Sub
            ''' <summary>
            ''' Labels the content kind for this enabler; the generic base below does the tracking
            ''' work.
            ''' </summary>
            Public Overrides ReadOnly Property ContentType As ContentType
                Get
                    Return Grasshopper.Rhinoceros.ContentType.RenderContent
                End Get
            End Property
        End Class

        Friend MustInherit Class ModelContentEnabler(Of TModelContent As ModelRenderContent, TContent As RenderContent)
            Inherits ModelContent.ModelContentEnabler(Of TModelContent, TContent)

            Protected Sub New()
                MyBase.New()
            End Sub

#Region "statics"
            ''' <summary>
            ''' Goes through materials, then textures, then environments; each top-level content
            ''' comes before its nested children, and reference content is skipped at every depth.
            ''' </summary>
            Public Shared Iterator Function Collect(ByVal doc As Rhino.RhinoDoc) As IEnumerable(Of Object)
                '  Within Collect, dont create reference content (is lead to unwanted side effects with closed/reopened files)

                For Each m As RenderContent In doc.RenderMaterials.SelectMany(Function(x) ModelRenderContent.ModelContentEnabler(Of TModelContent, TContent).Collect(x))
                    If Not m.IsReference() Then
                        Yield m
                    End If
                Next
                For Each t As RenderContent In doc.RenderTextures.SelectMany(Function(x) ModelRenderContent.ModelContentEnabler(Of TModelContent, TContent).Collect(x))
                    If Not t.IsReference() Then
                        Yield t
                    End If
                Next
                For Each e As RenderContent In doc.RenderEnvironments.SelectMany(Function(x) ModelRenderContent.ModelContentEnabler(Of TModelContent, TContent).Collect(x))
                    If Not e.IsReference() Then
                        Yield e
                    End If
                Next
            End Function
            Private Shared Function Collect(ByVal content As RenderContent) As IEnumerable(Of RenderContent)
                ' Prepend puts each content ahead of its children's collections, so the order is
                ' depth-first and parent-first: a material, then its texture, then that texture's
                ' child.
                Return RenderContentComparer.GetChilds(content).SelectMany(Function(x) ModelRenderContent.ModelContentEnabler(Of TModelContent, TContent).Collect(x)).Prepend(content)
            End Function
#End Region
#Region "disabled"
            Protected Overrides Function SubId(ByVal content As TContent) As Guid
                ' The Rhino content's Id is its identity for tracking.
                Return content.Id
            End Function
#End Region
            Protected Overrides Sub SubTrackContent(ByVal content As TContent, ByVal key As String)
                ' An empty or null key removes the tracking field. Otherwise the value is the key,
                ' then the content's Id, then a line feed; an existing field is overwritten and a
                ' new one is added.
                If String.IsNullOrEmpty(key) Then
                    content.Fields.RemoveField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key)
                ElseIf content.Fields.ContainsField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key) Then
                    content.Fields.Set(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key, $"{key}{content.Id}{vbLf}")
                Else
                    Dim field As Field = content.Fields.Add(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key, $"{key}{content.Id}{vbLf}")
                    ' hide in autoui
                    field.IsHiddenInAutoUI = True
                End If
            End Sub
            Protected Overrides Function SubTryGetTrackInfo(ByVal content As TContent, <System.Runtime.InteropServices.Out()> ByRef key As String) As Boolean
                ' Gives True and the stored string when the tracking field exists.
                Return content.Fields.TryGetValue(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key, key)
            End Function
            Protected Overrides Sub SubAuditTrackInfo(ByVal content As TContent, ByVal action As Grasshopper.Rhinoceros.ModelContentEnabler.TrackingAction)
                ' Reference content is left unchanged.
                If content.IsReference() Then
                    Return
                Else
                    Try
                        ' edit open editable content, when the content is not part of another content
                        If content.Parent Is Nothing Then
                            content.BeginChange(RenderContent.ChangeContexts.Program)
                        End If
                        ' Children are audited first, each by the enabler registered for its own
                        ' type and with the action as received, so a Delete added below for this
                        ' content never reaches them.
                        For Each child As RenderContent In RenderContentComparer.GetChilds(CType(content, RenderContent))
                            Grasshopper.Rhinoceros.ModelContentEnabler.Of(child).AuditTrackInfo(child, action)
                        Next

                        Dim fieldDictionary As FieldDictionary = content.Fields

                        If action.HasFlag(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingAction.Audit) Then
                            ' backward compatibility for the old runtime tracking key
                            Dim legacyField As Field = fieldDictionary.GetField("gh-tracking-key")

                            If legacyField IsNot Nothing Then
                                Dim text As String = TryCast(legacyField.ValueAsObject(), String)

                                ' The old value is converted by TrackInfo.AuditString and stored
                                ' under the current key before the old field is removed.
                                SubTrackContent(content, Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.AuditString(text))
                                fieldDictionary.RemoveField("gh-tracking-key")
                            Else
                                ' Without a legacy field, an existing tracking field is only
                                ' hidden.
                                Dim trackField As Field = fieldDictionary.GetField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key)

                                If trackField IsNot Nothing Then
                                    ' hide in autoui
                                    trackField.IsHiddenInAutoUI = True
                                End If
                            End If
                        End If

                        If action.HasFlag(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingAction.Purge) Then
                            Dim text As String = String.Empty, info As Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo = New Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo()

                            ' A tracking value that parses but names a different Id than this
                            ' content's turns Purge into Delete for this content.
                            If SubTryGetTrackInfo(content, text) AndAlso Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.TryParse(text, info) AndAlso info.Id <> content.Id Then
                                action = action Or Grasshopper.Rhinoceros.ModelContentEnabler.TrackingAction.Delete
                            End If
                        End If

                        If action.HasFlag(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingAction.Delete) Then
                            ' Delete, whether asked for or reached through Purge, removes the
                            ' tracking field.
                            fieldDictionary.RemoveField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key)
                        End If
                    Finally
                        ' Closes the bracket opened above under the same top-level test, even when
                        ' an exception ends the audit early.
                        If content.Parent Is Nothing Then
                            content.EndChange()
                        End If
                    End Try
                End If
            End Sub

            ''' <summary>
            ''' Content with a parent is refused with False; for top-level content the result is
            ''' True once the update has run. Without a source, notes, tags and name are set in
            ''' place. With one, a copy of the source takes the tracking field and the model's
            ''' notes, tags and name, and Replace swaps it in; if there is no copy or Replace fails,
            ''' MatchData copies the source's data into target instead.
            ''' </summary>
            Protected Function ReplaceContent(ByVal target As RenderContent, ByVal source As RenderContent, ByVal content As ModelContent, ByVal name As String) As Boolean

                If target.Parent IsNot Nothing Then
                    Return False
                Else
                    target.BeginChange(RenderContent.ChangeContexts.Program)
                    Try
                        If source Is Nothing Then
                            If content.Notes IsNot Nothing Then
                                target.Notes = content.Notes
                            End If
                            If Not content.Tags.IsDefault Then
                                target.Tags = CStr(content.Tags)
                            End If
                            ' we don't want to name the parent again if it's already correctly named, because this would trigger an event on the Rhino side
                            If target.Name <> name Then
                                target.Name = name
                            End If
                        Else
                            Dim replacement As RenderContent = source.MakeCopy()
                            If replacement IsNot Nothing Then ' ^ another guard rail hack following "material storm", where rhino returned nothing on "MakeCopy()"
                                ' we want to keep the track key if present
                                Dim trackKey As String = Nothing
                                If target.Fields.TryGetValue(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key, trackKey) Then
                                    Dim field As Field = replacement.Fields.Add(Grasshopper.Rhinoceros.ModelContentEnabler.TrackInfo.Key, trackKey)
                                    ' hide in autoui
                                    field.IsHiddenInAutoUI = True
                                End If

                                ' Notes and tags come from the model only when it has them;
                                ' otherwise the copy keeps the source's.
                                If content.Notes IsNot Nothing Then
                                    replacement.Notes = content.Notes
                                End If
                                If Not content.Tags.IsDefault Then
                                    replacement.Tags = CStr(content.Tags)
                                End If
                                replacement.Name = name
                            End If

                            ' straight copy to prevent the automatic removal of the timeline from rhinocommon (when the can be edited) 
                            If replacement Is Nothing OrElse Not target.Replace(replacement) Then
                                ' After MatchData the model's notes, tags and name are applied
                                ' again, and the unused copy is disposed.
                                target.MatchData(source)
                                If content.Notes IsNot Nothing Then
                                    target.Notes = content.Notes
                                End If
                                If Not content.Tags.IsDefault Then
                                    target.Tags = CStr(content.Tags)
                                End If
                                target.Name = name
                                If replacement IsNot Nothing Then replacement.Dispose()
                            End If
                        End If
                    Finally
                        ' EndChange always pairs the BeginChange above, whichever path ran.
                        target.EndChange()
                    End Try
                End If
                Return True
            End Function
        End Class

#End Region
  
    Friend ReadOnly Property Units As Rhino.LengthUnit
      Get
        ' A model without content reports LengthUnit.None.
        Return If(Attribs.RenderContent?.ModelUnits, Rhino.LengthUnit.None)
      End Get
    End Property

    Friend Function [GetChildTexture](ByVal slotName As String) As ModelRenderTexture
      ' Nothing without content or when the slot's child is not a texture; otherwise a new model
      ' wraps that child.
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim content As Rhino.Render.RenderTexture = TryCast(Attribs.RenderContent.FindChild(slotName), Rhino.Render.RenderTexture)
      If content Is Nothing Then Return Nothing

      Return New ModelRenderTexture(content)
    End Function

    Friend Function [GetChildMaterial](ByVal slotName As String) As ModelRenderMaterial
      ' As GetChildTexture, but only a material child counts.
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim content As Rhino.Render.RenderMaterial = TryCast(Attribs.RenderContent.FindChild(slotName), Rhino.Render.RenderMaterial)
      If content Is Nothing Then Return Nothing

      Return New ModelRenderMaterial(content)
    End Function

    Friend Shared Function ChildSlotAmount(ByVal renderContent As Rhino.Render.RenderContent, ByVal slotName As String) As Double?
      If renderContent Is Nothing Then Return Nothing

      ' The math runs in Single and is then widened. A slot amount of 100 gives 100 * 0.01, about
      ' 1.0, and 50 gives about 0.5.
      Return CDbl(CSng(renderContent.ChildSlotAmount(slotName)) * 0.01F)
    End Function

    ''' <summary>
    ''' A slot whose value field has the slot's own name (as "color-one" or the pbr slots): its
    ''' child texture and the number or colour of that field.
    ''' </summary>
    Friend Function [GetTextureSlot](ByVal slotName As String) As ModelTextureSlot
      If Attribs.RenderContent Is Nothing Then Return Nothing
      ' Without content there is no slot; otherwise the ModelTextureSlot constructor reads the
      ' child and field for this name.
      Return New ModelTextureSlot(Attribs.RenderContent, slotName)
    End Function

    Friend Function [GetTextureSlot](ByVal slotName As String, ByVal colorName As String) As ModelTextureSlot
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim childContent As Rhino.Render.RenderContent = Attribs.RenderContent.FindChild(slotName)
      Dim colorField As Rhino.Render.Fields.Field = Attribs.RenderContent.Fields.GetField(colorName)
      ' The slot is absent only when neither the child nor the colour field exists.
      If colorField Is Nothing AndAlso childContent Is Nothing Then Return Nothing

      ' Color is null when the field is missing; Enabled is False and Amount null when the slot
      ' has no child, and the child reaches ModelRenderTexture through RenderTexture.
      Dim attrs As New ModelTextureSlot.Attributes With _
      {
        .Color = colorField?.GetValue(Of Rhino.Display.Color4f)(),
        .Texture = CType(CType(childContent, Rhino.Render.RenderTexture), ModelRenderTexture),
        .Enabled = If(childContent IsNot Nothing, Attribs.RenderContent.ChildSlotOn(slotName), False),
        .Amount = If(childContent Is Nothing, New Double?, ChildSlotAmount(Attribs.RenderContent, slotName))
      }
      Return CType(attrs, ModelTextureSlot)
    End Function

    Friend Function [GetTextureSlot](ByVal slotName As String, ByVal colorName As String, ByVal numberName As String) As ModelTextureSlot
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim colorField As Rhino.Render.Fields.Field = Attribs.RenderContent.Fields.GetField(colorName)
      Dim numberField As Rhino.Render.Fields.Field = Attribs.RenderContent.Fields.GetField(numberName)
      Dim childContent As Rhino.Render.RenderContent = Attribs.RenderContent.FindChild(slotName)
      ' Nothing only when the colour field, the number field and the child are all absent; each
      ' missing field leaves its value null.
      If colorField Is Nothing AndAlso numberField Is Nothing AndAlso childContent Is Nothing Then Return Nothing

      Dim attrs As New ModelTextureSlot.Attributes With _
      {
        .Color = colorField?.GetValue(Of Rhino.Display.Color4f)(),
        .Number = numberField?.GetValue(Of Double)(),
        .Texture = CType(CType(childContent, Rhino.Render.RenderTexture), ModelRenderTexture),
        .Enabled = If(childContent IsNot Nothing, Attribs.RenderContent.ChildSlotOn(slotName), False),
        .Amount = If(childContent Is Nothing, New Double?, ChildSlotAmount(Attribs.RenderContent, slotName))
      }
      Return CType(attrs, ModelTextureSlot)
    End Function

    ''' <summary>
    ''' Name, notes and tags are taken off the source, null as empty and with trailing line feeds
    ''' trimmed from notes, so notes ending in two line feeds lose both; the copy is cleared of all
    ''' three and detached from its document, so the metadata travels only in the out parameters.
    ''' </summary>
    Protected Friend Shared Function DuplicateContent(Of TContent As Rhino.Render.RenderContent)(ByVal renderContent As TContent, <Runtime.InteropServices.Out> ByRef name As String, <Runtime.InteropServices.Out> ByRef notes As String, <Runtime.InteropServices.Out> ByRef tags As String) As TContent
      name = If(renderContent.Name, String.Empty)
      notes = If(renderContent.Notes, String.Empty).TrimEnd(vbLf(0))
      tags = If(renderContent.Tags, String.Empty)

      ' Only the copy is cleared; the source content keeps its name, notes and tags.
      Dim content As TContent = DirectCast(renderContent.MakeCopy(), TContent)
      content.Name = String.Empty
      content.Notes = String.Empty
      content.Tags = String.Empty
      content.DocumentAssoc = Nothing
      Return content
    End Function

    Friend Overloads Shared Function [FindByName](Of T As Rhino.Render.RenderContent)(ByVal table As IEnumerable(Of T), ByVal name As String) As T
      ' Returns the first non-reference entry whose name matches under ModelContentName.Comparer,
      ' or Nothing when none does.
      Return table.FirstOrDefault(Function(x) Not x.IsReference() AndAlso ModelContentName.Comparer.Equals(x.Name, name))
    End Function

  End Class

End Namespace
