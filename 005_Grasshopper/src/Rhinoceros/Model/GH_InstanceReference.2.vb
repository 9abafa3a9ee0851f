' Wraps a block instance as Grasshopper geometric data: a placement transform held as the base
' value, plus an optional instance definition and an optional link to a document object by id.
' LoadGeometry resolves that link by reading the transform and definition from the document
' object, and Transform breaks it by clearing the id. Bounding boxes, previews and render output
' all apply the placement transform to the definition's content. Baking first pushes the
' definition into the target document, then adds a new instance that points at it. Write and Read
' store the id, the definition and the 16 transform values.
Imports System.Drawing
Imports Rhino
Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports Rhino.Runtime
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Rhinoceros

Namespace Grasshopper.Rhinoceros.Model

  '-----------------------------------------------------------------------------------------------------------
  ' GH_InstanceReference GOO class
  '-----------------------------------------------------------------------------------------------------------
  Public Class GH_InstanceReference : Inherits GH_GeometricGoo(Of Transform) : Implements IGH_GeometricGooWithObjRef
    Implements IGH_BakeAwareData
    Implements IGH_PushAwareContentGeometry
    Implements IGH_PreviewData
    Implements IGH_RenderAwareData

    ' Some rendering primatives are immediate and so need to remember the nesting level.
    Friend Shared Nesting As Integer = 0

#Region " Construction "
    Public Sub New()
    End Sub

    Public Sub New(xform As Transform)
      MyBase.New(xform)
    End Sub

    ''' <summary>
    ''' Builds a reference-only value: only the document id is set, and the transform and definition
    ''' stay empty until LoadGeometry fills them.
    ''' </summary>
    Public Sub New(ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub

    Public Sub New(instanceRef As InstanceReferenceGeometry)
      ' A null reference leaves the value empty rather than throwing.
      If instanceRef Is Nothing Then Return

      m_value = instanceRef.Xform
      ' The definition is kept by id only; its content is not pulled here.
      m_idef = New GH_ModelInstanceDefinition(instanceRef.ParentIdefId)
    End Sub

    ''' <summary>
    ''' Shares the same definition object with the source rather than cloning it; the held ObjRef in
    ''' m_objref is not carried over.
    ''' </summary>
    Public Sub New(other As GH_InstanceReference)
      If other IsNot Nothing Then
        m_value = other.m_value
        m_ref_guid = other.m_ref_guid
        m_idef = other.m_idef
      End If
    End Sub

    Friend Sub New(objectReference As DocObjects.ObjRef)
      m_ref_guid = objectReference.ObjectId
      Dim rh = objectReference.Object()
      ' Keeps its own ObjRef only when the object lives in a headless document; otherwise only the
      ' id is stored, and LoadGeometry looks the object up in the document it is given.
      If rh IsNot Nothing AndAlso rh.Document.IsHeadless Then
        m_objref = New DocObjects.ObjRef(rh)
      End If
    End Sub
#End Region

#Region " Duplication methods "
    ''' <summary>
    ''' Returns a new copy of the held ObjRef when there is one, else an ObjRef built from the id
    ''' with no document, else Nothing for unreferenced values.
    ''' </summary>
    Private Function GetObjRef() As DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New DocObjects.ObjRef(m_objref)
      End If

      If ReferenceID <> Guid.Empty Then
        Return New DocObjects.ObjRef(Nothing, ReferenceID)
      End If

      Return Nothing
    End Function

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateInstanceReference()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateInstanceReference()
    End Function

    Public Function DuplicateInstanceReference() As GH_InstanceReference
      Return New GH_InstanceReference(Me)
    End Function
#End Region

#Region " Properties "
    ''' <summary>
    ''' Valid only when any attached definition is itself valid and the transform is both valid and
    ''' not all zeros; a missing definition does not by itself make the value invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_idef IsNot Nothing AndAlso Not m_idef.IsValid Then Return False
        Return m_value.IsValid AndAlso m_value <> Transform.ZeroTransformation
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' Transform problems are reported before definition problems, and an empty string means no
        ' problem was found.
        Dim err As String = GH_Format.FormatTransformValidity(m_value, "Transform")
        If Not String.IsNullOrEmpty(err) Then Return err

        If m_idef IsNot Nothing AndAlso Not m_idef.IsValid Then Return "Instance Definition is not valid"

        Return String.Empty
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If Not m_value.IsValid Then Return BoundingBox.Empty
        ' Without a definition the box collapses to the single point the transform maps the origin
        ' to, read from the translation column; for a pure move by (5, 2, 0) that gives min = max
        ' = (5, 2, 0).
        If m_idef Is Nothing Then Return New BoundingBox(New Point3d(m_value.M03, m_value.M13, m_value.M23), New Point3d(m_value.M03, m_value.M13, m_value.M23))

        ' Takes the definition's box in its own space and maps it through the placement, giving a
        ' box that encloses the transformed corners.
        Dim box = m_idef.Boundingbox
        box.Transform(m_value)
        Return box
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Empty
      If m_idef Is Nothing Then
        Dim origin As New Point3d(m_value.M03, m_value.M13, m_value.M23)
        origin.Transform(xform)
        Return New BoundingBox(origin, origin)
      End If
      ' xform * m_value applies the placement first and then xform, so the definition computes the
      ' box in one step.
      Return m_idef.GetBoundingBox(xform * m_value)
    End Function

    Public Property InstanceDefinition As GH_ModelInstanceDefinition
      Get
        Return m_idef
      End Get
      Set(value As GH_ModelInstanceDefinition)
        m_idef = value
      End Set
    End Property

#End Region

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
      Dim rc As String = GH_Format.FormatInstanceReference(Me)
      Return rc
    End Function

#Region "marshalling"
    ''' <summary>
    ''' Document object id; Guid.Empty means the value is not referenced.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    Private m_idef As GH_ModelInstanceDefinition
    ''' <summary>
    ''' Optional document link, set only by the ObjRef constructor for headless-document objects and
    ''' dropped when ReferenceID changes to a different id.
    ''' </summary>
    Private m_objref As DocObjects.ObjRef

    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(value As Guid)
        m_ref_guid = value
        ' An ObjRef pointing at a different object no longer matches this value, so it is disposed
        ' and cleared; setting the same id leaves it in place.
        If Me.m_objref IsNot Nothing Then
          If Me.m_objref.ObjectId <> m_ref_guid Then
            Me.m_objref.Dispose()
            Me.m_objref = Nothing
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
    ''' Only referenced values drop their content, since LoadGeometry can rebuild it from the
    ''' document; setting the Transform structure to Nothing makes it all zeros, which IsValid
    ''' rejects.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If IsReferencedGeometry Then
        Me.m_value = Nothing
        Me.m_idef = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        ' Requires a valid transform and a definition whose referenced data is loaded; without a
        ' definition this always reports False.
        If Not Me.m_value.IsValid Then Return False
        If Me.m_idef IsNot Nothing Then Return DirectCast(Me.m_idef, IGH_ReferencedData).IsReferencedDataLoaded
        Return False
      End Get
    End Property

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Values with neither an id nor a link have nothing to load and just report their current
      ' state at the end.
      If IsReferencedGeometry OrElse Me.m_objref IsNot Nothing Then
        ClearCaches()

        ' A held ObjRef takes priority over a lookup by id in the given document.
        Dim rh_object = If(Me.m_objref?.Object(), doc.Objects.FindId(ReferenceID))
        ' A missing object or one that is not a block instance fails the load and leaves the
        ' caches cleared.
        If TypeOf rh_object IsNot DocObjects.InstanceObject Then Return False

        Dim iref = DirectCast(rh_object.Geometry, InstanceReferenceGeometry)
        If iref Is Nothing Then Return False


        m_value = iref.Xform
        m_idef = New GH_ModelInstanceDefinition(iref.ParentIdefId)
        ' The new definition starts as an id only, so the load succeeds only if it can pull its
        ' content from doc.
        Return m_IDef Is Nothing OrElse m_IDef.PullContent(doc)
      End If

      Return IsGeometryLoaded

    End Function
#End Region

#Region " Manipulations "
    Public Function MakeDeformable() As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Changes this value in place and returns it, not a copy.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing '' Must be valid

      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then MakeDeformable()

      ' Left-multiplying applies the existing placement first and then xform; for example, a move
      ' by (0, 0, 3) on an instance at (5, 2, 0) places it at (5, 2, 3).
      m_value = xform * m_value
      ' The moved instance no longer matches the document object, so the id is cleared, and the
      ' ReferenceID setter also disposes any held ObjRef.
      ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Return Nothing
    End Function
#End Region

#Region " Casting methods "
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHInstanceReference(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of TQ)(ByRef target As TQ) As Boolean
      ' The checks run in order: raw transform, GH transform, plane, GH plane, point, GH point.
      ' The first type that TQ can accept wins.
      If GetType(TQ).IsAssignableFrom(GH_TypeLib.t_rc_transform) Then
        Dim obj As Object = m_value
        target = CType(obj, TQ)
        Return True
      End If

      If GetType(TQ).IsAssignableFrom(GH_TypeLib.t_gh_transform) Then
        Dim obj As Object = New GH_Transform(m_value)
        target = CType(obj, TQ)
        Return True
      End If

      If GetType(TQ).IsAssignableFrom(GH_TypeLib.t_rc_plane) Then
        ' The world XY plane is carried by the placement, so its origin is the insertion point and
        ' its axes follow the instance's rotation.
        Dim pln As Plane = Plane.WorldXY
        pln.Transform(m_value)
        Dim obj As Object = pln
        target = CType(obj, TQ)
        Return True
      End If

      If GetType(TQ).IsAssignableFrom(GH_TypeLib.t_gh_plane) Then
        Dim pln As Plane = Plane.WorldXY
        pln.Transform(m_value)
        Dim obj As Object = New GH_Plane(pln)
        target = CType(obj, TQ)
        Return True
      End If

      If GetType(TQ).IsAssignableFrom(GH_TypeLib.t_rc_point3d) Then
        ' The insertion point is the image of the world origin under the placement.
        Dim obj As Object = m_value * Point3d.Origin
        target = CType(obj, TQ)
        Return True
      End If

      If GetType(TQ).IsAssignableFrom(GH_TypeLib.t_gh_point) Then
        Dim obj As Object = New GH_Point(m_value * Point3d.Origin)
        target = CType(obj, TQ)
        Return True
      End If

      Return False
    End Function
#End Region

#Region " Scripting methods "
    Public Overrides Function ScriptVariable() As Object
      Return m_value
    End Function
#End Region

#Region " IO methods "
    ''' <summary>
    ''' The transform is stored as 16 row-major values, and only when a definition exists; a value
    ''' with just an id writes only RefID.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)

      If m_idef IsNot Nothing Then
        GH_ModelData.Write(writer, "Definition", m_idef)
        writer.SetDoubleArray("Transform", m_value.ToDoubleArray(True))
      End If

      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Everything is reset explicitly because ClearCaches leaves unreferenced values untouched;
      ' setting ReferenceID through the property also drops a stale ObjRef.
      ClearCaches()
      MyBase.Value = Nothing
      m_IDef = Nothing
      ReferenceID = reader.GetGuid("RefID")

      GH_ModelData.Read(reader, "Definition", m_idef)

      If m_idef IsNot Nothing Then
        Dim ra As Double() = reader.GetDoubleArray("Transform")
        ' Entry j * 4 + i fills row j, column i, matching the row-major write; for example, index
        ' 7 lands in row 1, column 3, the Y translation. Arrays of any other length leave the
        ' transform cleared.
        If ra.Length = 16 Then
          For j = 0 To 3
            For i = 0 To 3
              m_value(j, i) = ra(j * 4 + i)
            Next
          Next
        End If
      End If

      ' Referenced values are refreshed from the document after reading, and that result becomes
      ' the result of Read.
      If m_ref_guid <> Guid.Empty Then
        Return LoadGeometry()
      End If

      Return True
    End Function
#End Region

#Region " Preview methods "
    Public Overloads ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Dim box = Me.Boundingbox
        ' Grows the instance bounds by 0.2 in every direction.
        box.Inflate(0.2)
        Return box
      End Get
    End Property

    Public Overloads Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Value.IsValid = False Then Return

      Try
        ' The counter is raised before drawing and lowered in Finally, so an exception in a nested
        ' draw cannot leave the shared count off by one.
        Nesting += 1

        ' Composing with the current model transform lets nested instances stack their placements,
        ' while the definition draws in its own coordinates.
        args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * Value)

        Dim id As IGH_PreviewData = InstanceDefinition
        If id IsNot Nothing Then
          id.DrawViewportWires(args)

          ' Corner marks and axes are drawn only for the outermost instance and only when the wire
          ' thickness exceeds 1, so blocks drawn inside it do not repeat them.
          If (Nesting = 1 AndAlso args.Thickness > 1) Then
            Dim box = id.ClippingBox

            If box.IsValid Then
              box.Inflate(0.1)

              Dim dist As Double = 1.0
              ' dist receives pixels per world unit at the insertion point, so 10 / dist is a
              ' world length of about 10 pixels, further scaled by DpiScale.
              args.Viewport.GetWorldToScreenScale(m_value * Point3d.Origin, dist)
              args.Pipeline.DrawBoxCorners(box, args.Color, 10 / dist * args.Pipeline.DpiScale)
            End If

            ' Origin and axes here are in definition space, so under the pushed transform the
            ' arrows show the instance's placed frame.
            args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.XAxis, Color.DarkRed)
            args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.YAxis, Color.DarkGreen)
            args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.ZAxis, Color.DarkBlue)
          End If
        Else
          ' With no definition, the axes are the only visible sign of the instance.
          args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.XAxis, Color.DarkRed)
          args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.YAxis, Color.DarkGreen)
          args.Pipeline.DrawDirectionArrow(Point3d.Origin, Vector3d.ZAxis, Color.DarkBlue)
        End If

      Finally
        ' The pop is always paired with the push above, even if drawing throws.
        args.Pipeline.PopModelTransform()
        Nesting -= 1
      End Try
    End Sub

    Public Overloads Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Me.Value.IsValid = False Then Return

      Dim id As IGH_PreviewData = Me.InstanceDefinition
      ' Unlike the wire preview, nothing is drawn in place of a missing definition.
      If id Is Nothing Then Return

      Try
        args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * Me.Value)
        id.DrawViewportMeshes(args)
      Finally
        args.Pipeline.PopModelTransform()
      End Try
    End Sub
#End Region

#Region " Render pipeline interface "
    ''' <summary>
    ''' Pushes the placement once and lets each render-aware object in the definition append its own
    ''' geometry under it; all other objects are skipped.
    ''' </summary>
    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      Dim objs = Me.InstanceDefinition?.Objects
      If objs Is Nothing Then Return
      If objs.Count = 0 Then Return

      Try
        args.PushModelTransform(Me.Value)
        For Each obj In objs
          Dim source As IGH_RenderAwareData = TryCast(obj, IGH_RenderAwareData)
          If source Is Nothing Then Continue For

          source.AppendRenderGeometry(args, material)
        Next

      Finally
        args.PopModelTransform()
      End Try
    End Sub
#End Region

#Region " Bake methods "
    '''<summary>Bake Grasshopper geometry to a model.</summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      ' An invalid instance is baked only if the user setting allows it for this type name.
      If (Not Me.IsValid) AndAlso (Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant())) Then Return False

      Dim pc = PushContentContext.Bake.Content(doc, att)
      Dim geo As GeometryBase = Nothing
      If Not GetGeometryContent(pc, geo) Then Return False

      obj_guid = doc.Objects.Add(geo, att)
      ' Success means Add returned a non-empty id.
      Return obj_guid <> Guid.Empty
    End Function

    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' Resolves the definition through the push context; if it returns Nothing, no geometry is
      ' produced, and otherwise the new instance uses the returned definition's id.
      Dim idef = GH_ModelInstanceDefinition.PushReference(context, Me.m_idef)
      If idef Is Nothing Then Return False

      ' Add default values for bakeable instance user text fields.
      ' This will create a definition table entry on demand. This table entry
      ' will resurface as user text in instance geometry objects and attributes.
      For Each field In TextFields.GetInstanceAttributeFields(idef)
        context.Attributes.SetUserString(field.Key, field.DefaultValue)
      Next

      geometry = New InstanceReferenceGeometry(idef.Id, m_value)
      Return True
    End Function

#End Region

  End Class

End Namespace
