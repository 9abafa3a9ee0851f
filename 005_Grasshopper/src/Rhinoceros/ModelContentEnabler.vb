' Maps each kind of model content to an enabler that identifies it, reads and writes its tracking
' key, and pulls it from or pushes it into a Rhino document. Enablers live in one shared
' dictionary keyed by content type; [Of] resolves an object by walking up its base types, and the
' generic subclass turns the untyped operations into typed overridables with do-nothing defaults.
' TrackInfo is the tracking key, a line-feed-separated record that AuditTrackingInfo has each
' enabler audit across a document's content. ModelContentName wraps a separator-delimited content
' path compared naturally and case-insensitively.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.Caching
Imports System.Runtime.CompilerServices
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Runtime

Namespace Grasshopper.Rhinoceros

    Friend MustInherit Class ModelContentEnabler

#Region "Manifest"

        ''' <summary>
        ''' Shared by every enabler in the process. Keys are content types, and each type can be
        ''' registered only once.
        ''' </summary>
        Private Shared ReadOnly Enablers As New Dictionary(Of Type, ModelContentEnabler)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Dictionary.Add throws ArgumentException when the type already has an enabler, so
        ''' registration is one-shot per type. Returning the enabler lets a caller register and
        ''' store it in one expression.
        ''' </summary>
        Public Shared Function Add(Of TEnabler As ModelContentEnabler)(type As Type, enabler As TEnabler) As TEnabler
            Enablers.Add(type, enabler)
            Return enabler
        End Function

        ''' <summary>
        ''' Tries the object's exact type first, then each base type in turn, and returns the
        ''' nearest registered enabler, or Nothing once the walk reaches Object. Content must not be
        ''' Nothing, since its type is read first.
        ''' </summary>
        Public Shared Function [Of](content As Object) As ModelContentEnabler
            Dim enabler As ModelContentEnabler = Nothing
            Dim type As Type = content.GetType()
            Do While Not Enablers.TryGetValue(type, enabler)
                type = type.BaseType
                If type Is GetType(Object) Then Return Nothing
            Loop
            Return enabler
        End Function

#End Region

#Region "Content"

        ''' <summary>
        ''' The members below take content as Object, and the generic subclass casts it to its
        ''' concrete type. Callers must therefore pair content with the enabler that [Of] returned
        ''' for it.
        ''' </summary>
        Public MustOverride ReadOnly Property ContentType As ContentType

        Public MustOverride Function Id(content As Object) As Guid
        Public MustOverride Sub AuditTrackInfo(content As Object, action As TrackingAction)
        Public MustOverride Sub TrackContent(content As Object, key As String)
        Public MustOverride Function TryGetTrackInfo(content As Object, ByRef key As String) As Boolean
        Public MustOverride Function PullReference(modelContent As IGH_ModelContent, document As RhinoDoc) As Boolean
        Public MustOverride Function PullContent(reference As ModelContentId) As IGH_ModelContent
        Public MustOverride Function PushContent(modelContent As IGH_ModelContent, context As PushContentContext, ByRef contentId As String) As Boolean

        ''' <summary>
        ''' Reads the raw key through the abstract overload and parses it, but accepts it only when
        ''' the id stored in the key equals this content's current Id. A key carried over to a
        ''' different object is therefore rejected.
        ''' </summary>
        Public Function TryGetTrackInfo(content As Object, ByRef info As TrackInfo) As Boolean
            Dim key As String = String.Empty
            If Not Me.TryGetTrackInfo(content, key) Then
                Return False
            End If
            If Not TrackInfo.TryParse(key, info) Then Return False
            Return info.Id = Me.Id(content)
        End Function

        ''' <summary>Name of the user-data entry that holds the tracking key.</summary>
        Public Shared ReadOnly Property TrackingKeyField As String
            Get
                Return TrackInfo.Key
            End Get
        End Property

        ''' <summary>
        ''' Compares the stored key, with its id blanked out, against key while ignoring case; e.g.
        ''' a stored key Walls, 0, 5, empty secondary, some id serializes without the id as "Walls",
        ''' "0", "5", "", "" joined by line feeds, and that is the key that matches.
        ''' </summary>
        Public Function IsContentTracked(content As Object, key As String) As Boolean
            Dim info As New TrackInfo()
            If Not Me.TryGetTrackInfo(content, info) Then Return False
            Return (String.Equals(info.With(Id:=Guid.Empty).ToString(), key, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function CacheName(content As Object) As String
            Dim info As New TrackInfo()
            If Not Me.TryGetTrackInfo(content, info) Then Return Nothing
            ' Nothing means the content carries no valid tracking key. An empty string means it
            ' does, but its cache name fails ModelComponent.IsValidComponentName.
            Return If(ModelComponent.IsValidComponentName(info.CacheName), info.CacheName, String.Empty)
        End Function
        ''' <summary>
        ''' The tracking key stored with content. ToString and Parse use five fields separated by
        ''' line feeds, in the order cache name, branch, index, secondary, id; a negative number or
        ''' an empty id is written as an empty field.
        ''' </summary>
        Public Structure TrackInfo
            Implements IFormattable

            Friend Const v80_Key = "gh-tracking-key"

            Private Shared _Key As String = ".gh-tracking-key" ' ModelComponent.InternalUserDataNamePrefix model manifest 'ModelObject.Attributes.dat'

            Public Shared ReadOnly Empty As TrackInfo

            ''' <summary>
            ''' Unlike a default TrackInfo, whose numbers are 0, Empty marks each number as unset
            ''' with Integer.MinValue. Parse starts from Empty, so absent fields stay unset.
            ''' </summary>
            Shared Sub New()
                Empty.CacheName = Nothing
                Empty.Branch = Integer.MinValue
                Empty.Index = Integer.MinValue
                Empty.Secondary = Integer.MinValue
            End Sub

            Public Shared ReadOnly Property Key As String
                Get
                    Return _Key
                End Get
            End Property

            ''' <summary>
            ''' Returns a changed copy in which any argument left as Nothing keeps the current
            ''' field, so With cannot set CacheName back to Nothing. IsContentTracked passes
            ''' Id:=Guid.Empty to drop the id, because an empty id serializes as an empty field.
            ''' </summary>
            Public Function [With](
                Optional CacheName As String = Nothing,
                Optional Branch As Integer? = Nothing,
                Optional Index As Integer? = Nothing,
                Optional Secondary As Integer? = Nothing,
                Optional Id As Guid? = Nothing
            ) As TrackInfo

                Dim info As TrackInfo = Me
                If CacheName IsNot Nothing Then info.CacheName = CacheName
                If Branch.HasValue Then info.Branch = Branch.Value
                If Index.HasValue Then info.Index = Index.Value
                If Secondary.HasValue Then info.Secondary = Secondary.Value
                If Id.HasValue Then info.Id = Id.Value
                Return info
            End Function

            Public CacheName As String
            Public Branch As Integer
            Public Index As Integer
            Public Secondary As Integer
            Public Id As Guid

            Public Overrides Function ToString() As String
                Return Me.ToString(Nothing, CultureInfo.InvariantCulture)
            End Function

            Private Overloads Function ToString(format As String, formatProvider As IFormatProvider) As String Implements IFormattable.ToString
                ' With no cache name the whole key is the empty string, which is how Empty
                ' serializes.
                If CacheName Is Nothing Then Return String.Empty

                Dim sb As New Text.StringBuilder
                sb.Append(Me.CacheName)
                sb.Append(vbLf)
                ' Negative numbers, including the Integer.MinValue sentinel, write nothing between
                ' separators, so the key always holds exactly four line feeds whenever CacheName
                ' is set.
                If Me.Branch >= 0 Then
                    sb.Append(Me.Branch.ToString(formatProvider))
                End If
                sb.Append(vbLf)
                If Me.Index >= 0 Then
                    sb.Append(Me.Index.ToString(formatProvider))
                End If
                sb.Append(vbLf)
                If Me.Secondary >= 0 Then
                    sb.Append(Me.Secondary.ToString(formatProvider))
                End If
                sb.Append(vbLf)
                If Me.Id <> Guid.Empty Then
                    ' Guid.ToString() uses the "D" format, the same one Parse requires through
                    ' TryParseExact.
                    sb.Append(Me.Id.ToString())
                End If
                Return sb.ToString()
            End Function

            Public Shared Function Parse(s As String) As TrackInfo
                Return TrackInfo.Parse(s, CultureInfo.InvariantCulture)
            End Function

            Public Shared Function TryParse(s As String, ByRef result As TrackInfo) As Boolean
                Return TrackInfo.TryParse(s, CultureInfo.InvariantCulture, result)
            End Function

            ''' <summary>
            ''' Throws only for Nothing. String.Split always yields at least one element, so
            ''' CacheName is always set, to an empty string for empty input.
            ''' </summary>
            Private Shared Function Parse(s As String, provider As IFormatProvider) As TrackInfo
                If (s Is Nothing) Then Throw New ArgumentNullException("s")
                Dim values As String() = s.Split(ControlChars.Lf)
                Dim info As TrackInfo = TrackInfo.Empty
                If (values.Length > 0) Then info.CacheName = values(0)
                ' An empty field (an unset number, as the formatter writes it) or a missing one
                ' keeps the Integer.MinValue from Empty.
                If (values.Length > 1) AndAlso values(1) <> "" Then Integer.TryParse(values(1), NumberStyles.Integer, provider, info.Branch)
                ' As for Branch, a non-empty field that is not an integer ends up 0 rather than
                ' Integer.MinValue, because Integer.TryParse writes 0 when it fails; e.g. an index
                ' field of "x" gives Index 0.
                If (values.Length > 2) AndAlso values(2) <> "" Then Integer.TryParse(values(2), NumberStyles.Integer, provider, info.Index)
                If (values.Length > 3) AndAlso values(3) <> "" Then Integer.TryParse(values(3), NumberStyles.Integer, provider, info.Secondary)
                ' Guid.TryParseExact writes Guid.Empty on failure, so a missing or malformed id
                ' reads as no id. Fields after the fifth are ignored.
                If (values.Length > 4) Then Guid.TryParseExact(values(4), "D", info.Id)
                Return info
            End Function

            ''' <summary>
            ''' Parse fails only for Nothing, since the numeric and id fields use TryParse forms.
            ''' This method therefore returns False only for a null key, and it leaves Empty in
            ''' result.
            ''' </summary>
            Private Shared Function TryParse(s As String, provider As IFormatProvider, ByRef result As TrackInfo) As Boolean
                Try
                    result = TrackInfo.Parse(s, provider)
                    Return True
                Catch
                    result = TrackInfo.Empty
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Wraps a cache name made up solely of colon-separated GUIDs in braces, so
            ''' "&lt;guid1&gt;:&lt;guid2&gt;" becomes "{&lt;guid1&gt;:&lt;guid2&gt;}", and
            ''' re-serializes the key. Any other name, including an empty one, or a null value is
            ''' returned unchanged.
            ''' </summary>
            Friend Shared Function AuditString(value As String) As String
                Dim info As TrackInfo = Nothing
                If Not TrackInfo.TryParse(value, info) Then Return value
                Dim name As String = info.CacheName
                If name.Split(":"c).Any(Function(x) Not Guid.TryParse(x, Nothing)) Then Return value
                info.CacheName = $"{{{name}}}"
                Return info.ToString()
            End Function

        End Structure

        ''' <summary>
        ''' Flag values, so actions combine; e.g. Purge Or Delete is 6. How each flag is handled is
        ''' left to each enabler's SubAuditTrackInfo.
        ''' </summary>
        <Flags()>
        Public Enum TrackingAction
            Audit = 1
            Purge = 2
            Delete = 4
        End Enum

        ''' <summary>
        ''' Each item is audited on its own. An exception is reported through
        ''' HostUtils.ExceptionReport and the loop moves on, so one failing item does not stop the
        ''' rest.
        ''' </summary>
        Public Shared Sub AuditTrackingInfo(document As RhinoDoc, Optional action As TrackingAction = TrackingAction.Audit)
            For Each kv In Collect(document)
                Try
                    kv.Key.AuditTrackInfo(kv.Value, action)
                Catch ex As Exception
                    HostUtils.ExceptionReport(ex)
                End Try
            Next
        End Sub

        Private Shared Iterator Function Collect(document As RhinoDoc) As IEnumerable(Of KeyValuePair(Of ModelContentEnabler, Object))
            ' Gathers content from the ModelComponent, RenderContent and RhinoView enabler
            ' collections and builds the whole list before the first yield. The audit therefore
            ' runs over a snapshot, not over live document collections.
            Dim list As List(Of Object) = ModelComponentContent.ModelContentEnabler(Of ModelComponentContent, ModelComponent).Collect(document) _
                .Concat(Render.ModelRenderContent.ModelContentEnabler(Of Render.ModelRenderContent, Rhino.Render.RenderContent).Collect(document) _
                        ).Concat(Display.ModelViewport.ModelContentEnabler(Of Display.ModelViewport, Rhino.Display.RhinoView).Collect(document)).ToList()
            For Each item In list
                ' Each item is paired with the enabler registered for its type or its nearest base
                ' type. The key is Nothing when no enabler is registered.
                Yield New KeyValuePair(Of ModelContentEnabler, Object)(ModelContentEnabler.[Of](item), item)
            Next
        End Function

#End Region

    End Class

    Public Class ModelContentEnablerLoader
        Inherits GH_AssemblyPriority

        ''' <summary>
        ''' Reading ContentType from each shared enabler forces shared initialization of the class
        ''' that declares it, during priority loading. The value in type is overwritten each time
        ''' and never used. A ModelManifest synchronized scope is then opened and closed with an
        ''' empty body.
        ''' </summary>
        Public Overrides Function PriorityLoad() As GH_LoadingInstruction
            'content enablers
            Dim type = ModelComponentContent.SharedContentEnabler.ContentType
            type = Model.ModelObject.SharedContentEnabler.ContentType
            type = Model.ModelObject.SharedLightEnabler.ContentType
            type = Model.ModelInstanceDefinition.SharedContentEnabler.ContentType
            type = Model.ModelLayer.SharedContentEnabler.ContentType
            type = Annotations.ModelAnnotationStyle.SharedContentEnabler.ContentType
            type = Drafting.ModelLinetype.SharedContentEnabler.ContentType
            type = Drafting.ModelHatchPattern.SharedContentEnabler.ContentType
            type = Model.ModelEarthAnchorPoint.SharedContentEnabler.ContentType
            type = Render.ModelRenderContent.SharedContentEnabler.ContentType
            type = Render.ModelRenderMaterial.SharedContentEnabler.ContentType
            type = Render.ModelRenderTexture.SharedContentEnabler.ContentType
            type = Render.ModelRenderEnvironment.SharedContentEnabler.ContentType
            type = Render.ModelRenderSun.SharedContentEnabler.ContentType
            type = Render.ModelRenderSkylight.SharedContentEnabler.ContentType
            type = Display.ModelStandardViewport.SharedContentEnabler.ContentType
            type = Display.ModelPageViewport.SharedContentEnabler.ContentType

            'model manifest
            Using ModelManifest.SynchronizedScope(False)
            End Using

            Return GH_LoadingInstruction.Proceed
        End Function

    End Class

    ''' <summary>
    ''' Typed base for enablers. Each public member is sealed and casts its argument with DirectCast
    ''' before calling a protected Sub member, so a subclass overrides only the typed members it
    ''' supports, and content of the wrong type throws InvalidCastException.
    ''' </summary>
    Friend MustInherit Class ModelContentEnabler(Of TModelContent As IGH_ModelContent, TContent As Class)
        Inherits ModelContentEnabler

        ''' <summary>
        ''' The only member a subclass must supply. Id depends on it, and so does TryGetTrackInfo's
        ''' id check.
        ''' </summary>
        Protected MustOverride Function SubId(content As TContent) As Guid

        Protected Sub New()
        End Sub

        Public NotOverridable Overrides Function Id(content As Object) As Guid
            Return Me.SubId(DirectCast(content, TContent))
        End Function

        Public NotOverridable Overrides Sub AuditTrackInfo(content As Object, action As TrackingAction)
            Me.SubAuditTrackInfo(DirectCast(content, TContent), action)
        End Sub

        ''' <summary>
        ''' By default, auditing does nothing.
        ''' </summary>
        Protected Overridable Sub SubAuditTrackInfo(content As TContent, action As TrackingAction)
        End Sub

        Public NotOverridable Overrides Sub TrackContent(content As Object, key As String)
            Me.SubTrackContent(DirectCast(content, TContent), key)
        End Sub

        Protected Overridable Sub SubTrackContent(content As TContent, key As String)
        End Sub

        Public NotOverridable Overrides Function TryGetTrackInfo(content As Object, ByRef key As String) As Boolean
            Return Me.SubTryGetTrackInfo(DirectCast(content, TContent), key)
        End Function

        ''' <summary>
        ''' These defaults return Nothing, which for Boolean is False: no tracking key and no pulled
        ''' reference.
        ''' </summary>
        Protected Overridable Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
            Return Nothing
        End Function

        Public NotOverridable Overrides Function PullReference(modelContent As IGH_ModelContent, document As RhinoDoc) As Boolean
            Return Me.SubPullReference(DirectCast(modelContent, TModelContent), document)
        End Function

        Protected Overridable Function SubPullReference(modelContent As TModelContent, document As RhinoDoc) As Boolean
            Return Nothing
        End Function

        Public NotOverridable Overrides Function PullContent(id As ModelContentId) As IGH_ModelContent
            ' PullContent needs no cast, because it receives only a reference.
            Return Me.SubPullContent(id)
        End Function

        Protected Overridable Function SubPullContent(reference As ModelContentId) As TModelContent
            Return Nothing
        End Function

        Public NotOverridable Overrides Function PushContent(modelContent As IGH_ModelContent, context As PushContentContext, ByRef contentId As String) As Boolean
            Return Me.SubPushContent(DirectCast(modelContent, TModelContent), context, contentId)
        End Function

        Protected Overridable Function SubPushContent(modelContent As TModelContent, context As PushContentContext, ByRef contentId As String) As Boolean
            ' By default, a push reports failure with no content id.
            contentId = Nothing
            Return Nothing
        End Function

    End Class

    '''<exclude />
    <DebuggerDisplay("{Path}")>
    Public Structure ModelContentName
        Implements IEquatable(Of ModelContentName)
        Implements IComparable(Of ModelContentName)
        Implements IComparable

        ''' <summary>
        ''' A Path of Nothing is the default, unset name, and an empty Path is Empty. IsDefault,
        ''' IsEmpty and IsDefaultOrEmpty tell them apart.
        ''' </summary>
        Public Shared ReadOnly Empty As New ModelContentName(String.Empty)
        ''' <summary>
        ''' Every equality, ordering and hash goes through this comparer, which wraps an
        ''' invariant-culture, case-insensitive comparer in NaturalStringComparer, so names that
        ''' differ only in case are equal.
        ''' </summary>
        Public Shared ReadOnly Comparer As StringComparer = New NaturalStringComparer(StringComparer.InvariantCultureIgnoreCase)

        Public Shared ReadOnly Property Separator As String = ModelComponent.NamePathSeparator
        Friend Shared ReadOnly Property Separators As String() = {Separator}

        ''' <summary>
        ''' For a path Doors&lt;sep&gt;Interior the parent is Doors. A path without a separator has
        ''' Empty as its parent, and a default name has the default as its parent.
        ''' </summary>
        Public Readonly Property Parent As ModelContentName
            Get
                If Me.Path Is Nothing Then Return Nothing
                Dim index As Integer = Me.Path.LastIndexOf(Separator)
                If index < 0 Then Return ModelContentName.Empty
                Return New ModelContentName(Path.Substring(0, index))
            End Get
        End Property

        ''' <summary>
        ''' The part after the last separator. A name without a separator is its own stem.
        ''' </summary>
        Public Readonly Property Stem As ModelContentName
            Get
                If Me.Path Is Nothing Then Return Nothing
                Dim index As Integer = Me.Path.LastIndexOf(Separator)
                If index < 0 Then Return Me
                Return New ModelContentName(Path.Substring(index + Separator.Length, Path.Length - index - Separator.Length))
            End Get
        End Property

        Private ReadOnly Path As String

        Public Function Split() As String()
            ' Returns Nothing for a default name. Empty segments are kept, so a leading or doubled
            ' separator yields empty strings.
            Return Me.Path?.Split(Separators, StringSplitOptions.None)
        End Function

        Public Overrides Function ToString() As String
            Return Me.Path
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The hash comes from Comparer, so it agrees with Equals; a default name hashes to 0.
            If Me.Path Is Nothing Then Return 0
            Return ModelContentName.Comparer.GetHashCode(Me.Path)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is ModelContentName Then Return Me.Equals(CType(obj, ModelContentName))
            If TypeOf obj Is String Then
                Try
                    ' Strings go through the widening conversion, which trims, so " Walls " equals
                    ' Walls here. The = operators that take a String operand compare that string
                    ' untrimmed.
                    Return Me.Equals(CType(DirectCast(obj, String), ModelContentName))
                Catch
                End Try
            End If
            Return False
        End Function

        Public Overloads Function Equals(other As ModelContentName) As Boolean Implements IEquatable(Of ModelContentName).Equals
            Return ModelContentName.Comparer.Equals(Me.Path, other.Path)
        End Function

        Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is ModelContentName Then Return Me.CompareTo(CType(obj, ModelContentName))
            If TypeOf obj Is String Then Return Me.CompareTo(CType(DirectCast(obj, String), ModelContentName))
            ' Any argument other than a name or a string throws ArgumentException.
            Throw New ArgumentException()
        End Function

        Public Overloads Function CompareTo(other As ModelContentName) As Integer Implements IComparable(Of ModelContentName).CompareTo
            Return ModelContentName.Comparer.Compare(Me.Path, other.Path)
        End Function

        Private Sub New(value As String)
            Me.New()
            Me.Path = value
        End Sub

        ''' <summary>
        ''' Strips prefix when name starts with it, ignoring case, then any spaces and one ':' or
        ''' '::' after it; e.g. "Block::Walls" with prefix "Block" gives "Walls". A name equal in
        ''' length to the prefix, or not starting with it, is returned unchanged.
        ''' </summary>
        Private Shared Function SkipPrefix(name As String, prefix As String) As String
            If prefix Is Nothing Then Return name
            If Not name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return name

            If prefix.Length = name.Length Then Return name
            name = name.Substring(prefix.Length).TrimStart(" "c)
            If name.StartsWith("::") Then
                name = name.Substring(2).TrimStart(" "c)
            ElseIf name(0) = ":" Then
                name = name.Substring(1).TrimStart(" "c)
            End If
            Return name
        End Function

        ''' <summary>
        ''' When the parent is found through the layer's document, the path is rebuilt from the
        ''' parent's FullPath, the separator and this layer's Name. Otherwise the layer's own
        ''' FullPath is used, as for a root layer or a layer with no document.
        ''' </summary>
        Private Shared Function FullPath(layer As Rhino.DocObjects.Layer) As String
            Dim parentId As Guid = layer.ParentLayerId
            If parentId <> Guid.Empty Then
                Dim document As RhinoDoc = layer.Document
                Dim parentLayer As Rhino.DocObjects.Layer = document?.Layers.FindId(parentId)
                If parentLayer IsNot Nothing Then
                    Return $"{parentLayer.FullPath}{ModelComponent.NamePathSeparator}{layer.Name}"
                End If
            End If
            Return layer.FullPath
        End Function

        ''' <summary>
        ''' For a component inside an instance definition, the prefix is the full path of the root
        ''' layer with the same definition serial number, and it is stripped from the name. Such a
        ''' component with no document gives the default name, and any exception gives Empty.
        ''' </summary>
        Friend Shared Function From(component As ModelComponent) As ModelContentName
            Try
                ' Compute component names that are relative to the owning instance definition.
                Dim idefSerialNumber As UInt32 = component.InstanceDefinitionModelSerialNumber
                Dim prefix As String = Nothing
                If idefSerialNumber <> 0 Then
                    Dim document As RhinoDoc = component.Document
                    If document Is Nothing Then
                        Return Nothing
                    End If
                    For Each layer As DocObjects.Layer In document.Layers
                        If layer.ParentLayerId <> Guid.Empty Then Continue For
                        If layer.InstanceDefinitionModelSerialNumber <> idefSerialNumber Then Continue For
                        prefix = layer.FullPath
                        Exit For
                    Next
                End If
                Select Case component.ComponentType
                    Case ModelComponentType.RenderMaterial
                        ' Render materials keep their plain name, with no prefix stripping.
                        Return New ModelContentName(If(component.Name, String.Empty))
                    Case ModelComponentType.Layer
                        Return SkipPrefix(FullPath(DirectCast(component, DocObjects.Layer)), prefix)
                    Case Else
                        ' The String result becomes a ModelContentName through the trimming
                        ' widening operator.
                        Return SkipPrefix(If(component.Name, String.Empty), prefix)
                End Select
            Catch
                Return ModelContentName.Empty
            End Try
        End Function

        Public ReadOnly Property IsDefault As Boolean
            Get
                Return Path Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Path IsNot Nothing AndAlso Path.Length = 0
            End Get
        End Property
        Public ReadOnly Property IsDefaultOrEmpty As Boolean
            Get
                Return Path Is Nothing OrElse Path.Length = 0
            End Get
        End Property

        ''' <summary>
        ''' Nothing gives the default name, no arguments give Empty and one argument gives itself.
        ''' Otherwise default and empty names are dropped from every position but the last, and the
        ''' rest are joined with Separator; e.g. Combine(Empty, Doors, Interior) gives
        ''' Doors&lt;sep&gt;Interior.
        ''' </summary>
        Public Shared Function Combine(ParamArray paths As ModelContentName()) As ModelContentName
            If paths Is Nothing Then Return Nothing
            If paths.Length = 0 Then Return ModelContentName.Empty
            If paths.Length = 1 Then Return paths(0)

            Return CType(String.Join(Separator, paths.Take(paths.Length - 1).Where(Function(x) Not x.IsDefaultOrEmpty).Append(paths(paths.Length - 1))), ModelContentName)
        End Function

        Friend Function StartsWith(other As ModelContentName) As Boolean
            ' True only for strict descendants: the path must continue with "::" after other, so a
            ' name does not start with itself. A default name never starts with anything.
            Return If(Path?.StartsWith($"{other}::"), False)
        End Function

        Public Shared Widening Operator CType(value As String) As ModelContentName
            ' Trims surrounding whitespace. Nothing stays Nothing, which gives the default name.
            Return New ModelContentName(value?.Trim())
        End Operator
        Public Shared Widening Operator CType(value As ModelContentName) As String
            Return value.Path
        End Operator

        Public Shared Operator =(left As ModelContentName, right As ModelContentName) As Boolean
            Return ModelContentName.Comparer.Equals(left.Path, right.Path)
        End Operator
        Public Shared Operator <>(left As ModelContentName, right As ModelContentName) As Boolean
            Return Not ModelContentName.Comparer.Equals(left.Path, right.Path)
        End Operator
        Public Shared Operator =(left As String, right As ModelContentName) As Boolean
            Return ModelContentName.Comparer.Equals(left, right.Path)
        End Operator
        Public Shared Operator <>(left As String, right As ModelContentName) As Boolean
            Return Not ModelContentName.Comparer.Equals(left, right.Path)
        End Operator
        Public Shared Operator =(left As ModelContentName, right As String) As Boolean
            Return ModelContentName.Comparer.Equals(left.Path, right)
        End Operator
        Public Shared Operator <>(left As ModelContentName, right As String) As Boolean
            Return Not ModelContentName.Comparer.Equals(left.Path, right)
        End Operator

        Public Shared Operator /(left As ModelContentName, right As ModelContentName) As ModelContentName
            ' Joins two names the way Combine does, so an empty or default left side is dropped.
            Return ModelContentName.Combine(left, right)
        End Operator
        Public Shared Operator Not(value As ModelContentName) As ModelContentName
            ' Not yields the parent; e.g. Not applied to Doors<sep>Interior gives Doors.
            Return value.Parent
        End Operator

    End Structure

End Namespace
