' Wraps a Rhino block instance, held as an InstanceReferenceGeometry with a placement transform,
' together with the GH_ModelInstanceDefinition it places, so it can flow through Grasshopper as
' geometric goo. The transform lives in m_value, and m_idef supplies the content: bounding boxes,
' preview drawing and render output all take the definition's data and carry it through that
' placement. An instance can also point at a document object through ReferenceID, with an optional
' cached ObjRef; LoadGeometry refills m_value and m_idef from that object, and Transform or Morph
' clear the id because the result no longer matches it. Baking pushes the definition first and
' then adds new instance geometry that refers to the pushed definition's id.
Imports System.Drawing
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Render
Imports GH_IO.Serialization
Imports System.Guid
Imports Rhino.Runtime
Imports Rhino.FileIO
Imports Rhino.Runtime.TextFields

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' State is split in two: the inherited m_value carries only placement, and m_idef carries what
  ''' is placed, so most members need both to be set before they return anything but Empty or False.
  ''' </summary>
  Public Class GH_InstanceReference
    Inherits Kernel.Types.GH_GeometricGoo(Of InstanceReferenceGeometry)
    Implements Kernel.Types.IGH_GeometricGooWithObjRef
    Implements Kernel.IGH_BakeAwareData
    Implements IGH_PushAwareContentGeometry
    Implements Kernel.IGH_PreviewData
    Implements Kernel.IGH_RenderAwareData

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()
      ' Nesting counts how many DrawViewportWires calls are currently stacked across all
      ' instances, so the outermost call sees 1; WorldXY is the plane drawn in block space for
      ' plane definitions.
      Nesting = 0
      WorldXY = Plane.WorldXY
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    ''' <param name="xform"></param>
    Public Sub New(xform As Transform)
      ' Only a transform is known and the definition id is empty, so m_idef stays Nothing and the
      ' bounding box members return Empty until a definition is assigned.
      MyBase.New(New InstanceReferenceGeometry(Guid.Empty, xform))
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    ''' <param name="ref_guid">The reference object GUID.</param>
    Public Sub New(ref_guid As Guid)
      ' Only the id is set; m_value and m_idef stay Nothing, so IsValid is False until
      ' LoadGeometry fills them.
      m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    ''' <param name="iref">The reference object.</param>
    Public Sub New(iref As InstanceReferenceGeometry)
      MyBase.New(iref)

      ' The definition is looked up only for document-controlled geometry with a non-empty parent
      ' id; with no active document the null-conditional leaves m_idef Nothing.
      If (iref IsNot Nothing) AndAlso (iref.IsDocumentControlled) Then
        If iref.ParentIdefId <> Guid.Empty Then
          m_idef = CType(Instances.ActiveRhinoDoc?.InstanceDefinitions.FindId(iref.ParentIdefId), GH_ModelInstanceDefinition)
        End If
      End If

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    ''' <param name="iref">The reference object to copy.</param>
    ''' <param name="idef">An instance definition to directly associate with this instance.</param>
    Public Sub New(iref As InstanceReferenceGeometry, idef As GH_ModelInstanceDefinition)
      MyBase.New(iref)
      m_idef = idef
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    ''' <param name="other">The other reference to duplicate.</param>
    Public Sub New(other As GH_InstanceReference)
      If other IsNot Nothing Then
        ' The geometry is duplicated so that transforming the copy leaves the source alone, while
        ' the definition is shared. The cached ObjRef is not copied, so the copy resolves its
        ' reference by id alone.
        m_value = TryCast(other.m_value?.Duplicate(), InstanceReferenceGeometry)
        m_ref_guid = other.m_ref_guid
        m_idef = other.m_idef
      End If
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_InstanceReference"/> class.
    ''' </summary>
    ''' <param name="objectReference">The ObjRef to duplicate.</param>
    Friend Sub New(objectReference As ObjRef)

      m_ref_guid = objectReference.ObjectId
      Dim obj = objectReference.Object
      ' An ObjRef is cached only for objects in headless documents; GetObjRef and LoadGeometry use
      ' it in preference to a lookup by id.
      If obj IsNot Nothing AndAlso obj.Document.IsHeadless Then
        m_objref = New ObjRef(obj)
      End If

    End Sub

    ''' <summary>
    ''' Returns a new ObjRef on each call, so a caller can dispose it without touching the cache.
    ''' Without a cache it builds one from the id with no document, and unreferenced data yield
    ''' Nothing.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements Kernel.Types.IGH_GeometricGooWithObjRef.GetObjRef

      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      Else
        If ReferenceID <> Guid.Empty Then
          Return New ObjRef(CType(Nothing, RhinoDoc), ReferenceID)
        Else
          Return Nothing
        End If
      End If

    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Duplicates this instance reference.
    ''' </summary>
    ''' <returns>A duplicate of this reference.</returns>
    Public Overloads Overrides Function Duplicate() As Kernel.Types.IGH_Goo
      Return DuplicateInstanceReference()
    End Function

    Public Overloads Overrides Function DuplicateGeometry() As Kernel.Types.IGH_GeometricGoo
      Return DuplicateInstanceReference()
    End Function
    Public Overloads Function DuplicateInstanceReference() As GH_InstanceReference
      Return New GH_InstanceReference(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' A present definition must be valid, and the placement must be a valid, non-zero
        ' transform.
        If m_idef IsNot Nothing AndAlso Not (m_idef.IsValid) Then
          Return False
        End If
        If m_value Is Nothing Then Return False
        Return (m_value.Xform <> Rhino.Geometry.Transform.ZeroTransformation) AndAlso (m_value.Xform.IsValid)
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If m_value Is Nothing Then Return $"{Me.TypeName} is a null reference."
        ' Transform problems are reported before definition problems, and an empty string means no
        ' problem was found.
        Dim Msg = Kernel.GH_Format.FormatTransformValidity(m_value.Xform, "Transform")
        If Not String.IsNullOrEmpty(Msg) Then Return Msg
        If m_idef IsNot Nothing AndAlso Not (m_idef.IsValid) Then
          Return "Instance Definition is not valid"
        End If
        Return String.Empty
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        Dim X = m_value.Xform
        If Not X.IsValid Then Return BoundingBox.Empty
        If m_idef Is Nothing Then Return BoundingBox.Empty
        ' The definition's box is in block space and is carried into world space by the placement;
        ' for example, a unit box at the origin under a translation by (5,0,0) becomes
        ' (5,0,0)–(6,1,1).
        Dim bb = CType(m_idef.BoundingBox, BoundingBox)
        If Not bb.IsValid Then Return BoundingBox.Empty
        bb.Transform(X)
        Return bb
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not (IsValid) Then Return BoundingBox.Empty
      If m_idef Is Nothing Then Return BoundingBox.Empty
      ' The extra transform is composed after the placement and handed to the definition, which
      ' computes the box under the combined transform instead of transforming an already computed
      ' box.
      Return CType(m_idef.GetBoundingBox(xform * m_value.Xform), BoundingBox)
    End Function

    Private m_idef As GH_ModelInstanceDefinition
    Public Property InstanceDefinition As GH_ModelInstanceDefinition
      Get
        Return m_idef
      End Get
      Set(value As GH_ModelInstanceDefinition)
        m_idef = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Block Instance"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Block Instance"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return Kernel.GH_Format.FormatInstanceReference(Me)
    End Function

    ''' <summary>
    ''' Cached reference for headless documents. It is disposed here when ReferenceID changes to a
    ''' different object.
    ''' </summary>
    Private m_objref As ObjRef
    Private m_ref_guid As Guid = Empty
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(value As Guid)
        m_ref_guid = value
        ' Only a change to a different object disposes the cache; setting the same id keeps it
        ' usable.
        If m_objref IsNot Nothing Then
          If m_objref.ObjectId <> m_ref_guid Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property
    Public Overrides ReadOnly Property IsReferencedGeometry As Boolean
      Get
        Return Not ReferenceID.Equals(Guid.Empty)
      End Get
    End Property


    ''' <summary>
    ''' Only referenced data drop their geometry, because it can be reloaded from the document;
    ''' local data keep theirs.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If (Me.IsReferencedGeometry) Then
        m_value = Nothing
        m_idef = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If m_value Is Nothing Then Return False
        If m_idef Is Nothing Then Return False
        ' Loaded also requires the definition's own referenced data to be loaded, not just the
        ' placement.
        Return CType(m_idef, Kernel.Types.IGH_ReferencedData).IsReferencedDataLoaded
      End Get
    End Property

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' With no id and no cached ObjRef there is nothing to reload, so the current state is
      ' reported instead.
      If Not (IsReferencedGeometry OrElse m_objref IsNot Nothing) Then Return IsGeometryLoaded
      ClearCaches()
      ' The cached ObjRef wins. Otherwise doc must not be Nothing. The definition is looked up in
      ' the document that owns the instance.
      Dim instance = If(m_objref?.Object(), doc.Objects.FindId(ReferenceID))
      ' A missing id or a non-instance object fails here, and the fields cleared above stay
      ' Nothing.
      If Not (TypeOf instance Is InstanceObject) Then Return False
      Dim geometry = CType(instance.Geometry, InstanceReferenceGeometry)
      If geometry Is Nothing Then Return False
      m_value = CType(geometry, InstanceReferenceGeometry)
      ' The definition is looked up in the instance's own document, which may differ from doc when
      ' the cached ObjRef was used.
      m_idef = CType(instance.Document.InstanceDefinitions.FindId(geometry.ParentIdefId), GH_ModelInstanceDefinition)
      Return True
    End Function
#End Region

#Region "IGH_Goo side = m_value"
    Public Overrides Function Transform(xform As Transform) As Kernel.Types.IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' Transforms that are not similarities, such as non-uniform scaling, call MakeDeformable
      ' before they are applied.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Me.m_value.MakeDeformable()
      End If
      Me.m_value.Transform(xform)
      ' The moved goo no longer matches any document object, so the reference is dropped. This
      ' instance is changed in place and returned, not copied.
      ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As Kernel.Types.IGH_GeometricGoo
      If (Not (IsValid)) Then
        Return Nothing
      End If
      Me.m_value.MakeDeformable()
      xmorph.Morph(Me.m_value)
      Me.ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return Kernel.GH_Convert.ToGHInstanceReference(source, Kernel.GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If Not IsValid Then Return False

      ' Each branch asks whether T can hold the given type, so a request for Object matches the
      ' first branch and gets the Transform. The plane is WorldXY carried by the placement, and
      ' the point is the placed origin; a translation by (5,2,0) gives (5,2,0).
      If GetType(T).IsAssignableFrom(Kernel.GH_TypeLib.t_rc_transform) Then
        target = CType(CType(m_value.Xform, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(Kernel.GH_TypeLib.t_gh_transform) Then
        target = CType(CType(New Kernel.Types.GH_Transform(m_value.Xform), Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(Kernel.GH_TypeLib.t_rc_plane) Then
        Dim baseplane As Plane = Plane.WorldXY
        baseplane.Transform(m_value.Xform)
        target = CType(CType(baseplane, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(Kernel.GH_TypeLib.t_gh_plane) Then
        Dim baseplane As Plane = Plane.WorldXY
        baseplane.Transform(m_value.Xform)
        target = CType(CType(New Kernel.Types.GH_Plane(baseplane), Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(Kernel.GH_TypeLib.t_rc_point3d) Then
        target = CType(CType(m_value.Xform * Point3d.Origin, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(Kernel.GH_TypeLib.t_gh_point) Then
        target = CType(CType(New Kernel.Types.GH_Point(m_value.Xform * Point3d.Origin), Object), T)
        Return True
      End If

      Return False
    End Function
    Public Overrides Function ScriptVariable() As Object
      Return m_value
    End Function
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The id is written even when empty, and the geometry bytes only when serialization
      ' succeeds; the definition is stored under "Definition" through GH_ModelData.
      writer.SetGuid("RefID", m_ref_guid)

      If m_value IsNot Nothing Then
        Dim data = Kernel.GH_Convert.CommonObjectToByteArray(m_value)
        If data IsNot Nothing Then
          writer.SetByteArray("ON_Data", data)
        End If
      End If

      GH_ModelData.Write(writer, "Definition", m_idef)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean

      ' Every field is reset first so nothing from earlier content survives when items are absent;
      ' clearing ReferenceID also disposes any cached ObjRef.
      ClearCaches()
      ReferenceID = Guid.Empty
      Value = Nothing
      InstanceDefinition = Nothing
      ReferenceID = reader.GetGuid("RefID")

      If (reader.ItemExists("ON_Data")) Then
        Dim data As Byte() = reader.GetByteArray("ON_Data")
        Me.m_value = Kernel.GH_Convert.ByteArrayToCommonObject(Of InstanceReferenceGeometry)(data)
      End If

      GH_ModelData.Read(reader, "Definition", m_idef)

      ' Referenced data are reloaded from the document, and that load decides the result; local
      ' data always succeed.
      Return If(m_ref_guid <> Guid.Empty, LoadGeometry(), True)
    End Function

#End Region

#Region "IGH_PreviewData side = m_idef"

    Public ReadOnly Property ClippingBox As BoundingBox Implements Kernel.IGH_PreviewData.ClippingBox
      Get
        ' Missing geometry falls back to Unset, which fails IsValid and gives an Empty box.
        Dim X As Transform = If(m_value?.Xform, Rhino.Geometry.Transform.Unset)
        If Not (X.IsValid) Then Return BoundingBox.Empty
        ' The box starts at the insertion point, the translation column of the placement, so an
        ' instance whose definition has no valid box still has a preview extent.
        Dim wcs_bb = New BoundingBox(New Point3d(X.M03, X.M13, X.M23), New Point3d(X.M03, X.M13, X.M23))
        If m_idef IsNot Nothing Then
          Dim ilc_bb = CType(m_idef, Kernel.IGH_PreviewData).ClippingBox
          If ilc_bb.IsValid Then
            ilc_bb.Transform(X)
            wcs_bb.Union(ilc_bb)
          End If
        End If
        Return wcs_bb
      End Get
    End Property

    Private Shared Nesting As Integer
    Private Shared WorldXY As Plane
    ''' <summary>
    ''' Nesting rises before the push and falls in Finally, so the count and the transform stack
    ''' stay balanced even if drawing throws.
    ''' </summary>
    Public Sub DrawViewportWires(args As Kernel.GH_PreviewWireArgs) Implements Kernel.IGH_PreviewData.DrawViewportWires
      Dim bb = Me.ClippingBox
      If Not bb.IsValid Then Return
      ' m_value cannot be Nothing here, because ClippingBox returns Empty in that case.
      Dim xform = Me.m_value.Xform
      Try
        Nesting += 1
        ' Composing the placement onto the current model transform makes everything below draw in
        ' block coordinates; nested instances compose further on top.
        args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * xform)

        Dim idef As Kernel.IGH_PreviewData = m_idef
        If idef Is Nothing Then
          ' With no definition, the block's axes are drawn at its origin as a stand-alone marker.
          args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.XAxis, Color.DarkRed)
          args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.YAxis, Color.DarkGreen)
          args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.ZAxis, Color.DarkBlue)
        ElseIf m_idef.Name = GH_ModelInstanceDefinition.Plane.Name Then
          Kernel.Types.GH_Plane.DrawPlane(args.Pipeline, WorldXY, CentralSettings.PreviewPlaneRadius, 4, args.Color, Color.DarkRed, Color.DarkGreen)
        Else
          idef.DrawViewportWires(args)
          ' Corner ticks and axes are added only for the outermost instance and only when wires
          ' are drawn thicker than one pixel.
          If (Nesting = 1) AndAlso (args.Thickness > 1) Then
            ' The pushed transform is still active, so the box is taken in block space.
            bb = idef.ClippingBox
            bb.Union(Point3d.Origin)
            bb.Inflate(0.1)
            Dim pix As Double = 1
            ' pix receives the world-to-screen scale at the insertion point, so 10 / pix turns ten
            ' DPI-scaled pixels into a world length; with pix = 2, the ticks are 5 units times
            ' DpiScale.
            args.Viewport.GetWorldToScreenScale(New Point3d(xform.M03, xform.M13, xform.M23), pix)
            args.Pipeline.DrawBoxCorners(bb, args.Color, 10 / pix * args.Pipeline.DpiScale)
            args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.XAxis, Color.DarkRed)
            args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.YAxis, Color.DarkGreen)
            args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.ZAxis, Color.DarkBlue)
          End If
        End If
      Finally
        args.Pipeline.PopModelTransform()
        Nesting -= 1
      End Try
    End Sub
    Public Sub DrawViewportMeshes(args As Kernel.GH_PreviewMeshArgs) Implements Kernel.IGH_PreviewData.DrawViewportMeshes
      Dim bb = Me.ClippingBox
      If Not bb.IsValid Then Return
      Dim xform = Me.m_value.Xform
      Dim idef As Kernel.IGH_PreviewData = m_idef
      ' Shading needs a definition; unlike the wire pass, there is no axis fallback.
      If idef Is Nothing Then Return
      Try
        args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * xform)
        idef.DrawViewportMeshes(args)
      Finally
        args.Pipeline.PopModelTransform()
      End Try
    End Sub
#End Region

    Private Sub AppendRenderGeometry(args As Kernel.GH_RenderArgs, material As RenderMaterial) Implements Kernel.IGH_RenderAwareData.AppendRenderGeometry

      ' Without placement geometry there is nothing to position.
      If Value Is Nothing Then Return

      ''Instancedefinitions are managing instances in a list of objects, Return this list.
      Dim objects = InstanceDefinition?.Objects
      If objects Is Nothing OrElse objects.Count = 0 Then Return
      Try
        ' The placement is pushed so the definition's objects render in place, and it is popped in
        ' Finally; each object must support IGH_RenderAwareData.
        args.PushModelTransform(args.ModelTransform * Me.Value.Xform)
        For Each obj In objects
          Dim render_obj = obj
          If obj Is Nothing Then
            Continue For
          End If
          CType(render_obj, Kernel.IGH_RenderAwareData).AppendRenderGeometry(args, material)
        Next
      Finally
        args.PopModelTransform()
      End Try
    End Sub

#Region "push-aware"
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean _
      Implements Kernel.IGH_BakeAwareData.BakeGeometry

      ' Invalid instances are baked only when the user agrees to bake invalid objects.
      If (Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant())) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim geometry As GeometryBase = Nothing
      ' Baking goes through the same push path as other content, so the definition reaches the
      ' document before the instance is added.
      If Not CType(Me, IGH_PushAwareContentGeometry).GetGeometryContent(context, geometry) Then Return False
      obj_guid = doc.Objects.Add(geometry, att)
      ' An empty id from Objects.Add means that nothing was added.
      Return (obj_guid <> Empty)
    End Function

    Private Function IGH_PushAwareContentGeometry_GetGeometryContent(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean _
      Implements IGH_PushAwareContentGeometry.GetGeometryContent

      ' PushReference yields the definition as it exists in the target context; Nothing aborts the
      ' push.
      Dim idef = GH_ModelInstanceDefinition.PushReference(context, m_idef)
      If idef Is Nothing Then Return False

      ' Each instance attribute field of the definition is stored as a user string on the target
      ' attributes with its default value.
      For Each attributeField In TextFields.GetInstanceAttributeFields(idef)
        context.Attributes.SetUserString(attributeField.Key, attributeField.DefaultValue.ToInternalValue)
      Next

      ' The new geometry refers to the pushed definition's id, not to m_idef, and keeps the same
      ' placement transform.
      geometry = New InstanceReferenceGeometry(idef.Id, Me.m_value.Xform)
      Return True
    End Function

#End Region

  End Class
End Namespace
