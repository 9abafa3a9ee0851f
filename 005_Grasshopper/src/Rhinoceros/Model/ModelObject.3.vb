Imports System.ComponentModel
Imports System.Runtime.Caching
Imports System.Runtime.InteropServices
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.GH_Convert
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' Represents a Rhino model object.
  ''' </summary>
  <TypeName("Model Object")>
  <TypeDescription("Rhino model object")>
  Public Class ModelObject
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData, IGH_PushAwareContentGeometry
    Implements IGH_PreviewData, IGH_PreviewMeshData
    Implements IGH_RenderAwareData

    ''' <summary>
    ''' One shared default attributes instance, handed to the base by the parameterless and id-only
    ''' constructors and returned by DefaultAttributes. Every object built that way starts from this
    ''' same object.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Returns what Clone produces, not the held instance, downcast to the nested Attributes type.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function
    ''' <summary>
    ''' Hides the base property behind the nested Attributes type. The getter uses DirectCast, so it
    ''' relies on every constructor passing a ModelObject.Attributes to the base. The constructors
    ''' shown here all do.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property
#Region "overrides"

    ''' <summary>
    ''' Points the base class at the shared defaults, the same instance the parameterless
    ''' constructor uses.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Builds the name from the stored geometry's own TypeName. For example, geometry whose
    ''' TypeName is "Curve" yields "Model Curve". With no geometry, the base name is used.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return If(Attribs.Geometry Is Nothing, MyBase.TypeName, $"Model {Attribs.Geometry.TypeName}")
      End Get
    End Property

    ''' <summary>
    ''' Valid only when geometry exists and reports itself valid. Unlike IsValidWhyNot, this does
    ''' not consult the base class.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Attribs.Geometry IsNot Nothing AndAlso Attribs.Geometry.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Reasons are checked in a fixed order: the base reason first, then missing geometry, then the
    ''' geometry's own explanation. The first non-empty one wins.
    ''' </summary>
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim reason = MyBase.IsValidWhyNot
        If Not String.IsNullOrEmpty(reason) Then Return reason
        Dim geo = Attribs.Geometry
        If geo Is Nothing Then
          Return $"{TypeName} has no geometry." ' Non-i18n.
        End If
        Return geo.IsValidWhyNot
      End Get
    End Property

#End Region


    ''' <summary>
    ''' Gets the Rhino object type of this object
    ''' </summary>
    Public ReadOnly Property ObjectType() As ObjectType
      Get
        ' Nothing stored means ObjectType.None. Every other property that switches on ObjectType,
        ' such as InternalizedGeometry, PushLayer and ContentEnabler, inherits this mapping.
        Dim geo = Attribs.Geometry
        If geo Is Nothing Then
          Return ObjectType.None
        End If
        ' Matches on the exact runtime type, so a subclass of a listed goo type falls to Case
        ' Else. Annotation goo is recognised there through its common base GH_AnnotationBase. Any
        ' other type becomes Phantom.
        Select Case geo.GetType()
          Case GetType(GH_Point)
            Return ObjectType.Point
          Case GetType(GH_PointCloud)
            Return ObjectType.PointSet
          Case GetType(GH_Curve)
            Return ObjectType.Curve
          Case GetType(GH_Surface)
            Return ObjectType.Surface
          Case GetType(GH_Brep)
            Return ObjectType.Brep
          Case GetType(GH_Mesh)
            Return ObjectType.Mesh
          Case GetType(GH_InstanceReference)
            Return ObjectType.InstanceReference
          Case GetType(GH_TextDot)
            Return ObjectType.TextDot
          Case GetType(GH_DetailView)
            Return ObjectType.Detail
          Case GetType(GH_Hatch)
            Return ObjectType.Hatch
          Case GetType(GH_SubD)
            Return ObjectType.SubD
          Case GetType(GH_Extrusion)
            Return ObjectType.Extrusion
          Case GetType(GH_Light)
            Return ObjectType.Light
          Case Else
            If TypeOf geo Is GH_AnnotationBase Then Return ObjectType.Annotation
            Return ObjectType.Phantom
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Gives callers a freshly built goo, not the stored one, stamped with this object's
    ''' ReferenceID. Nothing when no geometry can be rebuilt.
    ''' </summary>
    <Browsable(False)>
    Friend ReadOnly Property Geometry As IGH_GeometricGoo
      Get
        Dim geo = InternalizedGeometry
        If geo Is Nothing Then Return Nothing
        geo.ReferenceID = ReferenceID
        Return geo
      End Get
    End Property

    ''' <summary>
    ''' Rebuilds a goo of the same kind around the stored geometry's ScriptVariable value. For
    ''' instance references, hatches and annotations it carries over the definition, pattern or
    ''' style, because that data lives on the goo rather than on the geometry. Any exception, such
    ''' as a failed DirectCast, is swallowed and yields Nothing.
    ''' </summary>
    <Browsable(False)>
    Private ReadOnly Property InternalizedGeometry As IGH_GeometricGoo
      Get
        Try
          Select Case ObjectType
            Case ObjectType.None
              Return Nothing
            Case ObjectType.Point
              Return New GH_Point(DirectCast(Attribs.Geometry.ScriptVariable(), Point3d))
            Case ObjectType.PointSet
              Return New GH_PointCloud(DirectCast(Attribs.Geometry.ScriptVariable(), PointCloud))
            Case ObjectType.Curve
              Return New GH_Curve(DirectCast(Attribs.Geometry.ScriptVariable(), Curve))
            Case ObjectType.Surface
              ' The surface goo's script value is cast to Brep here, so surfaces are rebuilt from
              ' a Brep.
              Return New GH_Surface(DirectCast(Attribs.Geometry.ScriptVariable(), Brep))
            Case ObjectType.Extrusion
              Return New GH_Extrusion(DirectCast(Attribs.Geometry.ScriptVariable(), Extrusion))
            Case ObjectType.Brep
              Return New GH_Brep(DirectCast(Attribs.Geometry.ScriptVariable(), Brep))
            Case ObjectType.SubD
              Return New GH_SubD(DirectCast(Attribs.Geometry.ScriptVariable(), SubD))
            Case ObjectType.Mesh
              Return New GH_Mesh(DirectCast(Attribs.Geometry.ScriptVariable(), Mesh))
            Case ObjectType.InstanceReference
              ' The instance definition is read from the stored GH_InstanceReference and passed
              ' along, so the rebuilt reference still points at its definition.
              Return New GH_InstanceReference(DirectCast(Attribs.Geometry.ScriptVariable(), InstanceReferenceGeometry), DirectCast(Attribs.Geometry, GH_InstanceReference).InstanceDefinition)
            Case ObjectType.Hatch
              Return New GH_Hatch(DirectCast(Attribs.Geometry.ScriptVariable(), Hatch), DirectCast(Attribs.Geometry, GH_Hatch).Pattern)
            Case ObjectType.Light
              Return New GH_Light(DirectCast(Attribs.Geometry.ScriptVariable(), Light))
            Case ObjectType.TextDot
              Return New GH_TextDot(DirectCast(Attribs.Geometry.ScriptVariable(), TextDot))
            Case ObjectType.Detail
              Return New GH_DetailView(DirectCast(Attribs.Geometry.ScriptVariable(), DetailView))
            ' Annotation subtypes are tested one by one, passing each goo's Style along. A subtype
            ' not listed here returns Nothing rather than a bare base goo.
            Case ObjectType.Annotation
              Dim dimension As GH_AnnotationBase = DirectCast(Attribs.Geometry, GH_AnnotationBase)
              If TypeOf dimension Is GH_Leader Then Return New GH_Leader(DirectCast(Attribs.Geometry.ScriptVariable(), Leader), dimension.Style)
              If TypeOf dimension Is GH_TextEntity Then Return New GH_TextEntity(DirectCast(Attribs.Geometry.ScriptVariable(), TextEntity), dimension.Style)
              If TypeOf dimension Is GH_LinearDimension Then Return New GH_LinearDimension(DirectCast(Attribs.Geometry.ScriptVariable(), LinearDimension), dimension.Style)
              If TypeOf dimension Is GH_AngularDimension Then Return New GH_AngularDimension(DirectCast(Attribs.Geometry.ScriptVariable(), AngularDimension), dimension.Style)
              If TypeOf dimension Is GH_RadialDimension Then Return New GH_RadialDimension(DirectCast(Attribs.Geometry.ScriptVariable(), RadialDimension), dimension.Style)
              If TypeOf dimension Is GH_OrdinateDimension Then Return New GH_OrdinateDimension(DirectCast(Attribs.Geometry.ScriptVariable(), OrdinateDimension), dimension.Style)
              If TypeOf dimension Is GH_Centermark Then Return New GH_Centermark(DirectCast(Attribs.Geometry.ScriptVariable(), Centermark), dimension.Style)
              Return Nothing
            Case Else
              ' For Phantom types, constructs the stored goo's own runtime type from its script
              ' value. If that type has no matching constructor, Activator throws, and the Catch
              ' below turns that into Nothing.
              Return TryCast(Activator.CreateInstance(Attribs.Geometry.GetType(), Attribs.Geometry.ScriptVariable()), IGH_GeometricGoo)
          End Select
        Catch
          Return Nothing
        End Try
      End Get
    End Property

#Region "properties"

    ''' <summary>
    ''' These read-only properties pass straight through to the attributes. Nothing means the part
    ''' is unset, and GetAttributesContent then leaves the matching Rhino setting as it already is
    ''' in the context.
    ''' </summary>
    Public ReadOnly Property Layer As ModelLayer
      Get
        Return Attribs.Layer
      End Get
    End Property

    Public ReadOnly Property Visibility As ObjectVisibility
      Get
        Return Attribs.Visibility
      End Get
    End Property

    Public ReadOnly Property Display As ObjectDisplay
      Get
        Return Attribs.Display
      End Get
    End Property

    Public ReadOnly Property Drafting As ObjectDrafting
      Get
        Return Attribs.Drafting
      End Get
    End Property

    Public ReadOnly Property Render As ObjectRender
      Get
        Return Attribs.Render
      End Get
    End Property

    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property

    ''' <summary>
    ''' Nothing when the Rhino object frame was invalid, since GetObjectFrame maps invalid planes to
    ''' Nothing.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Frame As Plane?
      Get
        Return Attribs.Frame
      End Get
    End Property

    ''' <summary>
    ''' Delegates to the geometry under the given transform. With no geometry, returns
    ''' BoundingBox.Empty rather than throwing.
    ''' </summary>
    Public Function GetBoundingBox(xform As Transform) As BoundingBox
      Return If(Attribs.Geometry Is Nothing, BoundingBox.Empty, Attribs.Geometry.GetBoundingBox(xform))
    End Function

    Public Overloads ReadOnly Property BoundingBox As BoundingBox
      Get
        Return If(Attribs.Geometry Is Nothing, BoundingBox.Empty, Attribs.Geometry.Boundingbox)
      End Get
    End Property
#End Region

#Region "constructors"

    ''' <summary>
    ''' Starts from the shared default attributes.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Reads geometry and attributes through Attributes.From, which duplicates the geometry so the
    ''' document object is not shared.
    ''' </summary>
    Public Sub New(rhinoObject As RhinoObject)
      MyBase.New(Attributes.From(rhinoObject))
    End Sub


    ''' <summary>
    ''' Resolves the geometry by building an ObjRef from the document and the ObjectId stored in the
    ''' given attributes.
    ''' </summary>
    Public Sub New(document As RhinoDoc, objectAttributes As ObjectAttributes)
      MyBase.New(Attributes.From(document, objectAttributes, ObjRefToGeometry(New ObjRef(document, objectAttributes.ObjectId))))
    End Sub

    ''' <summary>
    ''' Takes the geometry explicitly. Attributes.From duplicates it before wrapping.
    ''' </summary>
    Public Sub New(document As RhinoDoc, objectAttributes As ObjectAttributes, geometry As GeometryBase)
      MyBase.New(Attributes.From(document, objectAttributes, geometry))
    End Sub

    ''' <summary>
    ''' Default attributes plus an explicit id, for objects identified before their content is
    ''' known.
    ''' </summary>
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

    ''' <summary>
    ''' Union of the Rhino object types this class handles. Of the values the ObjectType property
    ''' can return other than None and Phantom, Detail is the one left out.
    ''' </summary>
    Public Overloads Shared Property ObjectTypeMask As ObjectType =
      ObjectType.Point Or ObjectType.PointSet Or ObjectType.Curve Or ObjectType.Surface Or
      ObjectType.Brep Or ObjectType.Mesh Or ObjectType.Light Or ObjectType.Annotation Or
      ObjectType.InstanceReference Or ObjectType.TextDot Or ObjectType.Hatch Or
      ObjectType.SubD Or ObjectType.Extrusion

    ''' <summary>
    ''' Nothing in, Nothing out; otherwise the attributes are wrapped in a new ModelObject.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelObject
      Return If(attributes Is Nothing, Nothing, New ModelObject(attributes))
    End Operator

    ''' <summary>
    ''' Returns Nothing for missing or deleted objects and for objects with a nonzero
    ''' ReferenceModelSerialNumber. An object without a document is read directly. A document object
    ''' must already be registered in ModelManifest; otherwise the conversion throws
    ''' InvalidCastException instead of returning Nothing.
    ''' </summary>
    Public Overloads Shared Widening Operator CType([object] As RhinoObject) As ModelObject
      If [object] Is Nothing Then Return Nothing
      If [object].IsDeleted Then Return Nothing
      If [object].ReferenceModelSerialNumber <> 0 Then Return Nothing
      Dim doc = [object].Document
      ' Attributes.From returns Attributes, which becomes a ModelObject through the widening
      ' operator above.
      If doc Is Nothing Then Return Attributes.From([object])
      Dim value As ModelObject = Nothing
      If ModelManifest.TryGetReference(doc, [object].Id, value) Then Return value
      Throw New InvalidCastException($"{[object].Id} not found")
    End Operator

#Region "methods"

    ''' <summary>
    ''' First tries ToPlane_Secondary. Failing that, it puts a plane at the bounding-box centre with
    ''' a world-Z normal. For example, a box from (0,0,0) to (2,4,6) gives origin (1,2,3). It
    ''' returns False only when the bounding box is invalid.
    ''' </summary>
    Private Shared Function TryGetPlane(geo As IGH_GeometricGoo, ByRef plane As Plane) As Boolean
      If ToPlane_Secondary(geo, plane) Then Return True
      Dim bb = geo.Boundingbox
      If Not bb.IsValid Then Return False
      plane = New Plane(bb.Center, Vector3d.ZAxis)
      Return True
    End Function

    ''' <summary>
    ''' Measures the geometry's bounding box after a change of basis from WorldXY to the chosen
    ''' plane, so the three intervals are expressed along that plane's axes, which is how Box
    ''' interprets them. A geometry extending one unit each way from the plane origin gives
    ''' intervals [-1,1] on every axis.
    ''' </summary>
    Private Shared Function TryGetBox(geo As IGH_GeometricGoo, ByRef box As Box) As Boolean
      Dim plane As Plane = Plane.Unset, bb As BoundingBox
      If Not TryGetPlane(geo, plane) Then Return False
      bb = geo.GetBoundingBox(Transform.ChangeBasis(Plane.WorldXY, plane))
      If Not bb.IsValid Then Return False
      box = New Box(plane, New Interval(bb.Min.X, bb.Max.X), New Interval(bb.Min.Y, bb.Max.Y), New Interval(bb.Min.Z, bb.Max.Z))
      Return True
    End Function

    ''' <summary>
    ''' Conversion order matters. Generic content casting comes first. Geometric goo follows: a live
    ''' ObjRef resolves to the referenced Rhino object, then referenced goo is looked up by
    ''' ReferenceID in the active document, and otherwise the goo is wrapped as new attributes. Raw
    ''' values and strings go last, to Attributes.Cast. The Attributes results reach the ModelObject
    ''' return type through the widening operator.
    ''' </summary>
    Public Overloads Shared Function Cast(source As Object) As ModelObject
      If source Is Nothing Then Return Nothing
      Dim value = ModelContent.Cast(Of Attributes, ModelObject)(source)
      If value IsNot Nothing Then Return value
      If GetType(IGH_GeometricGoo).IsAssignableFrom(source.GetType()) Then
        ' The ObjRef is disposed by the Using block once the object is read. The RhinoObject
        ' conversion can throw if the object is not registered in the manifest.
        Dim objref = TryCast(source, IGH_GeometricGooWithObjRef)?.GetObjRef()
        If objref IsNot Nothing Then
          Using objref
            Return CType(objref.[Object](), ModelObject)
          End Using
        End If
        Dim geo = DirectCast(source, IGH_GeometricGoo)
        ' With no active document the null-conditional yields Nothing, and the RhinoObject
        ' conversion then returns Nothing too.
        If geo.IsReferencedGeometry Then Return CType(Instances.ActiveRhinoDoc?.Objects.FindId(geo.ReferenceID), ModelObject)
        Return New Attributes With {.Geometry = geo}
      End If
      Return Attributes.Cast(source)

    End Function

    ''' <summary>
    ''' Clears the geometry's caches first, then the referenced data held by the base.
    ''' </summary>
    Protected Sub ClearCaches()
      If Attribs.Geometry IsNot Nothing Then
        Attribs.Geometry.ClearCaches()
      End If
      UnloadReferencedData()
    End Sub

    ''' <summary>
    ''' Only objects with no viewport, or those bound to the model-space viewport, report a clipping
    ''' box. Page-space objects and geometry without preview support report an empty box, so they
    ''' are not previewed here.
    ''' </summary>
    <Browsable(False)>
    Private ReadOnly Property IGH_PreviewData_ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = ModelViewport.ModelSpace.Id Then
          Dim preview = TryCast(Attribs.Geometry, IGH_PreviewData)
          If preview IsNot Nothing Then Return preview.ClippingBox
        End If
        Return BoundingBox.Empty
      End Get
    End Property

    ''' <summary>
    ''' Same viewport gate as ClippingBox. Wires are drawn only when the geometry itself supports
    ''' preview.
    ''' </summary>
    Private Sub IGH_PreviewData_DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = ModelViewport.ModelSpace.Id Then
        Dim preview = TryCast(Attribs.Geometry, IGH_PreviewData)
        preview?.DrawViewportWires(args)
      End If
    End Sub

    ''' <summary>
    ''' Same gate for shaded meshes.
    ''' </summary>
    Private Sub IGH_PreviewData_DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = ModelViewport.ModelSpace.Id Then
        Dim preview = TryCast(Attribs.Geometry, IGH_PreviewData)
        preview?.DrawViewportMeshes(args)
      End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the geometry cannot supply preview meshes.
    ''' </summary>
    Private Function IGH_PreviewMeshData_GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      Dim geometry = TryCast(Attribs.Geometry, IGH_PreviewMeshData)
      Return If(geometry Is Nothing, Nothing, geometry.GetPreviewMeshes())
    End Function

    ''' <summary>
    ''' Forwards to the geometry, if it supports preview meshes. Otherwise does nothing.
    ''' </summary>
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      Dim geometry = TryCast(Attribs.Geometry, IGH_PreviewMeshData)
      If geometry IsNot Nothing Then geometry.DestroyPreviewMeshes()
    End Sub

#Region "IGH_RenderAwareData Members"

    ''' <summary>
    ''' Silently does nothing for geometry that is not render-aware.
    ''' </summary>
    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If TypeOf Attribs.Geometry Is IGH_RenderAwareData Then
        DirectCast(Attribs.Geometry, IGH_RenderAwareData).AppendRenderGeometry(args, material)
      End If
    End Sub

#End Region

#Region "IGH_BakeAwareData Members"

    ''' <summary>
    ''' Two paths. Push-aware geometry goes through PushContent, which ends in the enabler's
    ''' SubPushContent and returns the new id as a string. Other geometry bakes itself, after
    ''' GetAttributesContent has filled the context's attributes. Either way, success requires a
    ''' non-empty object id.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Attribs.Geometry Is Nothing Then Return False
      ' Invalid geometry is baked only if the user agrees. The prompt receives the lower-cased
      ' type name.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, att)
      If TypeOf Attribs.Geometry Is IGH_PushAwareContentGeometry Then
        Dim value As String = Nothing
        If ModelContentExtension.PushContent(Me, context, value) = False Then Return False
        ' Guid.TryParse sets obj_guid to Guid.Empty when parsing fails, so the final check then
        ' reports failure.
        Guid.TryParse(value, obj_guid)
      Else
        Dim baker = TryCast(Attribs.Geometry, IGH_BakeAwareData)
        If baker Is Nothing Then Return False
        If Not GetAttributesContent(context) Then Return False
        If Not baker.BakeGeometry(context.Target, context.Attributes, obj_guid) Then Return False
      End If
      Return obj_guid <> Guid.Empty
    End Function

#End Region
#Region "properties"
    ''' <summary>
    ''' Returns the content this geometry depends on: an instance definition, an annotation style or
    ''' a hatch pattern, checked in that order. Returns Nothing for any other geometry.
    ''' </summary>
    Private Function GetStyle() As ModelContent
      Dim geometry = Attribs.Geometry
      Dim instanceReference = TryCast(geometry, GH_InstanceReference)
      Dim dimension As GH_AnnotationBase = TryCast(geometry, GH_AnnotationBase)
      Dim hatchPattern As GH_Hatch = TryCast(geometry, GH_Hatch)
      If instanceReference IsNot Nothing Then
        Return instanceReference.InstanceDefinition
      ElseIf dimension IsNot Nothing Then
        Return dimension.Style
      ElseIf hatchPattern IsNot Nothing Then
        Return hatchPattern.Pattern
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Joins the type name, the style path and this object's path with " : ", skipping any that are
    ''' empty. For example, "Model Hatch", pattern "Grid" and path "A" give "Model Hatch : Grid :
    ''' A".
    ''' </summary>
    Public Overrides Function TooltipString() As String
      Dim tooltip As String = TypeName
      Dim Style = GetStyle()
      Dim StyleName = If(Style Is Nothing, Nothing, Style.Path)
      If Not StyleName.IsDefaultOrEmpty Then tooltip &= String.Format(" : {0}", StyleName)
      Dim PathName = Path
      If Not PathName.IsDefaultOrEmpty Then tooltip &= String.Format(" : {0}", PathName)
      Return tooltip
    End Function

    ''' <summary>
    ''' Same as the tooltip, except that Name is used when Path is empty and a short id is appended.
    ''' An id such as 1a2b3c4d-… adds " : {1a2b3c4d…}".
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim tooltip As String = TypeName
      Dim Style = GetStyle()
      Dim StyleName = If(Style Is Nothing, Nothing, Style.Path)
      If Not StyleName.IsDefaultOrEmpty Then tooltip &= String.Format(" : {0}", StyleName)
      Dim PathName = Path
      If Not PathName.IsDefaultOrEmpty Then
        tooltip &= String.Format(" : {0}", PathName)
      ElseIf Not String.IsNullOrWhiteSpace(Name) Then
        tooltip += $" : {Name}"
      End If
      MyBase.ToString()
      ' For a Guid, Nothing means Guid.Empty, so an empty id is never appended.
      If Id.HasValue AndAlso Id.Value <> Nothing Then
        tooltip += String.Format(" : {{{0}…}}", Id.Value.ToString("D").Substring(0, 8)) ' Non-i18n.
      End If
      Return tooltip
    End Function
#End Region
#Region "ModelContent"


    ''' <summary>
    ''' Adds the ids of every content item this object depends on: its runtime id, style, layer,
    ''' display mode, linetype, material and viewport. The null-conditional chains skip unset parts,
    ''' and a set ignores duplicates.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))

      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)

      ' Style
      GetStyle()?.GetReferences(references)

      Layer?.GetReferences(references)
      Display?.Mode?.GetReferences(references)
      Drafting?.Linetype?.Linetype?.GetReferences(references)
      Render?.Material?.Material?.GetReferences(references)

      Visibility?.Viewport?.GetReferences(references)
    End Sub
#End Region

    ''' <summary>
    ''' Registers one enabler per Rhino type at type initialization and keeps the returned instance.
    ''' LightObject gets its own enabler because lights live in a separate document table.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = ModelContentEnabler.Add(GetType(RhinoObject), New ModelContentEnabler())
    Friend Shared ReadOnly SharedLightEnabler As ModelLightEnabler = ModelContentEnabler.Add(GetType(LightObject), New ModelLightEnabler())

    ''' <summary>
    ''' Lights must be pushed through the light enabler. Everything else goes through the general
    ''' object enabler.
    ''' </summary>
    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return If(ObjectType = ObjectType.Light, SharedLightEnabler, SharedContentEnabler)
      End Get
    End Property

    ''' <summary>
    ''' Returns the layer index to use, or Integer.MinValue when the push fails. An unset layer
    ''' first reuses a non-negative index already present in the context attributes. Only then does
    ''' it fall back to a per-type default layer, flagging useDefaultLayer.
    ''' </summary>
    Private Function PushLayer(context As PushContentContext) As Integer

      Dim useDefaultLayer = False
      Dim layer = Me.Layer
      If layer Is Nothing Then
        If context.Attributes.LayerIndex >= 0 Then Return context.Attributes.LayerIndex
        useDefaultLayer = True
        ' Detail, Phantom and None have no case here, so the layer stays Nothing for PushReference
        ' to handle.
        Select Case Me.ObjectType
          Case ObjectType.Point : layer = ModelLayer.Point
          Case ObjectType.PointSet : layer = ModelLayer.Point
          Case ObjectType.Curve : layer = ModelLayer.Curve
          Case ObjectType.Surface : layer = ModelLayer.Surface
          Case ObjectType.Extrusion : layer = ModelLayer.Extrusion
          Case ObjectType.Brep : layer = ModelLayer.Brep
          Case ObjectType.SubD : layer = ModelLayer.SubD
          Case ObjectType.Mesh : layer = ModelLayer.Mesh
          Case ObjectType.Light : layer = ModelLayer.Light
          Case ObjectType.TextDot : layer = ModelLayer.Annotation
          Case ObjectType.Hatch : layer = ModelLayer.Annotation
          Case ObjectType.Annotation : layer = ModelLayer.Annotation
          Case ObjectType.InstanceReference
            ' An instance reference goes on its definition's layer. The Plane path maps to the
            ' shared ModelLayer.Plane instance; any other path is converted through CType.
            Dim instanceDefLayer = DirectCast(Attribs.Geometry, GH_InstanceReference).InstanceDefinition?.Layer
            If Not String.IsNullOrEmpty(instanceDefLayer) Then
              layer = If(instanceDefLayer = ModelLayer.Plane.Path, ModelLayer.Plane, CType(instanceDefLayer, ModelLayer))
            End If
        End Select
      End If

      Dim index As ModelComponent = ModelLayer.PushReference(context, layer, useDefaultLayer)
      Return If(index Is Nothing, Integer.MinValue, index.Index)

    End Function

    ''' <summary>
    ''' Writes this object's settings into context.Attributes, mutating that object in place. Only
    ''' parts that are set overwrite anything. Parts left unset keep what the context already holds,
    ''' which may be a duplicate of an existing object's attributes from SubPushContent. Returns
    ''' False when a dependent layer, display mode, linetype or page viewport cannot be pushed, or
    ''' when the viewport is unknown.
    ''' </summary>
    Private Function GetAttributesContent(context As PushContentContext) As Boolean

      Dim attributes = context.Attributes
      ' The batch maps this object's path to a name. A default result leaves the existing name
      ' untouched.
      Dim name = context.Batch(Path)
      If Not name.IsDefault Then attributes.Name = name

      ' Extended attributes go into the user dictionary before anything else, so later steps such
      ' as tracking can still add their own keys.
      ApplyExtendedAttributesTo(attributes.UserDictionary, Me)

      If Not UserText.IsDefault Then attributes.SetUserStrings(UserText)
      If Url IsNot Nothing Then attributes.Url = Url
      attributes.LayerIndex = PushLayer(context)
      ' Integer.MinValue is PushLayer's failure value. Returning here leaves the attributes partly
      ' filled.
      If attributes.LayerIndex = Integer.MinValue Then Return False

      If Frame IsNot Nothing Then attributes.SetObjectFrame(Frame.Value)

      If Display IsNot Nothing Then
        Dim Mode = Display.Mode
        If Mode IsNot Nothing Then
          ' The Unset mode explicitly clears an override. Any other mode is first pushed into the
          ' document, and its description is then assigned.
          If Mode.Id = ModelDisplayMode.Unset.Id Then
            attributes.RemoveDisplayModeOverride()
          Else
            Dim modeDescription As Rhino.Display.DisplayModeDescription = ModelDisplayMode.PushReference(context, Mode)
            If modeDescription Is Nothing Then Return False
            attributes.SetDisplayModeOverride(modeDescription)
          End If
        End If
        ' Source and colour are always set together, so a stored colour never goes out with a
        ' stale source.
        If Display.Color.HasValue Then
          Dim color = Display.Color.Value
          attributes.ColorSource = color.Source
          attributes.ObjectColor = color.Color
        End If
        If Display.WireDensity.HasValue Then
          attributes.WireDensity = Display.WireDensity.Value
        End If
      End If

      If Drafting IsNot Nothing Then
        If Drafting.Color.HasValue Then
          Dim value = Drafting.Color.Value
          attributes.PlotColorSource = value.Source
          attributes.PlotColor = value.Color
        End If

        If Drafting.Linetype.HasValue Then
          Dim value = Drafting.Linetype.Value
          attributes.LinetypeSource = value.Source
          ' A linetype index is needed only when the object supplies its own linetype. A failed
          ' push yields Integer.MinValue and aborts.
          If attributes.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject Then
            attributes.LinetypeIndex = If(ModelLinetype.PushReference(context, value.Linetype)?.Index, Integer.MinValue)
            If attributes.LinetypeIndex = Integer.MinValue Then Return False
          End If
        End If

        If Drafting.LineScale.HasValue Then attributes.LinetypePatternScale = Drafting.LineScale.Value
        If Drafting.LineWidth.HasValue Then
          Dim value = Drafting.LineWidth.Value
          attributes.PlotWeightSource = value.Source
          attributes.PlotWeight = value.Width
        End If

        If Drafting.Order.HasValue Then attributes.DisplayOrder = Drafting.Order.Value
      End If

      If Render IsNot Nothing Then
        If Render.CastsShadows.HasValue Then attributes.CastsShadows = Render.CastsShadows.Value
        If Render.ReceivesShadows.HasValue Then attributes.ReceivesShadows = Render.ReceivesShadows.Value

        If Render.MeshingParameters IsNot Nothing Then Render.MeshingParameters.ApplyTo(attributes)

        ' When the object supplies its own non-default material, an existing material slot is
        ' reused, or a new one is added, and then rewritten from the pushed material. Otherwise
        ' MaterialIndex becomes -1.
        If Render.Material.HasValue Then
          Dim material = Render.Material.Value
          attributes.MaterialSource = material.Source
          If attributes.MaterialSource = ObjectMaterialSource.MaterialFromObject Then
            ' Comparing nullable ids gives Nothing when either id is Nothing; GetValueOrDefault
            ' turns that into False, so such a material counts as non-default.
            If material.Material IsNot Nothing AndAlso Not (material.Material.Id = ModelRenderMaterial.Default.Id).GetValueOrDefault() Then
              ' A negative index means no slot yet. SubPushContent copies a tracked object's
              ' MaterialIndex into the context first, so re-pushing rewrites the same material
              ' instead of adding another.
              If attributes.MaterialIndex < 0 Then
                attributes.MaterialIndex = context.Target.Materials.Add()
              End If
              Dim rhinoMaterial = context.Target.Materials(attributes.MaterialIndex)
              If material.Material.PushReference(context, rhinoMaterial) Then
                context.Target.Materials.Modify(rhinoMaterial, attributes.MaterialIndex, True)
              End If

            Else
              attributes.MaterialIndex = -1
            End If
          End If

        End If

      End If

      ' The mode is reset to Normal only when Locked or Hidden is set, then overridden in order,
      ' so Hidden wins. For example, Locked=True with Hidden=True gives ObjectMode.Hidden.
      If Visibility IsNot Nothing Then
        If (Visibility.Locked.HasValue OrElse Visibility.Hidden.HasValue) Then
          attributes.Mode = ObjectMode.Normal
          If Visibility.Locked.HasValue AndAlso Visibility.Locked.Value Then attributes.Mode = ObjectMode.Locked
          If Visibility.Hidden.HasValue AndAlso Visibility.Hidden.Value Then attributes.Mode = ObjectMode.Hidden
        End If
        ' Page-space viewports are pushed, and the object is bound to the resulting page's main
        ' viewport. Model space is accepted only as the model-space viewport itself. Any other
        ' combination fails.
        Dim viewport As ModelViewport = Visibility.Viewport
        If viewport IsNot Nothing Then
          If viewport.Space = ActiveSpace.PageSpace Then
            Dim rhinoViewport = ModelPageViewport.PushReference(context, TryCast(viewport, ModelPageViewport))
            If rhinoViewport Is Nothing Then Return False
            attributes.ViewportId = rhinoViewport.MainViewport.Id
            attributes.Space = viewport.Space
          ElseIf viewport.Space = ActiveSpace.ModelSpace AndAlso viewport.Id = ModelViewport.ModelSpace.Id Then
            attributes.ViewportId = viewport.Id.Value
            attributes.Space = viewport.Space
          Else
            Return False ' Unknown viewport.
          End If
        End If
      End If

      Return True

    End Function

#Region "IGH_PushAwareContentGeometry Members"

    ''' <summary>
    ''' Obtains the geometry to add or replace, and fills context.Attributes along the way.
    ''' Push-aware geometry does both itself after the attributes are prepared. Otherwise it uses a
    ''' shallow duplicate of the converted geometry, or, failing that, the script value cast
    ''' directly without duplication. The attributes are filled only after geometry is found.
    ''' </summary>
    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent

      Dim content = TryCast(Attribs.Geometry, IGH_PushAwareContentGeometry)

      If content IsNot Nothing Then
        Return GetAttributesContent(context) AndAlso content.GetGeometryContent(context, geometry)
      End If

      geometry = ToGeometryBase(Attribs.Geometry)?.DuplicateShallow()
      If geometry IsNot Nothing Then Return GetAttributesContent(context)
      geometry = TryCast(Attribs.Geometry.ScriptVariable(), GeometryBase)
      If geometry IsNot Nothing Then Return GetAttributesContent(context)

      Return False

    End Function

#End Region

#End Region
#Region "Nested Types"

    ''' <summary>
    ''' Holds the geometry and the per-object settings. It normalizes geometry on assignment,
    ''' compares, serializes, and converts Rhino objects and RhinoCommon values into ModelObject
    ''' content.
    ''' </summary>
    Public Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Private _Geometry As IGH_GeometricGoo
      Private _Frame As Plane?
      Private _Url As String
      Private _Layer As ModelLayer
      Private _Visibility As ObjectVisibility
      Private _Display As ObjectDisplay
      Private _Drafting As ObjectDrafting
      Private _Render As ObjectRender

      Protected Friend Overrides Function IsValidContentName(value As ModelContentName) As Boolean
        ' A default name is rejected, so every model object must carry a name.
        If value.IsDefault Then Return False ' All geometry should have a name.
        Return True
      End Function

      ''' <summary>
      ''' Lists the parts that are set, in a fixed order, dropping blank entries and indenting each
      ''' entry by two spaces.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim info As New List(Of String)
        If Layer IsNot Nothing Then info.Add($"Layer = {Layer.DisplayName}")
        If Visibility IsNot Nothing Then info.Add(String.Join(Environment.NewLine, Visibility.ToDetails))
        If Display IsNot Nothing Then info.Add(String.Join(Environment.NewLine, Display.ToDetails()))
        If Drafting IsNot Nothing Then info.Add(String.Join(Environment.NewLine, Drafting.ToDetails()))
        If Render IsNot Nothing Then info.Add(String.Join(Environment.NewLine, Render.ToDetails()))
        If Url IsNot Nothing Then info.Add($"URL = {Url}")
        Return String.Join(Environment.NewLine,
                           From line In info
                           Where Not String.IsNullOrWhiteSpace(line)
                           Select $"  {line}")
      End Function
#Region "Equality"
      ''' <summary>
      ''' Geometry is left out of the hash. Equality also compares geometry, so equal attributes
      ''' still hash alike.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
               comparer.GetHashCode(Frame) Xor
               comparer.GetHashCode(Url) Xor
               comparer.GetHashCode(Layer) Xor
               comparer.GetHashCode(Visibility) Xor
               comparer.GetHashCode(Display) Xor
               comparer.GetHashCode(Drafting) Xor
               comparer.GetHashCode(Render)
      End Function

      ''' <summary>
      ''' Routes comparer-based equality through Equivalents, adapting the comparer.
      ''' </summary>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Plain equality uses the default equivalence rules.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' The base fields must match first, then each optional part. Geometry is compared only once
      ''' everything else matches.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If MyBase.Equivalents(other, comparer) Then
          If comparer.Equivalents(Frame, other.Frame) AndAlso
           comparer.Equivalents(Url, other.Url) AndAlso
           comparer.Equivalents(Layer, other.Layer) AndAlso
           comparer.Equivalents(Visibility, other.Visibility) AndAlso
           comparer.Equivalents(Display, other.Display) AndAlso
           comparer.Equivalents(Drafting, other.Drafting) AndAlso
           comparer.Equivalents(Render, other.Render) Then
            Return GeometryEquivalents(Geometry, other.Geometry, comparer)
          End If
        End If
        Return False
      End Function

      ''' <summary>
      ''' The interface entry point simply forwards to Equivalents.
      ''' </summary>
      Private Overloads Function Equivatents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Two Nothing values are equal, and exactly one Nothing is unequal. Runtime types must
      ''' match. GeometryBase values use ModelContentEnabler.GeometryEquals, which also checks
      ''' annotation styles and light settings. Other script values, such as points, go to the
      ''' comparer.
      ''' </summary>
      Private Shared Function GeometryEquivalents(left As IGH_GeometricGoo, right As IGH_GeometricGoo, comparer As IEquivalenceComparer) As Boolean
        If left Is Nothing OrElse right Is Nothing Then Return left Is right
        If Not comparer.Equivalents(left.GetType(), right.GetType()) Then Return False
        Dim leftValue = left.ScriptVariable()
        Dim rightValue = right.ScriptVariable()
        If TypeOf leftValue Is GeometryBase AndAlso TypeOf rightValue Is GeometryBase Then
          Return ModelObject.ModelContentEnabler.GeometryEquals(DirectCast(leftValue, GeometryBase), DirectCast(rightValue, GeometryBase))
        Else
          Return comparer.Equivalents(leftValue, rightValue)
        End If
      End Function
#End Region


      ''' <summary>
      ''' Normalizes whatever is assigned. ObjRef-capable goo is kept, but if it is referenced
      ''' geometry it is duplicated and its reference cleared. Boxes become their GeometryBase goo.
      ''' Planes become instance references of the Plane definition placed by a WorldXY-to-plane
      ''' transform. Anything else is converted through GeometryBase, or the setter throws
      ''' InvalidCastException.
      ''' </summary>
      Friend Property Geometry As IGH_GeometricGoo
        Get
          Return _Geometry
        End Get
        Set(value As IGH_GeometricGoo)
          If TypeOf value Is IGH_GeometricGooWithObjRef Then
            _Geometry = value
            If _Geometry.IsReferencedGeometry Then
              _Geometry = _Geometry.DuplicateGeometry()
              _Geometry.ReferenceID = Guid.Empty
            End If
          ElseIf TypeOf value Is GH_Box Then
            _Geometry = ToGeometricGoo(DirectCast(value, GH_Box).ToGeometryBase())
          ElseIf TypeOf value Is GH_Plane Then
            _Geometry = New GH_InstanceReference(Transform.PlaneToPlane(Plane.WorldXY, (DirectCast(value, GH_Plane).Value))) With {.InstanceDefinition = ModelInstanceDefinition.Plane}
          ElseIf value IsNot Nothing Then
            ' Anything else, including already level 1 geometric goo, text dots and leaders.
            Dim geometryBase As GeometryBase = Nothing
            ' CastTo is tried first. If it fails, the script value is converted with
            ' ToGeometryBase.
            If Not DirectCast(value, IGH_Goo).CastTo(geometryBase) Then
              geometryBase = ToGeometryBase(value.ScriptVariable())
            End If
            Dim geometricGoo = ToGeometricGoo(geometryBase)
            If geometricGoo Is Nothing Then
              Throw New InvalidCastException($"{value.TypeName} is not a valid model geometry.")
            Else
              _Geometry = geometricGoo
              ' Clearing ReferenceID keeps stored geometry detached from any document object.
              _Geometry.ReferenceID = Guid.Empty
            End If
          Else
            _Geometry = Nothing
          End If
        End Set
      End Property
      Public Property Frame As Plane?
        Get
          Return _Frame
        End Get
        Set
          _Frame = Value
        End Set
      End Property

      Public Property Url As String
        Get
          Return _Url
        End Get
        Set
          _Url = Value
        End Set
      End Property

      ''' <summary>
      ''' Nothing means no layer is set. PushLayer then reuses the context's layer or picks a
      ''' per-type default.
      ''' </summary>
      Public Property Layer As ModelLayer
        Get
          Return _Layer
        End Get
        Set(value As ModelLayer)
          _Layer = Value
        End Set
      End Property

      Public Property Visibility As ObjectVisibility
        Get
          Return _Visibility
        End Get
        Set(value As ObjectVisibility)
          _Visibility = value
        End Set
      End Property

      Public Property Display As ObjectDisplay
        Get
          Return _Display
        End Get
        Set(value As ObjectDisplay)
          _Display = value
        End Set
      End Property

      Public Property Drafting As ObjectDrafting
        Get
          Return _Drafting
        End Get
        Set(value As ObjectDrafting)
          _Drafting = value
        End Set
      End Property

      Public Property Render As ObjectRender
        Get
          Return _Render
        End Get
        Set(value As ObjectRender)
          _Render = value
        End Set
      End Property

      ''' <summary>
      ''' Wraps these attributes in a new ModelObject.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelObject(Me)
      End Function

      ''' <summary>
      ''' Returns Nothing for an invalid frame, so Frame stays unset and GetAttributesContent leaves
      ''' the object frame alone.
      ''' </summary>
      Private Shared Function GetObjectFrame(objectAttributes As ObjectAttributes) As Plane?
        Dim plane = objectAttributes.ObjectFrame()
        If Not plane.IsValid Then Return Nothing
        Return plane
      End Function


      ''' <summary>
      ''' A string becomes path-only attributes, provided it is a valid component name. RhinoCommon
      ''' values map to matching goo: rectangles and polylines become polyline curves and ellipses
      ''' NURBS curves. Cylinders and cones become uncapped Breps, and spheres and tori Breps. Plane
      ''' and Box goo are further converted by the Geometry setter. Unrecognized input returns
      ''' Nothing.
      ''' </summary>
      Friend Shared Function Cast(source As Object) As Attributes
        If source Is Nothing Then Return Nothing
        If TypeOf source Is String Then
          Dim Path = DirectCast(source, String)
          Return If(Not ModelComponent.IsValidComponentName(Path), Nothing, New Attributes With {.Path = Path})
        ElseIf TypeOf source Is GeometryBase Then
          Return New Attributes With {.Geometry = ToGeometricGoo(source)}
        ElseIf TypeOf source Is Point3d Then
          Return New Attributes With {.Geometry = New GH_Point(DirectCast(source, Point3d))}
        ElseIf TypeOf source Is Plane Then
          Return New Attributes With {.Geometry = New GH_Plane(DirectCast(source, Plane))}
        ElseIf TypeOf source Is Box Then
          Return New Attributes With {.Geometry = New GH_Box(DirectCast(source, Box))}
        ElseIf TypeOf source Is Rectangle3d Then
          Return New Attributes With {.Geometry = New GH_Curve(DirectCast(source, Rectangle3d).ToPolyline().ToPolylineCurve())}
        ElseIf TypeOf source Is Polyline Then
          Return New Attributes With {.Geometry = New GH_Curve(DirectCast(source, Polyline).ToPolylineCurve())}
        ElseIf TypeOf source Is Line Then
          Return New Attributes With {.Geometry = New GH_Line(DirectCast(source, Line))}
        ElseIf TypeOf source Is Arc Then
          Return New Attributes With {.Geometry = New GH_Arc(DirectCast(source, Arc))}
        ElseIf TypeOf source Is Circle Then
          Return New Attributes With {.Geometry = New GH_Circle(DirectCast(source, Circle))}
        ElseIf TypeOf source Is Ellipse Then
          Return New Attributes With {.Geometry = New GH_Curve(DirectCast(source, Ellipse).ToNurbsCurve())}
        ElseIf TypeOf source Is Cylinder Then
          Return New Attributes With {.Geometry = New GH_Surface(DirectCast(source, Cylinder).ToBrep(False, False))}
        ElseIf TypeOf source Is Cone Then
          Return New Attributes With {.Geometry = New GH_Surface(DirectCast(source, Cone).ToBrep(False))}
        ElseIf TypeOf source Is Sphere Then
          Return New Attributes With {.Geometry = New GH_Surface(DirectCast(source, Sphere).ToBrep())}
        ElseIf TypeOf source Is Torus Then
          Return New Attributes With {.Geometry = New GH_Surface(DirectCast(source, Torus).ToBrep())}
        End If
        Return Nothing
      End Function

      ''' <summary>
      ''' Prefers the object's own document over the argument. The ObjRef is disposed once the
      ''' geometry has been read.
      ''' </summary>
      Friend Shared Shadows Function From(rhinoObject As RhinoObject, Optional document As RhinoDoc = Nothing) As Attributes
        If rhinoObject Is Nothing Then Return Nothing
        document = If(rhinoObject.Document, document)
        Using reference As New ObjRef(rhinoObject)
          Return From(document, rhinoObject.Attributes, ObjRefToGeometry(reference))
        End Using
      End Function
      ''' <summary>
      ''' Duplicates the geometry so the document's object is not shared. It then resolves the data
      ''' the goo needs from the document: the instance definition by parent id, the hatch pattern
      ''' by index, or the dimension style by id. A Nothing document leaves the definition and style
      ''' as Nothing.
      ''' </summary>
      Friend Shared Shadows Function From(document As RhinoDoc, objectAttributes As ObjectAttributes, geometry As GeometryBase) As Attributes
        Dim geo = ToGeometricGoo(geometry.Duplicate())
        Dim defaultGoo = TryCast(geo, GH_InstanceReference)
        Dim defaultHatch = TryCast(geo, GH_Hatch)
        Dim defaultDimension As GH_AnnotationBase = TryCast(geo, GH_AnnotationBase)
        If defaultGoo IsNot Nothing Then
          defaultGoo.InstanceDefinition = CType(document?.InstanceDefinitions.FindId(defaultGoo.Value.ParentIdefId), ModelInstanceDefinition)
        ElseIf defaultHatch IsNot Nothing Then
          defaultHatch.Pattern = ModelHatchPattern.FromIndex(document, defaultHatch.Value.PatternIndex)
        ElseIf defaultDimension IsNot Nothing Then
          defaultDimension.Style = CType(document?.DimStyles.FindId(defaultDimension.Value.DimensionStyleId), Annotations.ModelAnnotationStyle)
        End If
        Return From(document, objectAttributes, geo)
      End Function

      ''' <summary>
      ''' Assigns _Geometry directly, bypassing the setter's conversion, then clears its
      ''' ReferenceID. A missing name or URL becomes an empty string, and zero user strings give
      ''' ModelUserText.Empty. Extended attributes are read from the user dictionary last.
      ''' </summary>
      Friend Shared Shadows Function From(document As RhinoDoc, objectAttributes As ObjectAttributes, geometricGoo As IGH_GeometricGoo) As Attributes
        Dim attributes As New Attributes With {
          .Path = If(objectAttributes.Name, ""),
          .UserText = If(objectAttributes.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(objectAttributes.GetUserStrings())),
          .Url = If(objectAttributes.Url, ""),
          ._Geometry = geometricGoo,
          .Frame = GetObjectFrame(objectAttributes),
          .Layer = ModelLayer.FromIndex(document, objectAttributes.LayerIndex),
          .Visibility = ObjectVisibility.ExtractFrom(objectAttributes, document),
          .Display = ObjectDisplay.ExtractFrom(objectAttributes),
          .Drafting = ObjectDrafting.ExtractFrom(objectAttributes, document),
          .Render = ObjectRender.ExtractFrom(objectAttributes, document)
          }
        If attributes._Geometry IsNot Nothing Then attributes._Geometry.ReferenceID = Guid.Empty

        ExtractExtendedAttributesFrom(objectAttributes.UserDictionary, attributes)
        Return attributes
      End Function

#Region "NamedObject Members"

      ''' <summary>
      ''' Base data is written first. Chunk and item names must match ReadData exactly.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        WriteChunk(Of IGH_GeometricGoo)(writer, "Geometry", Geometry)
        Write(writer, "Frame", Frame)
        Write(Of ModelLayer)(writer, "Layer", Layer)
        WriteChunk(Of ObjectVisibility)(writer, "Visibility", Visibility)
        WriteChunk(Of ObjectDisplay)(writer, "Display", Display)
        WriteChunk(Of ObjectDrafting)(writer, "Drafting", Drafting)
        WriteChunk(Of ObjectRender)(writer, "Render", Render)
        Write(writer, "Url", Url)

        Return True
      End Function

      ''' <summary>
      ''' Reads in the same order and under the same names that WriteData uses.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        ReadChunk(Of IGH_GeometricGoo)(reader, "Geometry", Geometry)
        Read(reader, "Frame", Frame)
        Read(Of ModelLayer)(reader, "Layer", Layer)
        ReadChunk(Of ObjectVisibility)(reader, "Visibility", Visibility)
        ReadChunk(Of ObjectDisplay)(reader, "Display", Display)
        ReadChunk(Of ObjectDrafting)(reader, "Drafting", Drafting)
        ReadChunk(Of ObjectRender)(reader, "Render", Render)
        Read(reader, "Url", Url)

        Return True
      End Function

#End Region

    End Class
#End Region
    ''' <summary>
    ''' Pushes ModelObject content into a document's object table. Pushed objects are tagged with a
    ''' tracking key in their user dictionary, so later pushes can recognise and update them.
    ''' </summary>
    Friend Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelObject, RhinoObject)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.Objects
        End Get
      End Property

      ''' <summary>
      ''' Resolves the target id, finds any existing object, then adds or modifies according to the
      ''' Find, Add and Modify permissions. The resulting id is returned as externalId. An existing
      ''' object without Modify permission is left alone and still reported.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelObject, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        externalId = Nothing
        Const FailedPush As Boolean = False
        Const SuccessfulPush As Boolean = True
        Dim canFind As Boolean = context.Permisions.HasFlag(PushContentPermissions.Find)
        Dim canAdd As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        ' The runtime id known for this document takes precedence. The id already in the context
        ' attributes is used otherwise.
        Dim objectId = If(modelContent.RuntimeId(context.Target), context.Attributes.ObjectId)
        Dim existing As RhinoObject = Nothing
        If canFind Then
          existing = context.Target.Objects.FindId(objectId)
          If existing IsNot Nothing Then
            ' An object tracked under the same key keeps its tracking and material slot. An
            ' untracked object instead becomes the base, using a duplicate of its attributes, so
            ' unset parts keep their current values.
            If IsContentTracked(existing, context.TrackingId) Then
              SubTrackContent(context.Attributes, context.TrackingId)
              context.Attributes.MaterialIndex = existing.Attributes.MaterialIndex
            Else
              context = context.Content(context.Target, existing.Attributes.Duplicate())
            End If
          End If
        End If

        If canAdd OrElse canModify Then
          Dim geometry As GeometryBase = Nothing
          If Not modelContent.GetGeometryContent(context, geometry) Then Return FailedPush
          Using geometry
            If existing Is Nothing Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return FailedPush
              If Not geometry.IsValid Then Return FailedPush

              ' All objects are tracked via user dictionaries.
              SubTrackContent(context.Attributes, context.TrackingId)

              ' The sun is not added, and objectId keeps its earlier value. Other lights go to the
              ' lights table, and the id is read back from it.
              If TypeOf geometry Is Light Then
                If DirectCast(geometry, Light).IsSunLight Then
                  ' The sun light must be handled explicitly by clients.
                Else
                  Dim light = context.Target.Lights.Add(DirectCast(geometry, Light), context.Attributes)
                  If light < 0 Then Return FailedPush
                  objectId = context.Target.Lights(light).Id
                End If
              Else
                objectId = context.Target.Objects.Add(geometry, context.Attributes)
              End If
            Else
              ' Invalid geometry deletes the existing object and reports failure.
              If canModify Then
                If Not geometry.IsValid Then
                  context.Target.Objects.Delete(existing, True, True)
                  Return FailedPush
                End If
                ' An instance-definition object can only be updated in model space without a
                ' viewport. It keeps that mode, because the mode cannot be switched here.
                If existing.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                  If context.Attributes.Space <> ActiveSpace.ModelSpace Then Return FailedPush
                  ' Page views have already been created.
                  If context.Attributes.ViewportId <> Guid.Empty Then Return FailedPush
                  ' Currently No way to just change mode to reference.
                  context.Attributes.Mode = ObjectMode.InstanceDefinitionObject
                ElseIf context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then

                  ' Don't try to modify a reference object with another reference.
                  Return FailedPush
                End If
                ' Attributes and geometry are each written only when they differ, so unchanged
                ' pushes leave the document untouched. Instance-definition geometry may not
                ' change.
                If existing.Geometry.[GetType]() Is geometry.[GetType]() Then
                  Dim geometryEqual As Boolean = GeometryEquals(existing.Geometry, geometry)

                  If Not geometryEqual AndAlso context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                    Return FailedPush
                  End If
                  If Not ObjectAttributesEquals(context.Target, existing.Attributes, context.Attributes) Then
                    If Not context.Target.Objects.ModifyAttributes(objectId, context.Attributes, True) Then Return FailedPush
                  End If
                  If geometryEqual Then

                    'NOP
                  ElseIf TypeOf geometry Is Light Then
                    If DirectCast(geometry, Light).IsSunLight OrElse context.Target.Lights.Modify(objectId, CType(geometry, Light)) Then
                      'Nop
                    Else
                      Return FailedPush
                    End If
                  Else
                    If context.Target.Objects.Replace(objectId, geometry, True) Then
                      'Nop
                    Else
                      Return FailedPush
                    End If
                  End If
                Else
                  ' We cannot replace geometry that has a different type.
                  ' Delete the object and try to add the new geometry as a new object.
                  If context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then Return FailedPush

                  ' Geometry of a different type cannot be replaced. The object is deleted and
                  ' re-added under the same id, so the returned external id stays stable.
                  If Not context.Target.Objects.Delete(existing, True, True) Then Return FailedPush
                  context.Attributes.ObjectId = objectId ' Keep the same Id.
                  objectId = context.Target.Objects.Add(geometry, context.Attributes)
                End If
              End If
            End If
          End Using
        End If

        ' An empty id, such as from a skipped sun with no prior id, counts as failure.
        If objectId = Nothing Then Return FailedPush


        externalId = objectId.ToString()
        Return SuccessfulPush
      End Function

      ''' <summary>
      ''' The exact types must match. Annotations must also share a parent style name and equal
      ''' style attributes. Lights must match in enabled state and intensity. The final check is
      ''' GeometryBase.GeometryEquals.
      ''' </summary>
      Public Shared Function GeometryEquals(left As GeometryBase, right As GeometryBase) As Boolean
        If left.[GetType]() IsNot right.[GetType]() Then Return False
        If TypeOf left Is AnnotationBase Then
          Dim tl = DirectCast(left, AnnotationBase)
          Dim tr = DirectCast(right, AnnotationBase)
          If tl.ParentDimensionStyle.Name <> tr.ParentDimensionStyle.Name Then Return False
          Dim left0 = Annotations.ModelAnnotationStyle.Attributes.From(tl.DimensionStyle, Nothing)
          Dim right0 = Annotations.ModelAnnotationStyle.Attributes.From(tr.DimensionStyle, Nothing)
          If Not left0.Equals(CObj(right0)) Then Return False
        ElseIf TypeOf left Is Light Then
          Dim ll = DirectCast(left, Light)
          Dim lr = DirectCast(right, Light)
          If ll.IsEnabled <> lr.IsEnabled Then Return False
          If ll.Intensity <> lr.Intensity Then Return False
        End If
        Return GeometryBase.GeometryEquals(left, right)
      End Function

      ''' <summary>
      ''' Compares the attribute fields one by one. Colour, plot colour, linetype index and plot
      ''' weight values count only when their source is the object. For example, two ColorFromLayer
      ''' attributes with different ObjectColor are equal.
      ''' </summary>
      Public Shared Function ObjectAttributesEquals(document As RhinoDoc, left As ObjectAttributes, right As ObjectAttributes) As Boolean

        If left.Name <> right.Name Then Return False
        If left.Url <> right.Url Then Return False

        If left.LayerIndex <> right.LayerIndex Then Return False

        If left.Mode <> right.Mode Then Return False
        If left.Space <> right.Space Then Return False
        If left.ViewportId <> right.ViewportId Then Return False

        ' Compares the display-mode override stored for Guid.Empty.
        If left.GetDisplayModeOverride(Guid.Empty) <> right.GetDisplayModeOverride(Guid.Empty) Then Return False

        ' Color Source
        If left.ColorSource <> right.ColorSource Then Return False
        If left.ColorSource = ObjectColorSource.ColorFromObject AndAlso left.ObjectColor <> right.ObjectColor Then Return False
        If left.WireDensity <> right.WireDensity Then Return False

        ' Use Drawing (Plot) Color
        If left.PlotColorSource <> right.PlotColorSource Then Return False
        If left.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject AndAlso left.PlotColor <> right.PlotColor Then Return False

        ' Use Layer Line Type
        If left.LinetypeSource <> right.LinetypeSource Then Return False
        If left.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject AndAlso left.LinetypeIndex <> right.LinetypeIndex Then Return False
        If left.LinetypePatternScale <> right.LinetypePatternScale Then Return False

        ' Print width from object
        If left.PlotWeightSource <> right.PlotWeightSource Then Return False
        If left.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject Then
          If left.PlotWeight <> right.PlotWeight Then Return False
        End If
        If left.DisplayOrder <> right.DisplayOrder Then Return False

        ' Render shadow behaviour
        If left.CastsShadows <> right.CastsShadows Then Return False
        If left.ReceivesShadows <> right.ReceivesShadows Then Return False

        ' Material from object
        If left.MaterialSource <> right.MaterialSource Then Return False
        If left.MaterialSource = ObjectMaterialSource.MaterialFromObject Then
          ' Different material indices still count as equal when both slots hold the same render
          ' material instance.
          If left.MaterialIndex <> right.MaterialIndex Then
            Dim leftMaterial = document.Materials(left.MaterialIndex)?.RenderMaterialInstanceId
            Dim rightMaterial = document.Materials(right.MaterialIndex)?.RenderMaterialInstanceId
            If Not leftMaterial.Equals(rightMaterial) Then Return False
          End If
        End If

        If Not Object.Equals(left.CustomMeshingParameters, right.CustomMeshingParameters) Then Return False
        ' User Text

        Dim leftCount As Integer = left.UserStringCount
        Dim rightCount As Integer = right.UserStringCount
        If leftCount <> rightCount Then Return False
        Dim leftStrings As Specialized.NameValueCollection = left.GetUserStrings()
        Dim rightStrings As Specialized.NameValueCollection = right.GetUserStrings()
        ' User strings are compared by position, so the same pairs in a different order count as
        ' different.
        For i As Integer = 0 To leftCount - 1
          If leftStrings.GetKey(i) <> rightStrings.GetKey(i) Then Return False
          If leftStrings.[Get](i) <> rightStrings.[Get](i) Then Return False
        Next

        If Not ModelContent.ExtendedAttributesEquals(left.UserDictionary, right.UserDictionary) Then Return False
        Return True


      End Function

      ''' <summary>
      ''' Any value under the tracking key marks an object as tracked.
      ''' </summary>
      Protected Overrides Function IsContentTracked(content As RhinoObject) As Boolean
        Return content.Attributes.UserDictionary.ContainsKey(TrackingKeyField)
      End Function
      ''' <summary>
      ''' Tracking keys are compared without regard to case or culture.
      ''' </summary>
      Protected Overrides Function IsContentTracked(content As RhinoObject, key As String) As Boolean
        Dim value As String = Nothing
        If Not content.Attributes.UserDictionary.TryGetString(TrackingKeyField, value) Then Return False

        ' Neither case, nor cultural differences matter for tracking keys.
        Return String.Equals(value, key, StringComparison.InvariantCultureIgnoreCase)
      End Function
      Protected Overrides Function SubTryGetTrackInfo(content As RhinoObject, <Out> ByRef key As String) As Boolean
        Return content.Attributes.UserDictionary.TryGetString(TrackingKeyField, key)
      End Function
      Protected Overrides Sub SubTrackContent(content As RhinoObject, key As String)
        SubTrackContent(content.Attributes, key)
      End Sub
      ''' <summary>
      ''' A Nothing key removes tracking rather than storing an empty value.
      ''' </summary>
      Protected Overloads Sub SubTrackContent(attributes As ObjectAttributes, key As String)
        If key IsNot Nothing Then
          attributes.UserDictionary.[Set](TrackingKeyField, key)
        Else
          attributes.UserDictionary.Remove(TrackingKeyField)
        End If
      End Sub

    End Class
    ''' <summary>
    ''' A variant for lights. It looks up and adds objects through the lights table, rejects
    ''' non-light geometry, and never changes an existing light into another type.
    ''' </summary>
    Friend NotInheritable Class ModelLightEnabler
      Inherits ModelContentEnabler

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.Lights
        End Get
      End Property

      Protected Overrides Function SubPushContent(modelContent As ModelObject, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        externalId = Nothing
        Const FailedPush As Boolean = False
        Const SuccessfulPush As Boolean = True
        Dim canFind As Boolean = context.Permisions.HasFlag(PushContentPermissions.Find)
        Dim canAdd As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim objectId = If(modelContent.RuntimeId(context.Target), context.Attributes.ObjectId)
        Dim existing As RhinoObject = Nothing
        If canFind Then
          ' A negative index means no light was found for the id.
          Dim index = context.Target.Lights.Find(objectId, True)
          existing = If(index < 0, Nothing, context.Target.Lights(index))
          If existing IsNot Nothing Then
            If IsContentTracked(existing, context.TrackingId) Then
              SubTrackContent(context.Attributes, context.TrackingId)
              context.Attributes.MaterialIndex = existing.Attributes.MaterialIndex
            Else
              context = context.Content(context.Target, existing.Attributes.Duplicate())
            End If
          End If
        End If

        If canAdd OrElse canModify Then
          Dim geometry As GeometryBase = Nothing
          If Not modelContent.GetGeometryContent(context, geometry) Then Return FailedPush
          ' Anything other than a Light fails here, before any document change.
          If Not TypeOf geometry Is Light Then Return FailedPush
          Using geometry
            If existing Is Nothing Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return FailedPush
              If Not geometry.IsValid Then Return FailedPush

              ' All objects are tracked via user dictionaries.
              SubTrackContent(context.Attributes, context.TrackingId)

              If DirectCast(geometry, Light).IsSunLight Then
                ' The sun light must be handled explicitly by clients.
              Else
                Dim light As Light = DirectCast(geometry, Light)
                ' The light is given the target id before it is added, so the new light keeps that
                ' id.
                light.Id = objectId
                Dim index = context.Target.Lights.Add(light, context.Attributes)
                If index < 0 Then Return FailedPush
                objectId = context.Target.Lights(index).Id
              End If
            Else
              If canModify Then
                If Not geometry.IsValid Then
                  ' An invalid geometry input replaces (and thus deletes) existing geometry.
                  context.Target.Lights.Delete(existing.Index, True)
                  Return FailedPush
                End If
                If existing.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                  If context.Attributes.Space <> ActiveSpace.ModelSpace Then Return FailedPush
                  ' Page views have already been created.
                  If context.Attributes.ViewportId <> Guid.Empty Then Return FailedPush
                  ' Currently No way to just change mode to reference.
                  context.Attributes.Mode = ObjectMode.InstanceDefinitionObject
                ElseIf context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then

                  ' Don't try to modify a reference object with another reference.
                  Return FailedPush
                End If
                If existing.Geometry.[GetType]() Is geometry.[GetType]() Then
                  Dim geometryEqual As Boolean = GeometryEquals(existing.Geometry, geometry)

                  If Not geometryEqual AndAlso context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                    Return FailedPush
                  End If
                  If Not ObjectAttributesEquals(context.Target, existing.Attributes, context.Attributes) Then
                    If Not context.Target.Objects.ModifyAttributes(objectId, context.Attributes, True) Then Return FailedPush
                  End If
                  ' Short-circuits: equal geometry needs nothing, the sun is skipped, and only
                  ' otherwise is Lights.Modify attempted.
                  If geometryEqual OrElse DirectCast(geometry, Light).IsSunLight OrElse context.Target.Lights.Modify(objectId, DirectCast(geometry, Light)) Then

                    'Nop
                  Else
                    Return FailedPush
                  End If
                Else
                  ' We cannot replace geometry that has a different type.
                  Return FailedPush
                End If
              End If
            End If
          End Using
        End If

        If objectId = Nothing Then Return FailedPush


        externalId = objectId.ToString()
        Return SuccessfulPush
      End Function

    End Class

  End Class
End Namespace
