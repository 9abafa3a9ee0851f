' Wraps a Rhino block (instance) definition as Grasshopper model content whose data lives in the
' nested Attributes class: name, layer text, member objects, units, URL data, file path and update
' type. Instances come from a document index, a Rhino InstanceDefinition, an attributes object or
' a path string, and Cast tries those sources in that order. Validity needs a non-null layer and a
' non-null object list on top of the base checks. Preview, baking and reference collection do
' nothing beyond enabling content tracking, while pushing to a document goes through the nested
' ModelContentEnabler, which calls PushReference and uses the pushed definition's name as the
' external id.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Equivalence
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' Rhino model block definition.
  ''' </summary>
  <Kernel.Types.TypeName("Model Block Definition")>
  <Kernel.Types.TypeDescription("Rhino model block definition")>
  Partial Public NotInheritable Class ModelInstanceDefinition
    Inherits ModelComponentContent
    Implements Kernel.IGH_BakeAwareData
    Implements Kernel.IGH_PreviewData
    Implements Kernel.IGH_PreviewMeshData

    ''' <summary>
    ''' Returns the stored attributes typed as this class's Attributes, through the Attribs cast
    ''' below.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return CType(Me.Attribs, Attributes)
    End Function

    ''' <summary>
    ''' Reinterprets the base _attributes field; CType on a class type throws InvalidCastException
    ''' if the stored object is some other Attributes type.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return CType(Me._attributes, Attributes)
      End Get
      Set(ByVal value As Attributes)
        Me._attributes = value
      End Set
    End Property

    ''' <summary>
    ''' The shared default is created on the first read and then returned for every instance of this
    ''' class.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        If ModelInstanceDefinition._defaultAttributes Is Nothing Then
          ModelInstanceDefinition._defaultAttributes = New Attributes
        End If
        Return ModelInstanceDefinition._defaultAttributes
      End Get
    End Property
    Private Shared _defaultAttributes As Attributes

#Region "model data"
    ''' <summary>
    ''' Unions the box of every non-null member under xform, starting from BoundingBox.Empty, so a
    ''' null list, an empty list or one holding only Nothing entries gives an empty box; members
    ''' spanning x 0..1 and x 3..4 give x 0..4.
    ''' </summary>
    Public Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      Dim result = Rhino.Geometry.BoundingBox.Empty
      If Me.Attribs.Objects IsNot Nothing Then
        For Each item In Me.Attribs.Objects
          If item IsNot Nothing Then
            result.Union(item.GetBoundingBox(xform))
          End If
        Next
      End If
      Return result
    End Function

    <Browsable(False)>
    Public ReadOnly Property BoundingBox As Rhino.Geometry.BoundingBox
      Get
        ' Uses the identity transform, so this is the untransformed union computed by
        ' GetBoundingBox.
        Return Me.GetBoundingBox(Rhino.Geometry.Transform.Identity)
      End Get
    End Property

    Friend ReadOnly Property Layer As String
      Get
        Return Me.Attribs.Layer
      End Get
    End Property

    Public ReadOnly Property Objects As IReadOnlyList(Of ModelObject)
      Get
        Return Me.Attribs.Objects
      End Get
    End Property

    Friend ReadOnly Property Units As ModelUnitSystem.Value?
      Get
        Return Me.Attribs.Units
      End Get
    End Property

    ''' <summary>
    ''' xform is set to Transform.Unset first so every False return still leaves a defined value; a
    ''' valid definition in any space other than ActiveSpace.None gets True and the identity
    ''' transform.
    ''' </summary>
    Friend Function HasModelTransform(ByVal space As Rhino.DocObjects.ActiveSpace, ByVal document As Rhino.RhinoDoc, ByRef xform As Rhino.Geometry.Transform) As Boolean
      xform = Rhino.Geometry.Transform.Unset
      If Not Me.IsValid Then
        Return False
      End If

      If space = Rhino.DocObjects.ActiveSpace.None Then
        Return False
      End If
      xform = Rhino.Geometry.Transform.Identity
      Return True
    End Function

    Public ReadOnly Property Url As String
      Get
        Return Me.Attribs.Url
      End Get
    End Property

    Public ReadOnly Property UrlDescription As String
      Get
        Return Me.Attribs.UrlDescription
      End Get
    End Property

    Public ReadOnly Property FilePath As String
      Get
        Return Me.Attribs.FilePath
      End Get
    End Property

    Public ReadOnly Property UpdateType As Rhino.DocObjects.InstanceDefinitionUpdateType?
      Get
        Return Me.Attribs.UpdateType
      End Get
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Both checks only test for Nothing: a definition built by Attributes.From gets
        ' String.Empty as its layer and passes, while Unset leaves Layer as Nothing and fails.
        Return MyBase.IsValid AndAlso Me.Attribs.Layer IsNot Nothing _
                 AndAlso Me.Attribs.Objects IsNot Nothing
      End Get
    End Property

    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' Each failing check appends its own line to the base text, so a definition missing both
        ' layer and objects gets two extra lines.
        Dim result = MyBase.IsValidWhyNot
        If Me.Attribs.Layer Is Nothing Then
          result += vbLf + "(invalid layer)"
        End If

        If Me.Attribs.Objects Is Nothing Then
          result += vbLf + "(invalid objects)"
        End If

        Return result
      End Get
    End Property

    ''' <summary>
    ''' Tracking is enabled on the Rhino definition before it is wrapped; the index goes straight to
    ''' the document's definition table with no range check here.
    ''' </summary>
    Friend Shared Function FromIndex(ByVal document As Rhino.RhinoDoc, ByVal index As Integer) As ModelInstanceDefinition
      Dim idef = document.InstanceDefinitions(index)
      ModelContent.EnableContentTracking(idef, document)
      Return New ModelInstanceDefinition(Attributes.From(idef, document))
    End Function

    ''' <summary>
    ''' Phantom, Default and Unset each build a new empty definition on every read, so callers never
    ''' share one instance.
    ''' </summary>
    Friend Shared ReadOnly Property Phantom As ModelInstanceDefinition
      Get
        Return ModelInstanceDefinition.Unset
      End Get
    End Property

    Friend Shared ReadOnly Property [Default] As ModelInstanceDefinition
      Get
        Return ModelInstanceDefinition.Unset
      End Get
    End Property

    Public Shared ReadOnly Property Unset As ModelInstanceDefinition
      Get
        Return New ModelInstanceDefinition(New Attributes())
      End Get
    End Property

    ''' <summary>
    ''' Builds a fresh definition on each read, with layer text "Plane" and two members: a unit line
    ''' from the origin along +X and a unit circle in the world XY plane.
    ''' </summary>
    Friend Shared ReadOnly Property Plane As ModelInstanceDefinition
      Get
        Dim definitionAttributes As New Attributes

        definitionAttributes.Layer = "Plane"
        definitionAttributes.Objects = {
          ModelObject.Cast(New Rhino.Geometry.LineCurve(Rhino.Geometry.Point3d.Origin, New Rhino.Geometry.Point3d(1, 0, 0))),
          ModelObject.Cast(New Rhino.Geometry.ArcCurve(New Rhino.Geometry.Circle(Rhino.Geometry.Plane.WorldXY, 1)))
        }

        Return New ModelInstanceDefinition(definitionAttributes)
      End Get
    End Property

    Public Shared Widening Operator CType(ByVal modelAttributes As Attributes) As ModelInstanceDefinition
      If modelAttributes Is Nothing Then
        Return Nothing
      End If
      Return New ModelInstanceDefinition(modelAttributes)
    End Operator

    ''' <summary>
    ''' A blank or whitespace path gives Unset, but a non-blank path that the Attributes conversion
    ''' rejects gives Nothing, because that conversion returns Nothing and the Attributes operator
    ''' above maps Nothing to Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal path As String) As ModelInstanceDefinition
      If String.IsNullOrWhiteSpace(path) Then
        Return ModelInstanceDefinition.Unset
      End If
      Return CType(CType(path, Attributes), ModelInstanceDefinition)
    End Operator

    ''' <summary>
    ''' No document is passed to Attributes.From on this path.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal instanceDefinition As Rhino.DocObjects.InstanceDefinition) As ModelInstanceDefinition
      If instanceDefinition Is Nothing Then
        Return Nothing
      End If
      Return New ModelInstanceDefinition(Attributes.From(instanceDefinition))
    End Operator

    ''' <summary>
    ''' The String test uses T.IsAssignableFrom(String), so a request for Object also receives the
    ''' name text; the ModelContentName branch is reached only for types that String does not
    ''' satisfy.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(String)) Then
        target = CType(CObj(Me.Attribs.Name.ToString()), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(ModelContentName)) Then
        target = CType(CObj(Me.Attribs.Name), T)
        Return True
      End If
      target = Nothing
      Return False
    End Function

    ''' <summary>
    ''' Tries an existing ModelInstanceDefinition, then a Rhino InstanceDefinition, then a path
    ''' string; any other input, including Nothing, gives Nothing.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelInstanceDefinition
      Dim definition = TryCast(source, ModelInstanceDefinition)
      If definition IsNot Nothing Then
        Return definition
      End If

      Dim instanceDefinition = TryCast(source, Rhino.DocObjects.InstanceDefinition)
      If instanceDefinition IsNot Nothing Then
        Return CType(instanceDefinition, ModelInstanceDefinition)
      End If

      Dim path = TryCast(source, String)
      If path IsNot Nothing Then
        Return CType(path, ModelInstanceDefinition)
      End If

      Return Nothing
    End Function

#End Region

#Region "preview"
#Region "IGH_PreviewData"
    Private ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements Kernel.IGH_PreviewData.ClippingBox
      Get
        ' An empty clipping box together with no-op wire and mesh drawing means this data draws
        ' nothing in the viewport.
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property
    Private Sub DrawViewportWires(ByVal args As Kernel.GH_PreviewWireArgs) Implements Kernel.IGH_PreviewData.DrawViewportWires
      Return
    End Sub
    Private Sub DrawViewportMeshes(ByVal args As Kernel.GH_PreviewMeshArgs) Implements Kernel.IGH_PreviewData.DrawViewportMeshes
      Return
    End Sub
#End Region
#Region "IGH_PreviewMeshData"
    ''' <summary>
    ''' Enables content tracking for this definition as a side effect and returns a one-element
    ''' array holding an empty mesh.
    ''' </summary>
    Private Function GetPreviewMeshes() As Rhino.Geometry.Mesh() Implements Kernel.IGH_PreviewMeshData.GetPreviewMeshes
      ModelContent.EnableContentTracking(Me)
      Return New Rhino.Geometry.Mesh() {New Rhino.Geometry.Mesh()}
    End Function

    Private Sub DestroyPreviewMeshes() Implements Kernel.IGH_PreviewMeshData.DestroyPreviewMeshes
      Return
    End Sub
#End Region
#End Region

#Region "baking"
    ''' <summary>
    ''' Baking adds nothing: obj_guid is Guid.Empty and the result is False on every call.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      obj_guid = Guid.Empty
      Return False
    End Function
#End Region

#Region "model tracking"
    ''' <summary>
    ''' Adds nothing to the set, so a definition reports no referenced content.
    ''' </summary>
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
      Return
    End Sub

    ''' <summary>
    ''' The AndAlso chain stops at the first failure: a Nothing value, a failed PushContent or a
    ''' content id the context does not report as pushed all give Nothing; only the last step fills
    ''' reference.
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As ModelInstanceDefinition) As Rhino.DocObjects.InstanceDefinition
      Dim reference As Rhino.DocObjects.InstanceDefinition = Nothing
      If value IsNot Nothing _
         AndAlso value.PushContent(context) _
         AndAlso context.IsPushed(value.ContentId, reference) Then
        Return reference
      End If
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        ' A new enabler is created on each read.
        Return New ModelContentEnabler
      End Get
    End Property
#End Region

#Region "Attributes"
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Produces the name followed by " Geom" and " Layer", each with a bracketed value only when
      ''' that field is non-null; three objects on layer "Plane" give the tail " Geom[3]
      ''' Layer[Plane]".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim separator = " "
        Dim builder As New Text.StringBuilder

        ModelComponentName.StringAppendName(Me.Name, builder)

        builder.Append(separator).Append("Geom")
        If Me.Objects IsNot Nothing Then
          builder.Append("["c).Append(Me.Objects.Count).Append("]")
        End If

        builder.Append(separator).Append("Layer")
        If Me.Layer IsNot Nothing Then
          builder.Append("["c).Append(Me.Layer).Append("]")
        End If

        Dim result = builder.ToString()
        Return result
      End Function

      Friend Property Layer As String

      Public Property Objects As IReadOnlyList(Of ModelObject)

      Public Property Units As ModelUnitSystem.Value?

      Public Property Url As String
      Public Property UrlDescription As String
      Public Property FilePath As String
      Public Property UpdateType As Rhino.DocObjects.InstanceDefinitionUpdateType?

#Region "object"
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Hash and Equals below cover the same seven fields on top of the base, so equal
        ' attributes give equal hashes.
        Return ModelObjectReference.CombineHash(MyBase.GetHashCode(comparer),
          Me.Layer,
          Me.Objects,
          Me.Units,
          Me.Url,
          Me.UrlDescription,
          Me.FilePath,
          Me.UpdateType
        )
      End Function
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' When other is not this Attributes type, every TryCast gives Nothing and each field is
        ' compared against Nothing.
        Return MyBase.Equals(other, comparer) _
          AndAlso comparer.Equals(Me.Layer, TryCast(other, ModelInstanceDefinition.Attributes)?.Layer) _
          AndAlso comparer.Equals(Me.Objects, TryCast(other, ModelInstanceDefinition.Attributes)?.Objects) _
          AndAlso comparer.Equals(Me.Units, TryCast(other, ModelInstanceDefinition.Attributes)?.Units) _
          AndAlso comparer.Equals(Me.Url, TryCast(other, ModelInstanceDefinition.Attributes)?.Url) _
          AndAlso comparer.Equals(Me.UrlDescription, TryCast(other, ModelInstanceDefinition.Attributes)?.UrlDescription) _
          AndAlso comparer.Equals(Me.FilePath, TryCast(other, ModelInstanceDefinition.Attributes)?.FilePath) _
          AndAlso comparer.Equals(Me.UpdateType, TryCast(other, ModelInstanceDefinition.Attributes)?.UpdateType)
      End Function

      ''' <summary>
      ''' IEquatable equality is the equivalence test under EquivalenceComparer.Default, not the
      ''' comparer-based Equals above.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparer.Default)
      End Function

      Friend Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        ' Compares name, layer, objects, units, URL, URL description, file path and update type in
        ' that order, stopping at the first mismatch.
        Return Me.NameEquiv(other, comparer) _
          AndAlso Me.LayerEquiv(other, comparer) _
          AndAlso Me.ObjectsEquiv(other, comparer) _
          AndAlso Me.UnitsEquiv(other, comparer) _
          AndAlso Me.UrlEquiv(other, comparer) _
          AndAlso Me.UrlDescriptionEquiv(other, comparer) _
          AndAlso Me.FilePathEquiv(other, comparer) _
          AndAlso Me.UpdateTypeEquiv(other, comparer)
      End Function
      Private Function NameEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Name, other.Name)
      End Function
      Private Function ObjectsEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Objects, other.Objects)
      End Function
      Private Function UnitsEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Units, other.Units)
      End Function
      Private Function LayerEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Layer, other.Layer)
      End Function
      Private Function UrlEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Url, other.Url)
      End Function
      Private Function UrlDescriptionEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.UrlDescription, other.UrlDescription)
      End Function
      Private Function FilePathEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.FilePath, other.FilePath)
      End Function
      Private Function UpdateTypeEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.UpdateType, other.UpdateType)
      End Function
#End Region

      Public Overrides Function ToModelData() As ModelData
        Return New ModelInstanceDefinition(Me)
      End Function

      ''' <summary>
      ''' Blank text gives Nothing; any exception from SetPath or SetKind is caught and also turns
      ''' into Nothing, so callers see no error.
      ''' </summary>
      Public Shared Widening Operator CType(ByVal path As String) As Attributes
        If String.IsNullOrWhiteSpace(path) Then
          Return Nothing
        End If
        Try
          Dim result As New Attributes()
          result.SetPath(path)
          result.SetKind(ModelComponentKind.InstanceDefinition)
          Return result
        Catch
          Return Nothing
        End Try
      End Operator

      ''' <summary>
      ''' Name and update type come from the Rhino definition, and the layer is String.Empty so the
      ''' layer test in IsValid passes. Each member goes through the ModelObject conversion; if
      ''' GetObjects returns Nothing the list stays Nothing and the definition is invalid.
      ''' </summary>
      Friend Shared Function From(instanceDefinition As Rhino.DocObjects.InstanceDefinition, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        Dim result As New Attributes()
        result.SetKind(ModelComponentKind.InstanceDefinition)

        result.Name = instanceDefinition.Name
        result.Layer = String.Empty
        result.UpdateType = instanceDefinition.UpdateType

        result.Objects = instanceDefinition.GetObjects() _
          ?.Select(Function(o) CType(o, ModelObject)) _
          ?.ToArray()

        Return result
      End Function

      ''' <summary>
      ''' Marks the result as a component table of instance definitions with component index -1, and
      ''' sets no other field.
      ''' </summary>
      Friend Shared Function From(document As Rhino.RhinoDoc) As Attributes
        Dim result As New Attributes()

        result.SetKind(ModelComponentKind.ComponentTable)
        result.SetComponentIndex(ModelComponentKind.InstanceDefinition, -1)

        Return result
      End Function

      ''' <summary>
      ''' Under the target's _syncRoot lock, the target's attributes are cleared, its component info
      ''' is set from this instance's text, and only then is this instance assigned, so the three
      ''' steps don't interleave with other code that locks the same object.
      ''' </summary>
      Friend Sub CopyContent(ByVal other As ModelInstanceDefinition)
        If other Is Nothing Then
          Throw New ArgumentNullException(NameOf(other))
        End If
        SyncLock other._syncRoot
          other.Attribs = Nothing
          other.SetComponentInfo(ModelComponentKind.InstanceDefinition, Me.ToString())
          other.Attribs = Me
        End SyncLock
      End Sub

#Region "ModelContent"
      ''' <summary>
      ''' The instance itself is returned as its frozen form.
      ''' </summary>
      Friend Overrides Function AsFrozen() As ModelContent.Attributes
        Return Me
      End Function
#End Region

    End Class
#End Region

#Region "ModelContentTracker"
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelInstanceDefinition, Rhino.DocObjects.InstanceDefinition)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.InstanceDefinition
        End Get
      End Property

      ''' <summary>
      ''' The pushed Rhino definition's name becomes the external id; a failed push or a blank name
      ''' gives False.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelInstanceDefinition, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean

        externalId = ModelInstanceDefinition.PushReference(context, modelContent)?.Name
        Return Not String.IsNullOrWhiteSpace(externalId)

      End Function

    End Class
#End Region

  End Class
End Namespace
