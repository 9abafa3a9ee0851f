' Wraps a Rhino document object as Grasshopper model content, with the nested Attributes class
' holding its geometry goo, frame, URL, layer, visibility, display, drafting, render and
' section-style settings. ToEffectiveAttributes resolves unset or by-layer settings by copying the
' attributes and filling gaps from the object's own values, then from a chain of parent objects,
' then from the effective layer. Objects are made from Rhino objects, from attributes, or from any
' value GH_Convert can turn into geometric goo. Viewport preview and render hooks draw nothing,
' baking adds the raw geometry to a document, and pushing goes through the nested enablers, where
' the pushed object's id becomes the external id.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' Rhino model object.
  ''' </summary>
  <Kernel.Types.TypeName("Model Object")>
  <Kernel.Types.TypeDescription("Rhino model object")>
  Partial Public NotInheritable Class ModelObject
    Inherits ModelComponentContent
    Implements Kernel.IGH_BakeAwareData
    Implements IGH_PushAwareContentGeometry
    Implements Kernel.IGH_PreviewData
    Implements Kernel.IGH_PreviewMeshData
    Implements Kernel.IGH_RenderAwareData

    ''' <summary>
    ''' Clones the attributes and fills each gap from the Effective helpers. parents is reversed
    ''' first, so the helpers try its last entry first, and each parent is resolved against only the
    ''' entries ahead of it in that reversed list: for parents [A, B, C] the layer is tried from C
    ''' with no parents, then B with [C], then A with [C, B].
    ''' </summary>
    Friend Function ToEffectiveAttributes(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing, Optional sectioner As ModelObject = Nothing) As Attributes
      Dim effectiveAttributes = DirectCast(Me.Attribs.Clone(), Attributes)

      Dim toEvaluate = parents?.Reverse()?.ToList()
      Dim objectLayer = Me.EffectiveLayer(toEvaluate)

      ' With no own layer, the first layer found along the parents is used, and
      ' ModelLayer.Grasshopper when none is found.
      If effectiveAttributes.Layer Is Nothing OrElse effectiveAttributes.Layer.IsUnset Then
        If objectLayer Is Nothing Then
          effectiveAttributes.Layer = ModelLayer.Grasshopper
        Else
          effectiveAttributes.Layer = objectLayer
        End If
      End If

      ' Hidden and Locked consult this object's own value and then the resolved layer, never the
      ' parents directly; with neither they default to False.
      If effectiveAttributes.Visibility.Hidden Is Nothing Then
        If Me.EffectiveHidden Is Nothing Then
          If objectLayer Is Nothing Then
            effectiveAttributes.Visibility.Hidden = False
          Else
            effectiveAttributes.Visibility.Hidden = objectLayer.Hidden
          End If
        Else
          effectiveAttributes.Visibility.Hidden = Me.EffectiveHidden
        End If
      End If

      If effectiveAttributes.Visibility.Locked Is Nothing Then
        If Me.EffectiveLocked Is Nothing Then
          If objectLayer Is Nothing Then
            effectiveAttributes.Visibility.Locked = False
          Else
            effectiveAttributes.Visibility.Locked = objectLayer.Locked
          End If
        Else
          effectiveAttributes.Visibility.Locked = Me.EffectiveLocked
        End If
      End If

      ' Colors, linetype and material are replaced when missing or marked by-layer; line weight is
      ' replaced only when missing, since it has no by-layer test here.
      If effectiveAttributes.Display.Color Is Nothing OrElse effectiveAttributes.Display.Color.Value.IsByLayer() Then
        effectiveAttributes.Display.Color = Me.EffectiveDisplayColor(toEvaluate)
      End If
      If effectiveAttributes.Drafting.Color Is Nothing OrElse effectiveAttributes.Drafting.Color.Value.IsByLayer() Then
        effectiveAttributes.Drafting.Color = Me.EffectiveDraftingColor(toEvaluate)
      End If

      If effectiveAttributes.Drafting.Linetype Is Nothing OrElse effectiveAttributes.Drafting.Linetype.IsByLayer() Then
        effectiveAttributes.Drafting.Linetype = Me.EffectiveDraftingLinetype(toEvaluate)
      End If

      If effectiveAttributes.Drafting.LineWeight Is Nothing Then
        effectiveAttributes.Drafting.LineWeight = Me.EffectiveDraftingLineWidth(toEvaluate)
      End If

      If effectiveAttributes.Render.Material Is Nothing OrElse effectiveAttributes.Render.Material.IsByLayer() Then
        effectiveAttributes.Render.Material = Me.EffectiveRenderMaterial(toEvaluate)
      End If

      ' Section style is also replaced when unset, and the sectioner is passed on to
      ' EffectiveSectionStyle.
      If Me.Attribs.SectionStyle Is Nothing OrElse Me.Attribs.SectionStyle.Value.IsUnset() OrElse Me.Attribs.SectionStyle.Value.IsByLayer() Then
        effectiveAttributes.SectionStyle = Me.EffectiveSectionStyle(toEvaluate, sectioner)
      End If

      Return effectiveAttributes
    End Function
    ''' <summary>
    ''' The own layer wins; otherwise each parent's effective layer is tried in list order, and a
    ''' candidate is taken only when AttemptAddUserStringWithUnique, keyed by that parent, returns
    ''' True. No accepted candidate gives Nothing.
    ''' </summary>
    Friend Function EffectiveLayer(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelLayer
      If Me.Attribs.Layer IsNot Nothing Then
        Return Me.Attribs.Layer
      End If
      If parents IsNot Nothing Then
        For parentIndex = 0 To parents.Count - 1
          Dim parentKey = parents(parentIndex)
          Dim parent = parentKey?.EffectiveLayer(parents.Take(parentIndex).ToList())
          If parent IsNot Nothing AndAlso Me.AttemptAddUserStringWithUnique(New ModelInvalidEffective(Me, parent, "layer"), key:=parentKey) Then
            Return parent
          End If
        Next
      End If
      Return Nothing
    End Function

    Friend ReadOnly Property EffectiveHidden As Boolean?
      Get
        ' Reads only this object's own Visibility.Hidden, giving Nothing when Visibility or the
        ' flag is missing.
        If Me.Attribs.Visibility IsNot Nothing AndAlso Me.Attribs.Visibility.Hidden IsNot Nothing Then
          Return Me.Attribs.Visibility.Hidden
        End If
        Return Nothing
      End Get
    End Property

    Friend ReadOnly Property EffectiveLocked As Boolean?
      Get
        If Me.Attribs.Visibility IsNot Nothing AndAlso Me.Attribs.Visibility.Locked IsNot Nothing Then
          Return Me.Attribs.Visibility.Locked
        End If
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' A non-by-layer own color is returned directly. Null parents are skipped, and a parent's
    ''' color counts only when IsSet and accepted by AttemptAddUserStringWithUnique; with no match
    ''' the default ModelColor is returned.
    ''' </summary>
    Friend Function EffectiveDisplayColor(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelColor
      If Me.Attribs.Display IsNot Nothing AndAlso Me.Attribs.Display.Color IsNot Nothing AndAlso Not Me.Attribs.Display.Color.Value.IsByLayer() Then
        Return Me.Attribs.Display.Color.Value
      End If
      If parents IsNot Nothing Then
        For parentIndex = 0 To parents.Count - 1
          Dim parentKey = parents(parentIndex)
          If parentKey Is Nothing Then
            Continue For
          End If
          Dim parent = parentKey.EffectiveDisplayColor(parents.Take(parentIndex).ToList())
          If parent.IsSet AndAlso Me.AttemptAddUserStringWithUnique(New ModelInvalidEffective(Me, parent, "display color"), key:=parentKey) Then
            Return parent
          End If
        Next
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Same search as EffectiveDisplayColor, applied to the drafting color.
    ''' </summary>
    Friend Function EffectiveDraftingColor(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelColor
      If Me.Attribs.Drafting IsNot Nothing AndAlso Me.Attribs.Drafting.Color IsNot Nothing AndAlso Not Me.Attribs.Drafting.Color.Value.IsByLayer() Then
        Return Me.Attribs.Drafting.Color.Value
      End If
      If parents IsNot Nothing Then
        For parentIndex = 0 To parents.Count - 1
          Dim parentKey = parents(parentIndex)
          If parentKey Is Nothing Then
            Continue For
          End If
          Dim parent = parentKey.EffectiveDraftingColor(parents.Take(parentIndex).ToList())
          If parent.IsSet AndAlso Me.AttemptAddUserStringWithUnique(New ModelInvalidEffective(Me, parent, "drafting color"), key:=parentKey) Then
            Return parent
          End If
        Next
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' The own linetype is used only when it is not Nothing, not the Unset instance and not
    ''' by-layer; parents are then searched in list order as for the layer.
    ''' </summary>
    Friend Function EffectiveDraftingLinetype(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelLinetype
      If Me.Attribs.Drafting IsNot Nothing AndAlso Me.Attribs.Drafting.Linetype IsNot Nothing AndAlso
         Me.Attribs.Drafting.Linetype IsNot ModelLinetype.Unset AndAlso Not Me.Attribs.Drafting.Linetype.IsByLayer() Then
        Return Me.Attribs.Drafting.Linetype
      End If
      If parents IsNot Nothing Then
        For parentIndex = 0 To parents.Count - 1
          Dim parentKey = parents(parentIndex)
          Dim parent = parentKey?.EffectiveDraftingLinetype(parents.Take(parentIndex).ToList())
          If parent IsNot Nothing AndAlso Me.AttemptAddUserStringWithUnique(New ModelInvalidEffective(Me, parent, "linetype"), key:=parentKey) Then
            Return parent
          End If
        Next
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' The null-conditional call yields Double?, so a Nothing parent is skipped; if nothing is
    ''' found, Return Nothing gives 0.0 for the Double result.
    ''' </summary>
    Friend Function EffectiveDraftingLineWidth(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing) As Double
      If Me.Attribs.Drafting IsNot Nothing AndAlso Me.Attribs.Drafting.LineWeight IsNot Nothing Then
        Return CDbl(Me.Attribs.Drafting.LineWeight)
      End If
      If parents IsNot Nothing Then
        For parentIndex = 0 To parents.Count - 1
          Dim parentKey = parents(parentIndex)
          Dim parent = parentKey?.EffectiveDraftingLineWidth(parents.Take(parentIndex).ToList())
          If parent IsNot Nothing AndAlso Me.AttemptAddUserStringWithUnique(New ModelInvalidEffective(Me, parent, "line width"), key:=parentKey) Then
            Return parent.Value
          End If
        Next
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Own material unless missing or by-layer, then the parents in list order.
    ''' </summary>
    Friend Function EffectiveRenderMaterial(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelRenderMaterial
      If Me.Attribs.Render IsNot Nothing AndAlso
         Me.Attribs.Render.Material IsNot Nothing AndAlso Not Me.Attribs.Render.Material.IsByLayer() Then
        Return Me.Attribs.Render.Material
      End If
      If parents IsNot Nothing Then
        For parentIndex = 0 To parents.Count - 1
          Dim parentKey = parents(parentIndex)
          Dim parent = parentKey?.EffectiveRenderMaterial(parents.Take(parentIndex).ToList())
          If parent IsNot Nothing AndAlso Me.AttemptAddUserStringWithUnique(New ModelInvalidEffective(Me, parent, "render material"), key:=parentKey) Then
            Return parent
          End If
        Next
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the other helpers this walks parents from the last index to the first. When no
    ''' sectioner was passed, each parent is handed to its own recursive call as the sectioner; when
    ''' one was passed, the recursive calls get Nothing.
    ''' </summary>
    Friend Function EffectiveSectionStyle(Optional ByVal parents As IReadOnlyList(Of ModelObject) = Nothing, Optional ByVal sectioner As ModelObject = Nothing) As ModelSectionStyle
      If Me.Attribs.SectionStyle IsNot Nothing AndAlso Not Me.Attribs.SectionStyle.Value.IsByLayer() Then
        Return Me.Attribs.SectionStyle.Value
      End If
      Dim parentSectioner As ModelObject = Nothing
      If parents IsNot Nothing Then
        For parentIndex = parents.Count - 1 To 0 Step -1
          Dim parentKey = parents(parentIndex)
          If sectioner Is Nothing Then
            parentSectioner = parentKey
          End If

          Dim parent = parentKey?.EffectiveSectionStyle(parents.Take(parentIndex).ToList(), parentSectioner)
          If parent IsNot Nothing AndAlso Me.AttemptAddUserStringWithUnique(New ModelInvalidEffective(Me, parent, "section style"), key:=parentKey) Then
            Return parent
          End If
        Next
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no geometry. A script variable that already is a sequence of
    ''' ModelObject is returned as it is; anything that is not GeometryBase, and instance
    ''' references, hatches and annotations, give Nothing; other geometry becomes a one-element
    ''' array wrapped by Cast.
    ''' </summary>
    Friend Function Explode(ByVal recursive As Boolean) As IEnumerable(Of ModelObject)
      If Me.Attribs.Geometry Is Nothing Then
        Return Nothing
      End If
      Dim model As Object = Me.Attribs.Geometry.ScriptVariable()

      Dim result = TryCast(model, IEnumerable(Of ModelObject))
      If result IsNot Nothing Then
        Return result
      End If

      Dim geometryBase = TryCast(model, Rhino.Geometry.GeometryBase)
      If geometryBase Is Nothing Then
        Return Nothing
      End If

      Select Case geometryBase.ObjectType
        Case Rhino.DocObjects.ObjectType.InstanceReference,
             Rhino.DocObjects.ObjectType.Hatch,
             Rhino.DocObjects.ObjectType.Annotation
          Return Nothing
      End Select

      Return {ModelObject.Cast(geometryBase)}
    End Function

#Region "model data"
    Public Overloads Function ToAttributes() As Attributes
      Return CType(Me.Attribs, Attributes)
    End Function

    ''' <summary>
    ''' Typed view of the base _attributes field; CType throws InvalidCastException if it holds a
    ''' different Attributes type. Protected Friend lets the rest of the assembly read and replace
    ''' it.
    ''' </summary>
    Protected Friend Overloads Property Attribs As Attributes
      Get
        Return CType(Me._attributes, Attributes)
      End Get
      Set(ByVal value As Attributes)
        Me._attributes = value
      End Set
    End Property

    ''' <summary>
    ''' Created on the first read and then shared by every ModelObject.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        If ModelObject._defaultAttributes Is Nothing Then
          ModelObject._defaultAttributes = New Attributes
        End If
        Return ModelObject._defaultAttributes
      End Get
    End Property
    Private Shared _defaultAttributes As Attributes

    ''' <summary>
    ''' The type name is the resolved Rhino object type, such as "Brep" for a Brep, or "None"
    ''' without geometry.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return Me.ObjectType.ToString()
      End Get
    End Property

    ''' <summary>
    ''' Beyond the base checks, only geometry is required.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return MyBase.IsValid AndAlso Me.Attribs.Geometry IsNot Nothing
      End Get
    End Property

    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim result = MyBase.IsValidWhyNot
        If Me.Attribs.Geometry Is Nothing Then
          result += vbLf + "(invalid geometry)"
        End If

        Return result
      End Get
    End Property

    Public ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
      Get
        ' Geometry that does not unwrap to GeometryBase, or no geometry at all, gives
        ' ObjectType.None.
        Return ModelObject.GetObjectType(TryCast(Me.Attribs.Geometry?.ScriptVariable(), Rhino.Geometry.GeometryBase))
      End Get
    End Property

    <Browsable(False)>
    Friend ReadOnly Property Geometry As IGH_GeometricGoo
      Get
        Return Me.Attribs.Geometry
      End Get
    End Property

    Public ReadOnly Property Layer As ModelLayer
      Get
        Return Me.Attribs.Layer
      End Get
    End Property

    Public ReadOnly Property Visibility As ObjectVisibility
      Get
        Return Me.Attribs.Visibility
      End Get
    End Property

    Public ReadOnly Property Display As ObjectDisplay
      Get
        Return Me.Attribs.Display
      End Get
    End Property

    Public ReadOnly Property Drafting As ObjectDrafting
      Get
        Return Me.Attribs.Drafting
      End Get
    End Property
    Public ReadOnly Property Render As ObjectRender
      Get
        Return Me.Attribs.Render
      End Get
    End Property

    Public ReadOnly Property SectionStyle As ObjectSectionStyle.Value?
      Get
        Return Me.Attribs.SectionStyle
      End Get
    End Property

    Public ReadOnly Property Url As String
      Get
        Return Me.Attribs.Url
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property Frame As Rhino.Geometry.Plane?
      Get
        Return Me.Attribs.Frame
      End Get
    End Property

    Public Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      ' Without geometry both bounding box members give BoundingBox.Empty.
      Return If(Me.Attribs.Geometry?.GetBoundingBox(xform), Rhino.Geometry.BoundingBox.Empty)
    End Function

    <Browsable(False)>
    Public ReadOnly Property BoundingBox As Rhino.Geometry.BoundingBox
      Get
        Return If(Me.Attribs.Geometry?.Boundingbox, Rhino.Geometry.BoundingBox.Empty)
      End Get
    End Property

#Region "object type"
    ''' <summary>
    ''' The getter combines nine object-type flags into one mask; any assignment throws
    ''' InvalidOperationException.
    ''' </summary>
    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Shared Property ObjectTypeMask As Rhino.DocObjects.ObjectType
      Get
        Return Rhino.DocObjects.ObjectType.Annotation Or
            Rhino.DocObjects.ObjectType.Brep Or
            Rhino.DocObjects.ObjectType.Extrusion Or
            Rhino.DocObjects.ObjectType.Hatch Or
            Rhino.DocObjects.ObjectType.InstanceReference Or
            Rhino.DocObjects.ObjectType.Mesh Or
            Rhino.DocObjects.ObjectType.PolysrfFilter Or
            Rhino.DocObjects.ObjectType.Surface Or
            Rhino.DocObjects.ObjectType.TextDot
      End Get
      Set(ByVal value As Rhino.DocObjects.ObjectType)
        Throw New InvalidOperationException()
      End Set
    End Property
    ''' <summary>
    ''' The Rhino object must not be Nothing, since its Geometry is read directly.
    ''' </summary>
    Friend Shared Function GetObjectType(ByVal rhinoObject As Rhino.DocObjects.RhinoObject) As Rhino.DocObjects.ObjectType
      Return ModelObject.GetObjectType(rhinoObject.Geometry)
    End Function
    ''' <summary>
    ''' Every branch returns the input's own ObjectType, so the result equals
    ''' geometryBase.ObjectType; only Nothing maps to ObjectType.None.
    ''' </summary>
    Private Shared Function GetObjectType(ByVal geometryBase As Rhino.Geometry.GeometryBase) As Rhino.DocObjects.ObjectType
      If geometryBase Is Nothing Then
        Return Rhino.DocObjects.ObjectType.None
      End If
      Select Case geometryBase.ObjectType
        Case Rhino.DocObjects.ObjectType.Annotation : Return Rhino.DocObjects.ObjectType.Annotation
        Case Rhino.DocObjects.ObjectType.Curve : Return Rhino.DocObjects.ObjectType.Curve
        Case Rhino.DocObjects.ObjectType.Point : Return Rhino.DocObjects.ObjectType.Point
        Case Rhino.DocObjects.ObjectType.PointSet : Return Rhino.DocObjects.ObjectType.PointSet
        Case Rhino.DocObjects.ObjectType.Brep : Return Rhino.DocObjects.ObjectType.Brep
        Case Rhino.DocObjects.ObjectType.Extrusion : Return Rhino.DocObjects.ObjectType.Extrusion
        Case Rhino.DocObjects.ObjectType.Hatch : Return Rhino.DocObjects.ObjectType.Hatch
        Case Rhino.DocObjects.ObjectType.Mesh : Return Rhino.DocObjects.ObjectType.Mesh
        Case Else : Return geometryBase.ObjectType
      End Select
    End Function
#End Region

#End Region

#Region "type casting"
    Public Shared Widening Operator CType(ByVal modelAttributes As Attributes) As ModelObject
      If modelAttributes Is Nothing Then
        Return Nothing
      End If
      Return New ModelObject(modelAttributes)
    End Operator
    ''' <summary>
    ''' Attributes, geometry and layer come from the Rhino object and its own document.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal [object] As Rhino.DocObjects.RhinoObject) As ModelObject
      If [object] Is Nothing Then
        Return Nothing
      End If
      Return New ModelObject(Attributes.From([object]))
    End Operator

    ''' <summary>
    ''' Because the test is T.IsAssignableFrom(String), a request for Object also gets the name
    ''' text; ModelContentName is returned only for types that String does not satisfy.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      Dim contentName As ModelContentName = Me.Attribs.Name

      If GetType(T).IsAssignableFrom(GetType(String)) Then
        target = CType(CObj(contentName.ToString()), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(ModelContentName)) Then
        target = CType(CObj(contentName), T)
        Return True
      End If
      target = Nothing
      Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for inputs that are neither a ModelObject nor convertible to geometric goo.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelObject
      Dim modelAttributes = Attributes.Cast(source)
      If modelAttributes Is Nothing Then
        Return Nothing
      End If
      Return New ModelObject(modelAttributes)
    End Function
#End Region

#Region "preview"
#Region "IGH_PreviewData"
    <Browsable(False)>
    Private ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements Kernel.IGH_PreviewData.ClippingBox
      Get
        ' An empty clipping box and no-op drawing mean viewport preview draws nothing for this
        ' data.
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
    ''' Enables content tracking for this object and returns a single empty mesh.
    ''' </summary>
    Private Function GetPreviewMeshes() As Rhino.Geometry.Mesh() Implements Kernel.IGH_PreviewMeshData.GetPreviewMeshes
      ModelContent.EnableContentTracking(Me)
      Return New Rhino.Geometry.Mesh() {New Rhino.Geometry.Mesh()}
    End Function

    Private Sub DestroyPreviewMeshes() Implements Kernel.IGH_PreviewMeshData.DestroyPreviewMeshes
      Return
    End Sub
#End Region
#Region "IGH_RenderAwareData"
    ''' <summary>
    ''' Adds nothing to render output.
    ''' </summary>
    Private Sub AppendRenderGeometry(ByVal args As Kernel.GH_RenderArgs, ByVal material As Rhino.Render.RenderMaterial) Implements Kernel.IGH_RenderAwareData.AppendRenderGeometry
      Return
    End Sub
#End Region
#End Region

#Region "baking"
    ''' <summary>
    ''' The unwrapped geometry is added to the document with the given attributes, and success means
    ''' the document returned a non-empty id; geometry that does not unwrap to GeometryBase returns
    ''' False without touching the document.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      obj_guid = Guid.Empty
      Dim geometryBase = TryCast(Me.Attribs.Geometry?.ScriptVariable(), Rhino.Geometry.GeometryBase)
      If geometryBase Is Nothing Then
        Return False
      End If
      obj_guid = doc.Objects.Add(geometryBase, att)
      Return obj_guid <> Guid.Empty
    End Function
#End Region

    Public Overrides Function TooltipString() As String
      Dim builder As New Text.StringBuilder
      ' The tooltip shows the runtime type name and the quoted ToString text, which is the
      ' ToDetails summary.
      builder.AppendLine($"Instance of {Me.GetType().Name} ""{Me}""")
      Return builder.ToString()
    End Function

    Public Overrides Function ToString() As String
      Return Me.Attribs.ToDetails()
    End Function

#Region "model tracking"
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
      Return
    End Sub

    ''' <summary>
    ''' Each AndAlso step must succeed in turn, namely a non-null value, a successful PushContent
    ''' and a context that reports the content id as pushed; otherwise Nothing is returned.
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As ModelObject) As Rhino.DocObjects.RhinoObject
      Dim reference As Rhino.DocObjects.RhinoObject = Nothing
      If value IsNot Nothing _
         AndAlso value.PushContent(context) _
         AndAlso context.IsPushed(value.ContentId, reference) Then
        Return reference
      End If
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return New ModelContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' The phantom is a point at Point3d.Unset, made fresh on each call.
    ''' </summary>
    Friend Shared Function PushPhantomGeometry(ByVal context As PushContentContext) As Rhino.Geometry.GeometryBase
      Dim phantom = New Rhino.Geometry.Point(Rhino.Geometry.Point3d.Unset)
      Return phantom
    End Function
    ''' <summary>
    ''' Hands out the phantom point in place of this object's geometry, and because that point is
    ''' never Nothing the result is True.
    ''' </summary>
    Private Function PushGeometry(ByVal context As PushContentContext, <Out> ByRef geometryBase As Rhino.Geometry.GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.PushGeometry
      geometryBase = ModelObject.PushPhantomGeometry(context)
      Return geometryBase IsNot Nothing
    End Function
#End Region

#Region "Attributes"
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub
      ''' <summary>
      ''' Any name is accepted for an object except one of the Component type.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(ByVal value As ModelContentName, ByVal parent As Boolean?) As Boolean
        Return Not value.IsType(ModelComponentName.Types.Component)
      End Function

      ''' <summary>
      ''' Appends " Geom" and " Layer" after the name, with the geometry's script-variable text and
      ''' the layer name in brackets only when geometry exists and the layer is set.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim separator = " "
        Dim builder As New Text.StringBuilder

        ModelComponentName.StringAppendName(Me.Name, builder)

        builder.Append(separator).Append("Geom")
        If Me.HasGeometry Then
          builder.Append("[")
          builder.Append(Me.Geometry.ScriptVariable()?.ToString())
          builder.Append("]")
        End If

        builder.Append(separator).Append("Layer")
        If Me.Layer IsNot Nothing AndAlso Me.Layer.IsSet Then
          builder.Append("["c).Append(Me.Layer.Name).Append("]")
        End If

        Dim result = builder.ToString()
        Return result
      End Function

#Region "object"
      Protected Overrides Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer
        ' Hash and Equals below both add geometry and style to the base fields.
        Return ModelObjectReference.CombineHash(MyBase.GetHashCode(comparer),
          Me.Geometry?.ScriptVariable(),
          Me.Style)
      End Function

      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
        Return MyBase.Equals(other, comparer) _
          AndAlso comparer.Equals(Me.Geometry, TryCast(other, ModelObject.Attributes)?.Geometry) _
          AndAlso comparer.Equals(Me.Style, TryCast(other, ModelObject.Attributes)?.Style)
      End Function

      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparer.Default)
      End Function

      ''' <summary>
      ''' Equivalence compares only name, geometry and style; layer, visibility and the display,
      ''' drafting and render settings take no part.
      ''' </summary>
      Friend Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.NameEquiv(other, comparer) _
          AndAlso Me.GeometryEquiv(other, comparer) _
          AndAlso Me.StyleEquiv(other, comparer)
      End Function

      Private Function NameEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Name, other.Name)
      End Function
      Private Function GeometryEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Geometry, other.Geometry)
      End Function
      Private Function StyleEquiv(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return comparer.Equivalent(Me.Style, other.Style)
      End Function
#End Region

      Friend Property Geometry As IGH_GeometricGoo
      ''' <summary>
      ''' Works on a duplicate; if a visitor is given its result replaces the duplicate, and a
      ''' result that is not IGH_GeometricGoo becomes Nothing.
      ''' </summary>
      Friend Function GeometryForWrite(Optional ByVal visitor As Func(Of Object, Object) = Nothing) As IGH_GeometricGoo
        Dim duplicate = Me.Geometry?.DuplicateGeometry()
        If visitor IsNot Nothing AndAlso duplicate IsNot Nothing Then
          duplicate = TryCast(visitor(duplicate), IGH_GeometricGoo)
        End If
        Return duplicate
      End Function
      ''' <summary>
      ''' An identity transform returns True at once, even without geometry. Otherwise missing
      ''' geometry or a Nothing transform result returns False and leaves Geometry as it was, while
      ''' a success replaces Geometry with the transformed goo.
      ''' </summary>
      Friend Function Transform(ByVal xform As Rhino.Geometry.Transform) As Boolean
        If xform.IsIdentity Then
          Return True
        End If

        If Me.Geometry Is Nothing Then
          Return False
        End If

        Dim transformed = Me.Geometry.Transform(xform)
        If transformed Is Nothing Then
          Return False
        End If
        Me.Geometry = transformed
        Return True
      End Function

      Friend Property Style As ModelContent

      Friend ReadOnly Property HasGeometry As Boolean
        Get
          Return Me.Geometry IsNot Nothing
        End Get
      End Property

      Public Property Frame As Rhino.Geometry.Plane?

      Public Property Url As String

      Public Property Layer As ModelLayer

      ''' <summary>
      ''' These settings objects start as new instances rather than Nothing, so their fields can be
      ''' read and set without creating them first.
      ''' </summary>
      Public Property Visibility As New ObjectVisibility

      Public Property Display As New ObjectDisplay
      Public Property Drafting As New ObjectDrafting
      Public Property Render As New ObjectRender

      Public Property SectionStyle As ObjectSectionStyle.Value?

      Public Overrides Function ToModelData() As ModelData
        Return New ModelObject(Me)
      End Function

      ''' <summary>
      ''' A ModelObject yields its own Attribs; otherwise GH_Convert.ToGeometricGoo is tried, and a
      ''' result gives attributes holding only that geometry, with no kind set. Anything else gives
      ''' Nothing.
      ''' </summary>
      Friend Shared Function Cast(source As Object) As Attributes
        Dim target = TryCast(source, ModelObject)
        If target IsNot Nothing Then
          Return target.Attribs
        End If

        Dim geometricGoo = Kernel.GH_Convert.ToGeometricGoo(source)
        If geometricGoo IsNot Nothing Then
          Dim result As New Attributes()

          result.Geometry = geometricGoo

          Return result
        End If

        Return Nothing
      End Function

      ''' <summary>
      ''' The document is read from the Rhino object itself.
      ''' </summary>
      Friend Shared Function From(rhinoObject As Rhino.DocObjects.RhinoObject, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        Return Attributes.From(rhinoObject.Document, rhinoObject.Attributes, rhinoObject.Geometry)
      End Function
      Friend Shared Function From(document As Rhino.RhinoDoc, objectAttributes As Rhino.DocObjects.ObjectAttributes, geometryBase As Rhino.Geometry.GeometryBase) As Attributes
        ' The geometry is wrapped with retainSubObjects True before the attributes are built.
        Return Attributes.From(document, objectAttributes, ModelContent.WrapGeometry(geometryBase, retainSubObjects:=True))
      End Function

      ''' <summary>
      ''' Nothing geometry gives empty attributes with no kind. The layer is looked up only when a
      ''' document is given; Hidden is the negation of the coerced visibility, and Locked and Color
      ''' come from the coerced values.
      ''' </summary>
      Friend Shared Function From(document As Rhino.RhinoDoc, objectAttributes As Rhino.DocObjects.ObjectAttributes, geometricGoo As IGH_GeometricGoo) As Attributes
        Dim result As New Attributes()
        If geometricGoo Is Nothing Then
          Return result
        End If

        result.SetKind(ModelComponentKind.[Object])

        result.Geometry = geometricGoo

        result.Frame = objectAttributes.GetModelFrame()
        result.Url = objectAttributes.Url

        If document IsNot Nothing Then
          result.Layer = document.Layers.FindIndex(objectAttributes.LayerIndex)
        End If

        result.Visibility.Hidden = Not objectAttributes.CoercedVisibility
        result.Visibility.Locked = objectAttributes.CoercedLocked

        result.Display.Color = objectAttributes.CoercedColor()

        Return result
      End Function

#Region "ModelContent"
      Friend Overrides Function AsFrozen() As ModelContent.Attributes
        Return Me
      End Function
#End Region

    End Class
#End Region

#Region "ModelContentTracker"
    Friend Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelObject, Rhino.DocObjects.RhinoObject)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.[Object]
        End Get
      End Property

      ''' <summary>
      ''' The pushed Rhino object's id, as text, is the external id; a failed push leaves it Nothing
      ''' and returns False.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelObject, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean

        externalId = ModelObject.PushReference(context, modelContent)?.Id.ToString()

        Return Not String.IsNullOrWhiteSpace(externalId)

      End Function

#Region "Object Methods"

      ''' <summary>
      ''' The same reference, including both Nothing, counts as equal; exactly one Nothing does not;
      ''' otherwise left.Equals decides.
      ''' </summary>
      Public Shared Function GeometryEquals(ByVal left As Rhino.Geometry.GeometryBase,
                                            ByVal right As Rhino.Geometry.GeometryBase) As Boolean

        If Object.ReferenceEquals(left, right) Then
          Return True
        End If

        If left Is Nothing OrElse right Is Nothing Then
          Return False
        End If

        Return left.Equals(right)

      End Function

      ''' <summary>
      ''' Same reference checks as GeometryEquals, then differing ObjectId values give False before
      ''' Equals is consulted.
      ''' </summary>
      Public Shared Function ObjectAttributesEquals(ByVal document As Rhino.RhinoDoc,
                                                    ByVal left As Rhino.DocObjects.ObjectAttributes,
                                                    ByVal right As Rhino.DocObjects.ObjectAttributes) As Boolean

        If Object.ReferenceEquals(left, right) Then
          Return True
        End If

        If left Is Nothing OrElse right Is Nothing Then
          Return False
        End If

        If left.ObjectId <> right.ObjectId Then
          Return False
        End If

        Return left.Equals(right)

      End Function

      ''' <summary>
      ''' A tracked object's user dictionary is the one on its attributes.
      ''' </summary>
      Protected Overrides Function UserDictionary(ByVal content As Rhino.DocObjects.RhinoObject) As Rhino.Collections.ArchivableDictionary
        Return content.Attributes.UserDictionary
      End Function

      ''' <summary>
      ''' Returns at once without changing anything.
      ''' </summary>
      Protected Sub SubTrackContent(ByVal attributes As Rhino.DocObjects.ObjectAttributes,
                                    ByVal source As Rhino.DocObjects.ObjectAttributes,
                                    ByVal key As String)
        Return
      End Sub

#End Region

    End Class

    ''' <summary>
    ''' Extends the object enabler so that light objects are tracked as well.
    ''' </summary>
    Friend NotInheritable Class ModelLightEnabler
      Inherits ModelContentEnabler

      Public Sub New()
      End Sub

#Region "ModelContentTracker"
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          ' Adds the LightObjects flag to the base content type.
          Return MyBase.ContentType Or ContentType.LightObjects
        End Get
      End Property

      ''' <summary>
      ''' Uses the base push and, on failure, resets externalId to Nothing before returning False.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelObject, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean

        If MyBase.SubPushContent(modelContent, context, externalId) Then
          Return True
        End If

        externalId = Nothing
        Return False

      End Function
#End Region

    End Class
#End Region

  End Class
End Namespace
