' A Grasshopper goo that wraps a Rhino model object: geometry plus layer, visibility, display,
' drafting, render, URL and frame settings, all held in one nested Attributes instance. It can be
' built from a Rhino object, an ObjRef, a Guid or an attribute set. Bounding boxes, previews,
' transforms and render calls are forwarded to the wrapped geometry goo. Baking and pushing go
' through the shared ModelContentEnabler: its SubPushContent asks GetGeometryContent for the
' geometry, and that call fills ObjectAttributes through GetAttributesContent before the object is
' added, modified or replaced in the target document. Attributes.From works the other way, reading
' a document object's attributes into these wrappers.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports System
Imports System.Collections
Imports System.Linq
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Model

  ''' Represents a model object.
  <TypeName("Model Object")> <TypeDescription("Rhino model object")>
  Public NotInheritable Class GH_ModelObject
    Inherits GH_ModelComponentContent
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_BakeAwareData
    Implements IGH_PushAwareContentGeometry
    Implements IGH_PreviewData
    Implements IGH_RenderAwareData

    #Region "Fields"

    ''' The default attributes of this content.
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' One enabler instance is shared by every GH_ModelObject and is handed out through
    ''' ContentEnabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As New GH_ModelObject.ModelContentEnabler

    #End Region

    #Region "Methods"

    ''' Returns a string containing the fields in a human-readable format.
    Public Overrides Function ToDetails() As String
      ' Create a list of details, each detail is a single-line string.
      Dim details As New List(Of String)

      ' Each settings group adds one entry only when it is set, so an object with no settings
      ' produces an empty string.
      If Me.Layer IsNot Nothing Then
        details.Add(String.Format("Layer = {0}", Me.Layer.FullName))
      End If
      If Me.Visibility IsNot Nothing Then
        ' The sub-settings build their own multi-line text from their attribute objects. That text
        ' becomes one list entry, so only its first line gets the two-space indent added below.
        details.Add(String.Join(Environment.NewLine, Me.Visibility.ToAttributes().ToDetails()))
      End If
      If Me.Display IsNot Nothing Then
        details.Add(String.Join(Environment.NewLine, Me.Display.ToAttributes().ToDetails()))
      End If
      If Me.Drafting IsNot Nothing Then
        details.Add(String.Join(Environment.NewLine, Me.Drafting.ToAttributes().ToDetails()))
      End If
      If Me.Render IsNot Nothing Then
        details.Add(String.Join(Environment.NewLine, Me.Render.ToAttributes().ToDetails()))
      End If
      If Me.Url IsNot Nothing Then
        details.Add(String.Format("URL = {0}", Me.Url))
      End If

      ' Return the details joined as lines with two-space indentation.
      Return String.Join(Environment.NewLine, details _
        .Where(Function (x) Not String.IsNullOrWhiteSpace(x)) _
        .Select(Function (x) "  " & x))
    End Function

    ''' Gets the type name of this model object.
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' Example: wrapping a goo whose TypeName is "Curve" gives "Model Curve". Without geometry,
        ' the base name is used.
        If Geometry Is Nothing Then Return MyBase.TypeName
        Return String.Format("Model {0}", Geometry.TypeName)
      End Get
    End Property

    ''' Gets whether this model object holds valid geometry.
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Validity depends only on the wrapped geometry. Layer, display and other settings do not
        ' affect it.
        Return Attribs.Geometry IsNot Nothing AndAlso Attribs.Geometry.IsValid
      End Get
    End Property

    ''' Gets the reason why this model object is not valid.
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' A reason reported by the base takes priority. Only when the base has none is the
        ' geometry checked, first for absence and then for its own reason.
        Dim whyNot As String = MyBase.IsValidWhyNot
        If Not String.IsNullOrEmpty(whyNot) Then Return whyNot

        Dim goo As IGH_GeometricGoo = Me.Geometry
        If goo Is Nothing Then Return TypeName & " has no geometry."
        Return goo.IsValidWhyNot
      End Get
    End Property

    #End Region

    #Region "Properties"

    ''' <summary>
    ''' Returns a clone of the stored attributes rather than the stored instance.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(MyBase.Attribs.Clone(), Attributes)
    End Function
    ''' <summary>
    ''' Shadows the base property with the narrower nested Attributes type. The cast relies on the
    ''' stored value being that type, which every constructor and setter in this class supplies.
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
    ''' Shared attribute set used by the parameterless and Guid constructors and by the ObjRef
    ''' constructor.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' Gets the geometry of the model object.
    <HiddenProperty>
    Public ReadOnly Property Geometry As IGH_GeometricGoo
      Get
        ' This property and the ones below read straight from the current attributes, so they
        ' reflect whatever a constructor, CastFrom, Transform or Morph last stored.
        Return Attribs.Geometry
      End Get
    End Property
    ''' Gets the layer of the model object.
    Public ReadOnly Property Layer As GH_ModelLayer
      Get
        Return Attribs.Layer
      End Get
    End Property
    ''' Gets the visibility state of the model object.
    Public ReadOnly Property Visibility As GH_ObjectVisibility
      Get
        Return Attribs.Visibility
      End Get
    End Property
    ''' Gets the display settings of the model object.
    Public ReadOnly Property Display As GH_ObjectDisplay
      Get
        Return Attribs.Display
      End Get
    End Property
    ''' Gets the drafting settings of the model object.
    Public ReadOnly Property Drafting As GH_ObjectDrafting
      Get
        Return Attribs.Drafting
      End Get
    End Property
    ''' Gets the render settings of the model object.
    Public ReadOnly Property Render As GH_ObjectRender
      Get
        Return Attribs.Render
      End Get
    End Property
    ''' Gets the URL associated with the model object.
    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property
    ''' Gets the frame for the model object.
    <HiddenProperty>
    Public ReadOnly Property Frame As System.Nullable(Of Plane)
      Get
        Return Attribs.Frame
      End Get
    End Property

    #End Region

    #Region "Constructors"

    ''' <summary>
    ''' Creates an object carrying only the shared default attributes.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' The Guid is passed to the base with the default attributes; no geometry is loaded here.
    ''' </summary>
    Public Sub New(ByVal guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub
    ''' <summary>
    ''' All settings are read at once through Attributes.From. A Nothing object, or one without a
    ''' document, passes Nothing attributes to the base.
    ''' </summary>
    Public Sub New(ByVal geometry As RhinoObject)
      MyBase.New(Attributes.From(geometry))
    End Sub
    ''' <summary>
    ''' Only the object id is kept as the reference. For an object living in a headless document, a
    ''' private ObjRef is also cached so that GetObjRef can return a reference bound to that object;
    ''' for other objects GetObjRef builds a document-less ObjRef from the id.
    ''' </summary>
    Public Sub New(ByVal objectReference As ObjRef)
      MyBase.New(_DefaultAttribs, objectReference.ObjectId)

      Dim modelObject As RhinoObject = objectReference.Object()
      If modelObject IsNot Nothing AndAlso modelObject.Document.IsHeadless Then
        m_objref = New ObjRef(modelObject)
      End If
    End Sub
    ''' Converts the attributes of a model object into a model object.
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelObject
      ' A Nothing attribute set converts to Nothing, not to an empty model object.
      If attributes Is Nothing Then
        Return Nothing
      End If

      Return New GH_ModelObject(attributes)
    End Operator
    ''' Converts a rhino object into a model object.
    Public Shared Widening Operator CType(modelObject As RhinoObject) As GH_ModelObject
      ' Goes through Attributes.From and the conversion above, so a Nothing object or an object
      ' without a document converts to Nothing.
      Return Attributes.From(modelObject)
    End Operator

    #End Region

    #Region "IGH_Goo Implementation"

    ''' Casts this goo instance from the source into this instance.
    Protected Overrides Function CastFrom(source As Object) As Boolean
      ' Caches and referenced data are cleared before the new content is taken in.
      ClearCaches()
      ' Geometric goo is handled here; any other source falls through to the base cast.
      If GetType(IGH_GeometricGoo).IsAssignableFrom(source.GetType())
        Dim other = CType(source, IGH_GeometricGoo)
        ' Referenced geometry is not copied. Its id is stored and the content is fetched through
        ' PullContent from the active Rhino document.
        If other.IsReferencedGeometry Then
          Me.ReferenceID = other.ReferenceID
          Return Me.PullContent(Instances.ActiveRhinoDoc)
        Else
          ' Non-referenced geometry replaces the whole attribute set, so layer, display and the
          ' other settings start empty. The Geometry setter below normalizes the goo.
          Attribs = New Attributes() With {.Geometry = other}
          Return True
        End If
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

    #End Region

    #Region "IGH_GeometricGoo Implementation"

    #Disable Warning BC42302, BC42305
    ''' <summary>
    ''' Setting a different id disposes a cached ObjRef that points at another object, so that
    ''' GetObjRef falls back to building a reference from the new id.
    ''' </summary>
    Protected Overrides Property ReferenceID As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set(ByVal value As Guid)
        MyBase.ReferenceID = value
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> ReferenceID Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property
    #Enable Warning BC42302, BC42305
    ''' <summary>
    ''' Determines if the geometry is just a reference to external geometry.
    ''' </summary>
    Protected ReadOnly Property IsReferencedGeometry() As Boolean
      Get
        ' Guid.Empty marks geometry held locally. Transform and Morph reset the id to Empty to
        ' detach the object from the document.
        Return ReferenceID <> Guid.Empty
      End Get
    End Property
    ''' <summary>
    ''' Determins if any geometry is loaded inside this goo object.
    ''' </summary>
    Protected ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return Geometry IsNot Nothing
      End Get
    End Property

    ''' <Summary>
    ''' Gets a direct ObjRef pointer for this goo.
    ''' </Summary>
    Protected Function GetObjRef() As ObjRef
      ' Returns a new ObjRef built from the cached one, so the caller's reference is a separate
      ' instance from the cached field.
      If m_objref IsNot Nothing Then Return New ObjRef(m_objref)
      If ReferenceID <> Guid.Empty Then
        ' Without a cached reference, a reference is built from the id alone with no document.
        ' When neither exists, Nothing is returned.
        Return New ObjRef(Nothing, ReferenceID)
      End If
      Return Nothing
    End Function
    Private Function IGH_GeometricGooWithObjRefGetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Return Me.GetObjRef()
    End Function

    ''' The boundingbox of the entire geometry stored in this object.
    ''' This does not need to be a 'tight' boundingbox.
    Public ReadOnly Property Boundingbox As BoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        ' Returns an empty box rather than failing when no geometry is held.
        If Geometry Is Nothing Then Return BoundingBox.Empty
        Return Geometry.Boundingbox
      End Get
    End Property
    ''' The boundingbox of the entire geometry stored in this object transformed by xform.
    ''' This does not need to be a 'tight' boundingbox.
    Private Function GetBoundingbox(xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
      If Geometry Is Nothing Then Return BoundingBox.Empty
      Return Geometry.GetBoundingBox(xform)
    End Function

    ''' Duplicates the object together with its geometry.
    Private Function IGH_GeometricGooDuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      ' The goo-level Duplicate is followed by an explicit DuplicateGeometry on the copy's
      ' geometry. The returned object therefore holds the geometry produced by that second call,
      ' stored through the Attributes.Geometry setter.
      Dim dup = DirectCast(DirectCast(Me, IGH_Goo).Duplicate(), GH_ModelObject)
      dup.Attribs.Geometry = dup.Attribs.Geometry.DuplicateGeometry()
      Return dup
    End Function

    ''' Transforms the geometry without duplicating.
    Private Function IGH_GeometricGooTransform(xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      ' An invalid object, including one with no geometry, returns Nothing instead of being
      ' transformed in place.
      If Not Me.IsValid Then
        Return Nothing
      Else
        ' The transformed goo passes through the Attributes.Geometry setter. The reference id is
        ' then cleared because the geometry no longer matches the document object.
        Me.Attribs.Geometry = Geometry.Transform(xform)
        Me.ReferenceID = Guid.Empty
        ClearCaches()
        Return Me
      End If
    End Function

    ''' Morphs the geometry without duplicating.
    Private Function IGH_GeometricGooMorph(xmorph As SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      If Not Me.IsValid Then
        Return Nothing
      Else
        ' Same sequence as Transform: store the morphed goo, detach from the document id, then
        ' clear caches.
        Me.Attribs.Geometry = Geometry.Morph(xmorph)
        Me.ReferenceID = Guid.Empty
        ClearCaches()
        Return Me
      End If
    End Function

    ''' <Summary>
    ''' Ensures that any geometry is retrieved as a real geometry-holding class
    ''' rather than just as a reference (a Guid).
    ''' </Summary>
    ''' <returns>True if the geometry could be loaded, False if it failed.</returns>
    Private Function IGH_GeometricGooLoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' Loads from the active document; the overload below takes an explicit document instead.
      Return Me.PullContent(Instances.ActiveRhinoDoc)
    End Function

    ''' Replaces referenced geometry with loaded geometry.
    Private Function IGH_GeometricGooLoadGeometryWithDoc(doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      Return Me.PullContent(doc)
    End Function

    ''' Ensures that no document references are used in this geometry.
    ''' If it was using a document reference, it will be downgrated to regular
    ''' geometry. Any unserialized caches are wiped clean.
    Protected Sub ClearCaches()
      ' The geometry's own caches are cleared first, then the base's referenced data is unloaded.
      If Geometry IsNot Nothing Then
        Geometry.ClearCaches()
      End If
      UnloadReferencedData()
    End Sub
    Private Sub IGH_GeometricGooClearCaches() Implements IGH_GeometricGoo.ClearCaches
      ClearCaches()
    End Sub

    #End Region

    #Region "IGH_PreviewData Implementation"

    ''' <summary>
    ''' Gets the clipping box for this object.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Only geometry that itself implements IGH_PreviewData contributes here. Any other
        ' geometry gives an empty clipping box, and the two draw methods below draw nothing for
        ' it.
        Dim previewData = TryCast(Geometry, IGH_PreviewData)
        Return If (previewData IsNot Nothing, previewData.ClippingBox, BoundingBox.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Executes a custom wire preview pipeline.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      Dim previewData = TryCast(Geometry, IGH_PreviewData)
      If previewData IsNot Nothing Then
        previewData.DrawViewportWires(args)
      End If
    End Sub

    ''' <summary>
    ''' Executes a custom mesh preview pipeline.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      Dim previewData = TryCast(Geometry, IGH_PreviewData)
      If previewData IsNot Nothing Then
        previewData.DrawViewportMeshes(args)
      End If
    End Sub

    #End Region

    #Region "IGH_RenderAwareData Implementation"

    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' Render geometry is appended only when the wrapped geometry is render-aware; otherwise the
      ' call does nothing.
      If TypeOf Geometry Is IGH_RenderAwareData Then
        DirectCast(Geometry, IGH_RenderAwareData).AppendRenderGeometry(args, material)
      End If
    End Sub

    #End Region

    #Region "IGH_BakeAwareData Implementation"

    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Baking fails without geometry. Invalid geometry bakes only if the user confirms; the
      ' prompt receives the lowercased type name, for example "model curve".
      If Geometry Is Nothing Then Return False
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      ' The bake context targets the given document and starts from the caller's attributes.
      Dim context = PushContentContext.Bake.Content(doc, att)

      ' Push-aware geometry goes through PushContent, which runs the enabler's SubPushContent and
      ' returns the object id as a string. If parsing fails, Guid.TryParse leaves obj_guid at
      ' Guid.Empty and the final check returns False.
      If TypeOf Geometry Is IGH_PushAwareContentGeometry Then
        Dim modelObjectId As String = Nothing
        If Not Me.PushContent(context, modelObjectId) Then Return False

        Guid.TryParse(modelObjectId, obj_guid)
      Else
        ' Other geometry has the attributes filled into the context first, then bakes itself with
        ' those attributes into the context's target document.
        Dim bakeable = TryCast(Geometry, IGH_BakeAwareData)
        If bakeable Is Nothing Then Return False
        If Not Me.GetAttributesContent(context) Then Return False
        If Not bakeable.BakeGeometry(context.Target, context.Attributes, obj_guid) Then Return False
      End If

      ' Success requires a non-empty object id from either path.
      Return obj_guid <> Guid.Empty
    End Function

    #End Region

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Writes this object's settings into context.Attributes in place. Only groups and values that
    ''' are set override the existing values, which may be a found document object's attributes.
    ''' Returns False only when the layer, or an object-sourced linetype, cannot be pushed.
    ''' </summary>
    Private Function GetAttributesContent(context As PushContentContext) As Boolean
      Dim target As RhinoDoc = context.Target
      Dim attributes As ObjectAttributes = context.Attributes
      ' Uses the name that context.Batch returns for FullName; when it returns Nothing, the
      ' existing name is kept.
      Dim modelObjectName = context.Batch(Me.FullName)

      ' Applies the model object's own id so that an added object keeps it.
      If Me.Id.HasValue Then
        attributes.ObjectId = Me.Id.Value
      End If

      If modelObjectName IsNot Nothing Then
        attributes.Name = modelObjectName
      End If
      If Me.Url IsNot Nothing Then
        attributes.Url = Me.Url
      End If

      ' When PushReference returns Nothing, the null-conditional yields Nothing and If turns it
      ' into Int32.MinValue, which aborts the push.
      attributes.LayerIndex = If(GH_ModelLayer.PushReference(context, Me.Layer)?.Index, Int32.MinValue)
      If attributes.LayerIndex = Int32.MinValue Then Return False

      If Me.Display IsNot Nothing Then
        If Me.Display.Mode IsNot Nothing Then
          ' Only an object-sourced mode sets an override. Any other source removes the existing
          ' display mode override.
          If Me.Display.Mode.Source = ObjectDisplayModeSource.ObjectDisplayModeSourceObject Then
            Dim displayMode = GH_ModelDisplayMode.PushReference(context, Me.Display.Mode.Value)
            ' A mode that cannot be pushed leaves any existing override in place.
            If displayMode IsNot Nothing Then
              attributes.SetDisplayModeOverride(displayMode)
            End If
          Else
            attributes.RemoveDisplayModeOverride()
          End If
        End If

        If Me.Display.Color IsNot Nothing Then
          attributes.ColorSource = Me.Display.Color.Source
          attributes.ObjectColor = Me.Display.Color.Value
        End If

        If Me.Display.IsocurveDensity.HasValue Then
          attributes.WireDensity = Me.Display.IsocurveDensity.Value
        End If
      End If

      If Me.Drafting IsNot Nothing Then
        If Me.Drafting.Color IsNot Nothing Then
          attributes.PlotColorSource = Me.Drafting.Color.Source
          attributes.PlotColor = Me.Drafting.Color.Value
        End If

        If Me.Drafting.Linetype IsNot Nothing Then
          attributes.LinetypeSource = Me.Drafting.Linetype.Source
          ' The linetype index is pushed only when the linetype comes from the object. For other
          ' sources only the source is written and the index is left untouched.
          If attributes.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject Then
            attributes.LinetypeIndex = If(GH_ModelLinetype.PushReference(context, Me.Drafting.Linetype.Value)?.Index, Int32.MinValue)
            If attributes.LinetypeIndex = Int32.MinValue Then Return False
          End If
        End If

        If Me.Drafting.LineScale.HasValue Then
          attributes.LinetypePatternScale = Me.Drafting.LineScale.Value
        End If

        If Me.Drafting.LineWeight IsNot Nothing Then
          attributes.PlotWeightSource = Me.Drafting.LineWeight.Source
          attributes.PlotWeight = Me.Drafting.LineWeight.Value
        End If

        If Me.Drafting.Order.HasValue Then
          attributes.DisplayOrder = Me.Drafting.Order.Value
        End If
      End If

      If Me.Render IsNot Nothing Then
        If Me.Render.CastsShadows.HasValue Then
          attributes.CastsShadows = Me.Render.CastsShadows.Value
        End If

        If Me.Render.ReceivesShadows.HasValue Then
          attributes.ReceivesShadows = Me.Render.ReceivesShadows.Value
        End If

        If Me.Render.MeshingParameters IsNot Nothing Then
          attributes.CustomMeshingParameters = Me.Render.MeshingParameters.Value
        End If

        If Me.Render.Material IsNot Nothing Then
          attributes.MaterialSource = Me.Render.Material.Source
          ' For an object-sourced material, a Nothing value clears the index to -1. Otherwise the
          ' existing material slot is reused or a new one is added, the material is written into
          ' it, and the change is committed with Modify only when PushReference returns True.
          If attributes.MaterialSource = ObjectMaterialSource.MaterialFromObject Then
            If Me.Render.Material.Value Is Nothing Then
              attributes.MaterialIndex = -1
            Else
              ' A negative index means no material slot yet. Materials.Add returns the new slot's
              ' index; for example, a document with 3 materials gets index 3.
              If attributes.MaterialIndex < 0 Then
                attributes.MaterialIndex = context.Target.Materials.Add()
              End If
              Dim material = context.Target.Materials(attributes.MaterialIndex)
              If Me.Render.Material.Value.PushReference(context, material) Then
                context.Target.Materials.Modify(material, attributes.MaterialIndex, True)
              End If
            End If
          End If
        End If
      End If

      If Me.Visibility IsNot Nothing Then
        ' When both flags are known, Hidden wins over Locked: Hidden True with Locked True gives
        ' ObjectMode.Hidden. When only one flag is known, it alone decides between its mode and
        ' Normal.
        If Me.Visibility.Hidden.HasValue And Me.Visibility.Locked.HasValue Then
          If Me.Visibility.Hidden And Me.Visibility.Locked Then
            attributes.Mode = ObjectMode.Hidden
          End If
          If Me.Visibility.Hidden And Not Me.Visibility.Locked Then
            attributes.Mode = ObjectMode.Hidden
          End If
          If Not Me.Visibility.Hidden And Me.Visibility.Locked Then
            attributes.Mode = ObjectMode.Locked
          End If
          If Not Me.Visibility.Hidden And Not Me.Visibility.Locked Then
            attributes.Mode = ObjectMode.Normal
          End If
        ElseIf Me.Visibility.Hidden.HasValue Then
          attributes.Mode = If(Me.Visibility.Hidden.Value, ObjectMode.Hidden, ObjectMode.Normal)
        ElseIf Me.Visibility.Locked.HasValue Then
          attributes.Mode = If(Me.Visibility.Locked.Value, ObjectMode.Locked, ObjectMode.Normal)
        End If

        ' No viewport means model space. Otherwise a page view whose main viewport name matches is
        ' looked up; if none matches, ViewportId and Space keep their previous values.
        If Me.Visibility.Viewport Is Nothing Then
          attributes.ViewportId = Guid.Empty
          attributes.Space = ActiveSpace.ModelSpace
        Else
          Dim viewport As Rhino.Display.RhinoPageView = target.Views.GetPageViews().FirstOrDefault(Function (x) x.MainViewport.Name = Me.Visibility.Viewport.ViewportName)
          If viewport IsNot Nothing Then
            attributes.ViewportId = viewport.MainViewport.Id
            attributes.Space = ActiveSpace.PageSpace
          End If
        End If
      End If

      ' User text replaces all existing user strings rather than merging with them. Nothing leaves
      ' the existing strings untouched.
      If Me.UserText IsNot Nothing Then
        attributes.DeleteAllUserStrings()
        For Each pair In Me.UserText
          attributes.SetUserString(pair.Key, pair.Value)
        Next
      End If

      Return True
    End Function
    ''' <summary>
    ''' Push-aware geometry supplies its own geometry, but only after the attributes are filled,
    ''' because AndAlso stops at a failed attribute push. Other geometry is converted below, and the
    ''' attributes are filled only when a GeometryBase was obtained.
    ''' </summary>
    Private Function GetGeometryContent(context As PushContentContext, <Out> ByRef geometryContent As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      Dim revealContent = TryCast(Geometry, IGH_PushAwareContentGeometry)
      If revealContent IsNot Nothing Then
        Return Me.GetAttributesContent(context) AndAlso revealContent.GetGeometryContent(context, geometryContent)
      End If

      ' The ToGeometryBase result is duplicated before it is pushed. The ScriptVariable fallback
      ' is used only when that conversion gives Nothing, and it is not duplicated here.
      geometryContent = If(GH_Convert.ToGeometryBase(Geometry)?.Duplicate(), TryCast(Geometry?.ScriptVariable(), GeometryBase))
      If geometryContent IsNot Nothing Then
        Return Me.GetAttributesContent(context)
      End If

      Return False
    End Function

    ''' Represents an attributes collection for a model object.
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Holds the normalized goo; it is written only through the Geometry property.
      ''' </summary>
      Private m_geometry As IGH_GeometricGoo
      Private _Frame As System.Nullable(Of Plane)
      Private _Url As String
      Private _Layer As GH_ModelLayer
      Private _Visibility As GH_ObjectVisibility
      Private _Display As GH_ObjectDisplay
      Private _Drafting As GH_ObjectDrafting
      Private _Render As GH_ObjectRender

      ''' Initializes a new instance of the <see cref="Attributes"/> class.
      Public Sub New()
      End Sub

      ''' The geometry of the model object.
      Public Property Geometry As IGH_GeometricGoo
        Get
          Return m_geometry
        End Get
        Set(ByVal value As IGH_GeometricGoo)
          ' Goo that carries an ObjRef is stored as given. The exception is a GH_ModelObject,
          ' whose inner geometry is taken so that model objects never nest.
          If TypeOf value Is IGH_GeometricGooWithObjRef Then
            Dim temp = TryCast(value, GH_ModelObject)
            If temp IsNot Nothing Then
              m_geometry = temp.Geometry
            Else
              m_geometry = value
            End If
          ElseIf value IsNot Nothing
            ' Any other goo is cast to GeometryBase, with the script variable as a fallback, and
            ' re-wrapped by ToGeometricGoo. Its reference id is cleared so that the stored goo is
            ' detached from any document object. Unconvertible goo throws InvalidCastException
            ' using the original type name.
            Dim typeName As String = value.TypeName
            Dim geom As GeometryBase = Nothing
            If Not value.CastTo(geom) Then geom = GH_Convert.ToGeometryBase(value.ScriptVariable())
            value = GH_Convert.ToGeometricGoo(geom)
            If value Is Nothing Then
              Throw New InvalidCastException($"{typeName} is not a valid model geometry.")
            Else
              m_geometry = value
              m_geometry.ReferenceID = Guid.Empty
            End If
          Else
            ' Assigning Nothing clears the geometry.
            m_geometry = Nothing
          End If
        End Set
      End Property
      ''' The frame for the model object.
      Public Property Frame As System.Nullable(Of Plane)
        Get
          Return Me._Frame
        End Get
        Set(ByVal value As Plane?)
          Me._Frame = value
        End Set
      End Property
      ''' The URL associated with the model object.
      Public Property Url As String
        Get
          Return Me._Url
        End Get
        Set(ByVal value As String)
          Me._Url = value
        End Set
      End Property
      ''' The layer of the model object.
      Public Property Layer As GH_ModelLayer
        Get
          Return Me._Layer
        End Get
        Set(ByVal value As GH_ModelLayer)
          Me._Layer = value
        End Set
      End Property
      ''' The visibility settings of the model object.
      Public Property Visibility As GH_ObjectVisibility
        Get
          Return Me._Visibility
        End Get
        Set(ByVal value As GH_ObjectVisibility)
          Me._Visibility = value
        End Set
      End Property
      ''' The object's display settings.
      Public Property Display As GH_ObjectDisplay
        Get
          Return Me._Display
        End Get
        Set(ByVal value As GH_ObjectDisplay)
          Me._Display = value
        End Set
      End Property
      ''' The object's drafting settings.
      Public Property Drafting As GH_ObjectDrafting
        Get
          Return Me._Drafting
        End Get
        Set(value As GH_ObjectDrafting)
          Me._Drafting = value
        End Set
      End Property
      ''' The object's render settings.
      Public Property Render As GH_ObjectRender
        Get
          Return Me._Render
        End Get
        Set(value As GH_ObjectRender)
          Me._Render = value
        End Set
      End Property
      ''' <summary>
      ''' Geometry is left out of both the hash and equality, so two attribute sets that differ only
      ''' in geometry compare equal. The structural comparer also accepts Nothing members.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
          comparer.GetHashCode(Me.Frame) Xor
          comparer.GetHashCode(Me.Url) Xor
          comparer.GetHashCode(Me.Layer) Xor
          comparer.GetHashCode(Me.Visibility) Xor
          comparer.GetHashCode(Me.Display) Xor
          comparer.GetHashCode(Me.Drafting) Xor
          comparer.GetHashCode(Me.Render)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' Anything that is not an Attributes instance becomes Nothing and therefore compares
        ' unequal.
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        If Object.ReferenceEquals(Me, other) Then
          Return True
        ElseIf other Is Nothing
          Return False
        Else
          Dim comparer = StructuralComparisons.StructuralEqualityComparer
          Return MyBase.Equals(other) AndAlso
            comparer.Equals(Me.Frame, other.Frame) AndAlso
            comparer.Equals(Me.Url, other.Url) AndAlso
            comparer.Equals(Me.Layer, other.Layer) AndAlso
            comparer.Equals(Me.Visibility, other.Visibility) AndAlso
            comparer.Equals(Me.Display, other.Display) AndAlso
            comparer.Equals(Me.Drafting, other.Drafting) AndAlso
            comparer.Equals(Me.Render, other.Render)
        End If
      End Function
      ''' <summary>
      ''' Wraps this exact attribute instance in a new model object.
      ''' </summary>
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelObject(Me)
      End Function
      ''' <summary>
      ''' Takes a snapshot of every setting of a document object. Returns Nothing when the object or
      ''' its document is missing.
      ''' </summary>
      Public Shared Shadows Function From(ByVal rhinoObject As RhinoObject) As Attributes
        If rhinoObject Is Nothing Then
          Return Nothing
        End If

        Dim rhinoDoc = rhinoObject.Document
        If rhinoDoc Is Nothing Then
          Return Nothing
        End If

        Dim rhinoAttributes = rhinoObject.Attributes
        Dim userStrings = rhinoAttributes.GetUserStrings()

        Dim attributes As New Attributes With {.FullName = rhinoAttributes.Name}
        ' User text is keyed and sorted by user-string key, and each value is looked up in the
        ' collection by its key.
        attributes.UserText = userStrings.Cast(Of String)().ToSortedList(Function(k) k, Function(k) userStrings(k))
        attributes.Url = rhinoAttributes.Url
        ' Geometry is loaded through an ObjRef to the object and then passes through the Geometry
        ' setter.
        attributes.Geometry = GH_Convert.ObjRefToGeometry(New ObjRef(rhinoObject))
        attributes.Frame = rhinoAttributes.ObjectFrame()
        attributes.Layer = rhinoDoc.Layers(rhinoAttributes.LayerIndex)
        attributes.Visibility = New GH_ObjectVisibility.Attributes With
          {
            .Hidden = (rhinoAttributes.Mode = ObjectMode.Hidden),
            .Locked = (rhinoAttributes.Mode = ObjectMode.Locked),
            .Viewport = If(rhinoAttributes.Space = ActiveSpace.PageSpace, New GH_PageLayout(rhinoAttributes.ViewportId), Nothing)
          }
        attributes.Display = New GH_ObjectDisplay.Attributes With
          {
            .Mode = Rhino.Display.DisplayModeDescription.GetDisplayMode(rhinoAttributes.GetDisplayModeOverride(Guid.Empty)),
            .Color = New GH_ObjectDisplayColor.Attributes With {.Source = rhinoAttributes.ColorSource, .Value = rhinoAttributes.ObjectColor},
            .IsocurveDensity = rhinoAttributes.WireDensity
          }
        attributes.Drafting = New GH_ObjectDrafting.Attributes With
          {
            .Color = New GH_ObjectDraftingColor.Attributes With {.Source = rhinoAttributes.PlotColorSource, .Value = rhinoAttributes.PlotColor},
            .Linetype = New GH_ObjectDraftingLinetype.Attributes With {.Source = rhinoAttributes.LinetypeSource, .Value = GH_ModelLinetype.FromIndex(rhinoDoc, rhinoAttributes.LinetypeIndex)},
            .LineScale = rhinoAttributes.LinetypePatternScale,
            .LineWeight = New GH_ObjectDraftingLineWeight.Attributes With {.Source = rhinoAttributes.PlotWeightSource, .Value = rhinoAttributes.PlotWeight},
            .Order = rhinoAttributes.DisplayOrder
          }
        attributes.Render = New GH_ObjectRender.Attributes With
          {
            .CastsShadows = rhinoAttributes.CastsShadows,
            .ReceivesShadows = rhinoAttributes.ReceivesShadows,
            .MeshingParameters = rhinoAttributes.CustomMeshingParameters,
            .Material = New GH_ObjectRenderMaterial.Attributes With
            {
              .Source = rhinoAttributes.MaterialSource,
              .Value = CType(If(rhinoAttributes.MaterialIndex < 0, Nothing, rhinoDoc.Materials(rhinoAttributes.MaterialIndex)), GH_ModelRenderMaterial)
            }
          }

        ' The setter keeps ObjRef-carrying goo as given, so the reference id is cleared here as
        ' well to detach the snapshot from the document.
        With attributes
          If .Geometry IsNot Nothing Then
            .Geometry.ReferenceID = Guid.Empty
          End If
        End With

        Return attributes
      End Function
      #Region "Serialization"
      #Disable Warning BC42105, BC42106
      ''' <summary>
      ''' Writes base data first, then each field under a fixed key that ReadData reads back.
      ''' Returns False only when the base write fails.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        Write(writer, "Geometry", Me.Geometry)
        Write(writer, "Frame", Me.Frame)
        Write(writer, "Layer", Me.Layer)
        Write(writer, "Visibility", Me.Visibility)
        Write(writer, "Display", Me.Display)
        Write(writer, "Drafting", Me.Drafting)
        Write(writer, "Render", Me.Render)
        Write(writer, "Url", Me.Url)
        Return True
      End Function
      #Enable Warning BC42105, BC42106
      ''' <summary>
      ''' Reads the same keys that WriteData writes and fails only when the base read fails.
      ''' </summary>
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        Read(reader, "Geometry", Me.Geometry)
        Read(reader, "Frame", Me.Frame)
        Read(reader, "Layer", Me.Layer)
        Read(reader, "Visibility", Me.Visibility)
        Read(reader, "Display", Me.Display)
        Read(reader, "Drafting", Me.Drafting)
        Read(reader, "Render", Me.Render)
        Read(reader, "Url", Me.Url)
        Return True
      End Function
      #End Region
    End Class
    ''' <summary>
    ''' Pushes model objects into a Rhino document. It finds, adds, modifies, or deletes and re-adds
    ''' objects according to the context's permissions, and marks the content it adds with a
    ''' tracking key in the object's user dictionary.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelObject)

      ''' <summary>
      ''' Returns True with externalId set to the document object's id string. Returns False when
      ''' geometry cannot be produced or is invalid, when a needed permission is missing, or when a
      ''' document operation fails.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelObject, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        externalId = Nothing

        Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim document As RhinoObject = Nothing
        ' The model object's own Id is preferred; otherwise the id already in the context
        ' attributes is used.
        Dim contentId As Guid = If(modelContent.Id, context.Attributes.ObjectId)
        If context.Permisions.HasFlag(PushContentPermissions.Find)
          document = context.Target.Objects.FindId(contentId)
          ' When the object is found, the context is rebuilt with a duplicate of its attributes,
          ' so GetAttributesContent overrides only the settings this model object defines.
          If document IsNot Nothing Then context = context.Content(context.Target, document.Attributes.Duplicate())
        End If

        Dim geometry As GeometryBase = Nothing
        If Not modelContent.GetGeometryContent(context, geometry) Then
          Return False
        ElseIf Not geometry.IsValid
          If document IsNot Nothing Then context.Target.Objects.Delete(contentId, True)
          Return False
        End If

        ' A new object needs Add permission. The tracking key is stamped on the attributes before
        ' the object is added.
        If document Is Nothing
          If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
          TrackContent(context.Attributes, context.TrackingId)
          contentId = context.Target.Objects.Add(geometry, context.Attributes)
        ElseIf modify Then
          ' With the same geometry type, attributes and geometry are each written only when they
          ' differ, and any failed write fails the push.
          If document.Geometry.ObjectType = geometry.ObjectType
            If AttributesEquals(document.Attributes, context.Attributes) OrElse context.Target.Objects.ModifyAttributes(contentId, context.Attributes, True)
              If GeometryBase.GeometryEquals(document.Geometry, geometry) OrElse context.Target.Objects.Replace(contentId, geometry, True)
              Else
                Return False
              End If
            Else
              Return False
            End If
          Else
            ' A changed geometry type, for example curve to brep, is handled by deleting the
            ' object and re-adding it under the same id.
            If context.Target.Objects.Delete(document)
              context.Attributes.ObjectId = contentId
              contentId = context.Target.Objects.Add(geometry, context.Attributes)
            Else
              Return False
            End If
          End If
        End If

        ' Add returns Guid.Empty on failure. An object found without Modify permission keeps its
        ' existing id.
        If contentId = Guid.Empty Then
          Return False
        End If

        externalId = contentId.ToString()
        Return True
      End Function

      ''' <summary>
      ''' Compares field by field the attribute values that the push writes; other attribute fields
      ''' are ignored. Two Nothing meshing parameters count as equal. User strings are compared by
      ''' position, so the same pairs in a different order count as unequal.
      ''' </summary>
      Public Shared Function AttributesEquals(left As ObjectAttributes, right As ObjectAttributes) As Boolean
        If left.Name <> right.Name Then
          Return False
        End If
        If left.Url <> right.Url Then
          Return False
        End If
        If left.LayerIndex <> right.LayerIndex Then
          Return False
        End If
        If left.Mode <> right.Mode Then
          Return False
        End If
        If left.Space <> right.Space Then
          Return False
        End If
        If left.ViewportId <> right.ViewportId Then
          Return False
        End If
        If left.GetDisplayModeOverride(Guid.Empty) <> right.GetDisplayModeOverride(Guid.Empty) Then
          Return False
        End If
        If left.ColorSource <> right.ColorSource Then
          Return False
        End If
        If left.ObjectColor <> right.ObjectColor Then
          Return False
        End If
        If left.WireDensity <> right.WireDensity Then
          Return False
        End If
        If left.PlotColorSource <> right.PlotColorSource Then
          Return False
        End If
        If left.PlotColor <> right.PlotColor Then
          Return False
        End If
        If left.LinetypeSource <> right.LinetypeSource Then
          Return False
        End If
        If left.LinetypeIndex <> right.LinetypeIndex Then
          Return False
        End If
        If left.LinetypePatternScale <> right.LinetypePatternScale Then
          Return False
        End If
        If left.PlotWeightSource <> right.PlotWeightSource Then
          Return False
        End If
        If left.PlotWeight <> right.PlotWeight Then
          Return False
        End If
        If left.DisplayOrder <> right.DisplayOrder Then
          Return False
        End If
        If left.CastsShadows <> right.CastsShadows Then
          Return False
        End If
        If left.ReceivesShadows <> right.ReceivesShadows Then
          Return False
        End If
        If left.MaterialSource <> right.MaterialSource Then
          Return False
        End If
        If left.MaterialIndex <> right.MaterialIndex Then
          Return False
        End If
        If Not Object.ReferenceEquals(left.CustomMeshingParameters, right.CustomMeshingParameters)
          If left.CustomMeshingParameters Is Nothing Then
            Return False
          ElseIf right.CustomMeshingParameters Is Nothing
            Return False
          ElseIf Not left.CustomMeshingParameters.Equals(right.CustomMeshingParameters)
            Return False
          End If
        End If

        Dim leftCount = left.UserStringCount
        Dim rightCount = right.UserStringCount
        If leftCount <> rightCount Then Return False

        Dim leftStrings = left.GetUserStrings()
        Dim rightStrings = right.GetUserStrings()
        For index = 0 To leftCount - 1
          If leftStrings.GetKey(index) <> rightStrings.GetKey(index) Then Return False
          If leftStrings.Get(index) <> rightStrings.Get(index) Then Return False
        Next

        Return True
      End Function

      ''' <summary>
      ''' Content counts as tracked when the tracking key exists with any value. The overload below
      ''' also requires the stored value to equal the given key.
      ''' </summary>
      Protected Overrides Function IsContentTracked(content As ModelComponent) As Boolean
        Return CType(content, RhinoObject).Attributes.UserDictionary.ContainsKey(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Function
      Protected Overrides Function IsContentTracked(content As ModelComponent, key As String) As Boolean
        Dim value As String = Nothing
        Return CType(content, RhinoObject).Attributes.UserDictionary.TryGetString(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, value) AndAlso value = key
      End Function
      Protected Overrides Sub TrackContent(content As ModelComponent, key As String)
        TrackContent(CType(content, RhinoObject).Attributes, key)
      End Sub
      ''' <summary>
      ''' A Nothing key removes the tracking entry, which untracks the object.
      ''' </summary>
      Protected Sub TrackContent(attributes As ObjectAttributes, key As String)
        If key IsNot Nothing Then
          attributes.UserDictionary.Set(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
        Else
          attributes.UserDictionary.Remove(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
        End If
      End Sub
    End Class

  End Class

End Namespace
