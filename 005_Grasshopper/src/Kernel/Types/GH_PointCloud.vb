' Wraps a RhinoCommon point cloud so it can travel through Grasshopper as geometric data. It holds
' either a private copy in m_value or a reference to a Rhino document object through m_ref_guid.
' Referenced clouds are pulled in by LoadGeometry, which keeps an ObjRef in m_objref and stores a
' duplicate of the document geometry. Any change to the geometry (the Value setter, Transform,
' Morph) clears the reference ID and calls ClearCaches, which discards the display point set that
' DrawViewportWires builds lazily. Write and Read persist the reference ID together with the
' cloud, and the nested proxy exposes the reference and point statistics for editing and
' inspection.
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.InteropServices
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.Documentation
Imports Grasshopper.Getters
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_PointCloud
    Inherits GH_GeometricGoo(Of PointCloud)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGooWithObjRef

    ''' <summary>
    ''' Display set built on demand by DrawViewportWires for styled or selected drawing; ClearCaches
    ''' disposes it and resets it to Nothing, so any change to m_value must be followed by
    ''' ClearCaches or stale points are drawn.
    ''' </summary>
    Private m_display As DisplayPointSet
    ''' <summary>
    ''' Owned document reference used to reload geometry; it is disposed when ReferenceID moves to a
    ''' different object or when LoadGeometry replaces it.
    ''' </summary>
    Private m_objref As ObjRef
    ''' <summary>
    ''' Empty means the cloud is not tied to a document object.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal pointCloud As PointCloud)
      MyBase.New(pointCloud)
    End Sub
    ''' <summary>
    ''' Creates a reference-only instance with no geometry; m_value stays Nothing until a
    ''' LoadGeometry call resolves the ID.
    ''' </summary>
    Public Sub New(ByVal ref_guid As Guid)
      Me.m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' Deep-copies the cloud so that edits to the copy cannot reach the original, since Transform
    ''' and Morph mutate in place; a null value stays null. The cached ObjRef and display set are
    ''' not carried over.
    ''' </summary>
    Public Sub New(ByVal other As GH_PointCloud)
      Me.m_value = other.m_value
      If Not m_value Is Nothing Then
        Me.m_value = DirectCast(other.m_value.Duplicate(), PointCloud)
      End If
      Me.m_ref_guid = other.m_ref_guid
    End Sub

    ''' <summary>
    ''' Keeps the ID and builds a fresh ObjRef from the caller's document and ID instead of storing
    ''' the caller's instance, because this object later disposes m_objref.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      Me.m_ref_guid = objectReference.ObjectId
      Me.m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    ''' <summary>
    ''' Returns a new ObjRef on each call so callers can dispose theirs without touching m_objref;
    ''' with only an ID the reference has no document, and with neither Nothing is returned.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        Return New ObjRef(Nothing, ReferenceID)
      End If
      Return Nothing
    End Function

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicatePointCloud()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicatePointCloud()
    End Function
    ''' <summary>
    ''' Both Duplicate overrides route here, so every duplicate is a deep copy made by the copy
    ''' constructor.
    ''' </summary>
    Public Function DuplicatePointCloud() As GH_PointCloud
      Return New GH_PointCloud(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatPointCloudValidity(m_value, "Point Cloud")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        ' An empty box for a missing cloud spares callers a Nothing dereference.
        If m_value Is Nothing Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    Public Overrides Property Value() As PointCloud
      Get
        Return m_value
      End Get
      Set(ByVal cloud As PointCloud)
        m_value = cloud
        ' Going through the property rather than the field also disposes m_objref, because its
        ' ObjectId no longer matches the empty ID.
        ReferenceID = Guid.Empty
        ClearCaches()
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Point Cloud"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Point Cloud"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatPointCloud(Me)
    End Function

    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal value As Guid)
        m_ref_guid = value
        ' The cached ObjRef survives only while it still points at the same object; setting the
        ' same ID again leaves it alive.
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_guid Then
          m_objref.Dispose() : m_objref = Nothing
        End If
      End Set
    End Property

    ''' <summary>
    ''' Besides the base caches, releases the display point set so the next styled draw rebuilds it
    ''' from the current cloud.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      If m_display IsNot Nothing Then
        m_display.Dispose()
        m_display = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      ' Prefers the stored ObjRef when it carries a document and reloads from it; otherwise it
      ' falls back to the base class loading.
      If m_objref?.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      End If
      Return MyBase.LoadGeometry()
    End Function

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Only referenced geometry is looked up in doc; for an unreferenced cloud the result just
      ' reports whether m_value is present.
      If IsReferencedGeometry = True Then LoadGeometry(New ObjRef(doc, ReferenceID))
      Return IsGeometryLoaded
    End Function

    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean

      ClearCaches()

      ' Takes ownership of objRef. The previous reference is disposed unless it is the same
      ' instance, which would otherwise dispose the very reference about to be read.
      If Not Object.ReferenceEquals(objRef, m_objref) Then
        m_objref?.Dispose()
        m_objref = objRef
      End If

      ' The document geometry is duplicated so that later in-place edits leave the Rhino object
      ' alone. If the object is missing or is not a point cloud, m_value becomes Nothing and False
      ' is returned.
      Dim duplicate = TryCast(objRef.Object()?.Geometry, PointCloud)?.Duplicate()
      m_value = CType(duplicate, PointCloud)
      Return m_value IsNot Nothing
    End Function

    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' Similarity transforms such as rotation, translation or uniform scaling are applied as they
      ' are; any other kind, such as non-uniform scaling, first calls MakeDeformable on the cloud.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then m_value.MakeDeformable()
      ' Mutates the wrapped cloud in place and returns Me rather than a copy, so callers who need
      ' the original must duplicate first.
      m_value.Transform(xform)
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' MakeDeformable is called here unconditionally, unlike in Transform.
      m_value.MakeDeformable()
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHPointCloud(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds only when T can hold the type in GH_TypeLib.t_rc_pointcloud, and then hands out a
      ' shallow duplicate; a missing cloud fails the cast.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_pointcloud) Then
        If m_value Is Nothing Then Return False
        Dim temp As Object = m_value.DuplicateShallow()
        target = CType(temp, T)
        Return True
      End If

      Return False
    End Function
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      ' Scripts receive a shallow duplicate rather than m_value itself.
      Return m_value.DuplicateShallow()
    End Function

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The reference ID is always written, even when Empty, so Read can restore whether the cloud
      ' was referenced.
      writer.SetGuid("RefID", m_ref_guid)
      GH_Convert.WriteCommonObject(Of PointCloud)(writer, m_value)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ClearCaches()

      ' A missing RefID key resets the ID to Empty; assigning through ReferenceID also discards a
      ' mismatched m_objref.
      If Not reader.TryGetGuid("RefID", ReferenceID) Then ReferenceID = Guid.Empty

      ' Reads the stored cloud into m_value; the caches were cleared above, so no old display set
      ' survives.
      GH_Convert.ReadCommonObject(Of PointCloud)(reader, m_value)
      Return True
    End Function

    Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      ' Invalid clouds are baked only if the user agrees through CentralSettings; a null cloud is
      ' refused outright.
      If Not IsValid Then
        If Not CentralSettings.UserOkayWithBakingInvalidObject("point cloud") Then Return False
      End If
      ' obj_guid receives the ID of the new document object; this instance's ReferenceID is left
      ' unchanged.
      obj_guid = doc.Objects.Add(m_value, att)
      Return True
    End Function

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value IsNot Nothing Then
        Dim style = args.Pipeline.DisplayPipelineAttributes.PointCloudStyle
        Dim size = args.Pipeline.DisplayPipelineAttributes.PointCloudRadius
        ' An unselected cloud in Simple style takes the direct DrawPointCloud path with the
        ' pipeline radius; a selected cloud or any other style goes through the cached
        ' DisplayPointSet below.
        If Not(args.Selected) AndAlso style = PointStyle.Simple Then
          ' This is a fast way of directly displaying pointcloud
          args.Pipeline.DrawPointCloud(m_value, size, args.Color)
        Else
          ' Read once and captured by the lambda, so the color decision is baked into m_display
          ' until the next ClearCaches.
          Dim containsColors As Boolean = m_value.ContainsColors
          If m_display Is Nothing Then
            ' Built only on the first styled draw after a ClearCaches. Its stroke widths use the
            ' DPI scale of that draw, so a DpiScale of 2 gives 1.0-wide outlines.
            m_display = DisplayPointSet.Create(Value.Select(Function(x)
                                                              ' By default dealing with nothing but
                                                              ' the plain position of the point in mind
                                                              Dim dp As New DisplayPoint(x.Location)
                                                              ' Hidden points get an empty fill, so only a thin
                                                              ' outline shows.
                                                              If x.Hidden Then
                                                                dp = dp.WithAttributes(New DisplayPointAttributes() With {
                                                                  .FillColor = Color.Empty, .StrokeWidth = args.Pipeline.DpiScale * 0.5F
                                                                })
                                                              Else
                                                                ' If the point is marked as not hidden (visible)
                                                                ' consider its color channels as well
                                                                If containsColors Then
                                                                  ' The stroke uses the point color at alpha 127 of
                                                                  ' 255, about half opaque, around a fully opaque fill
                                                                  ' in the same color.
                                                                  dp = dp.WithAttributes(New DisplayPointAttributes() With {
                                                                    .FillColor = x.Color, .StrokeColor = Color.FromArgb(&H7F, x.Color), .StrokeWidth = args.Pipeline.DpiScale * 0.5F
                                                                  })
                                                                End If
                                                              End If
                                                              Return dp
                                                            End Function))
          End If
          ' Specifying point style and size
          ' of this one point overrides the settings we got from the display attributes
          ' otherwise we would not be able to change these from withing the point attributes
          ' of the class provided to the display pipeline
          Dim pt_attrs = New DisplayPointAttributes() With {
            .PointStyle = style,
            .FillColor = If(style = PointStyle.ControlPoint Or style = PointStyle.RoundControlPoint, Color.White, Color.Black),
            .Diameter = size * 2.0F,
            .StrokeWidth = 0.0F ' Disabling default stroke
          }
          Dim pt_sel_attrs As DisplayPointAttributes
          ' An unselected colored cloud gets blank selection attributes so its own colors stay
          ' visible. Otherwise each point is outlined in the preview color with a stroke one DPI
          ' unit wide.
          If Not(args.Selected) AndAlso containsColors Then
            ' Disabling selection
            ' - since points already have
            ' their own color encoded inside them
            ' or there is not one preferred
            pt_sel_attrs = New DisplayPointAttributes()
          Else
            pt_sel_attrs = New DisplayPointAttributes() With {
              .StrokeColor = args.Color, .StrokeWidth = args.Pipeline.DpiScale
            }
          End If
          ' Draws the cached set with pt_attrs, whose diameter is twice the pipeline radius
          ' (radius 2.0 gives 4.0), and with the selection attributes chosen above.
          If m_display IsNot Nothing Then args.Pipeline.DrawPoints(m_display, pt_attrs, pt_sel_attrs)
        End If
      End If
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New PointCloudProxy(Me)
    End Function

    ''' <summary>
    ''' Editor-facing view of a GH_PointCloud; it reads and writes the owner's fields directly.
    ''' </summary>
    Public Class PointCloudProxy
      Inherits GH_GooProxy(Of GH_PointCloud)

      Public Sub New(Value As GH_PointCloud)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim oRef = GH_PointCloudGetter.GetPointCloud()
          If oRef IsNot Nothing Then
            ' The picked cloud's geometry and reference ID are copied into the owner. LoadGeometry
            ' then reloads through the owner's ObjRef if that has a document, and through the base
            ' class otherwise.
            Owner.m_value = oRef.m_value
            Owner.ReferenceID = oRef.m_ref_guid
            Owner.LoadGeometry()
          End If
        Finally
          ' Runs even when picking throws, so the editor fade is always undone.
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <System.ComponentModel.Description("Object ID of referenced point cloud"),
  System.ComponentModel.Category("Reference"),
  System.ComponentModel.DisplayName("Object ID"),
  System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)
  >
      Public Property ObjectID() As String
        Get
          ' A non-referenced cloud reports the literal text none.
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          End If
          Return "none"
        End Get
        Set(ByVal value As String)
          ' Edits are ignored unless the cloud is already referenced. A string that is not a GUID
          ' throws before ReferenceID is touched, and the Catch leaves the owner unchanged.
          If Owner.IsReferencedGeometry Then
            Try
              Dim objectGuid As New Guid(value)

              Owner.ReferenceID = objectGuid
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <System.ComponentModel.Description("Number of points"),
  System.ComponentModel.Category("Geometry")>
      Public ReadOnly Property PointCount() As Integer
        Get
          ' Each statistic below reports zero or False for a missing cloud instead of throwing.
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Count
        End Get
      End Property

      <System.ComponentModel.Description("Number of hidden points"),
  System.ComponentModel.Category("Geometry")>
      Public ReadOnly Property HiddenPointCount() As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.HiddenPointCount
        End Get
      End Property

      <System.ComponentModel.Description("Points have colors"),
  System.ComponentModel.Category("Geometry")>
      Public ReadOnly Property ContainsColors() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.ContainsColors
        End Get
      End Property

      <System.ComponentModel.Description("Points have normals"),
  System.ComponentModel.Category("Geometry")>
      Public ReadOnly Property ContainsNormals() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.ContainsNormals
        End Get
      End Property

      <System.ComponentModel.Description("Points have hidden flags"),
  System.ComponentModel.Category("Geometry")>
      Public ReadOnly Property ContainsHiddenFlags() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.ContainsHiddenFlags
        End Get
      End Property

      <System.ComponentModel.Description("Points have values"),
  System.ComponentModel.Category("Geometry")>
      Public ReadOnly Property ContainsValues() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.ContainsPointValues
        End Get
      End Property
    End Class

  End Class
End Namespace
