' Wraps a Rhino PointCloud as Grasshopper geometric data. An instance either holds its own copy of
' a cloud or refers to a document object by id, optionally through an ObjRef. LoadGeometry fills
' the cloud from that source through GH_Convert. The Value setter, Transform and Morph all clear
' the reference id and call ClearCaches, so an edited cloud stops counting as referenced and its
' cached preview is rebuilt on the next draw. Write and Read store the id under "RefID" and the
' cloud bytes under "ON_Data".
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization
Imports GH_IO
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Rhino
Imports System
Imports System.Linq
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a Rhino Point Cloud
  ''' </summary>
  Public Class GH_PointCloud
    Inherits GH_GeometricGoo(Of PointCloud)
        Implements IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGooWithObjRef

        ''' <summary>
        ''' Id of the source document object; Guid.Empty means the cloud is not referenced.
        ''' </summary>
        Private m_ref_guid As Guid = Guid.Empty
        ''' <summary>
        ''' Set only when the source object's document is headless. GetObjRef and LoadGeometry try
        ''' it before any lookup by id, and the ReferenceID setter disposes it once the id no longer
        ''' matches.
        ''' </summary>
        Private m_objref As ObjRef

#Region "Constructors"
    ''' <summary>
    ''' Default constructor which initialises an empty GH_PointCloud instance.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new instance of a GH_PointCloud which has been initialised with <paramref name="pointCloud"/>.
    ''' </summary>
        Public Sub New(pointCloud As PointCloud)
            ' The incoming cloud is duplicated so that later edits here leave the caller's cloud
            ' untouched. The argument must not be Nothing, because Duplicate is called on it.
            MyBase.New(DirectCast(pointCloud.Duplicate(), PointCloud))
        End Sub
        ''' <summary>
        ''' Creates a reference-only instance with no geometry; LoadGeometry has to run before Value
        ''' holds a cloud.
        ''' </summary>
        Public Sub New(ref_guid As Guid)
            m_ref_guid = ref_guid
        End Sub

    ''' <summary>
    ''' Deep-copies the cloud when one exists and keeps the same reference id, but does not carry
    ''' over the stored ObjRef.
    ''' </summary>
    Public Sub New(other As GH_PointCloud)
      m_value = other.m_value
      If (m_value IsNot Nothing) Then m_value = DirectCast(m_value.Duplicate(), PointCloud)
      m_ref_guid = other.m_ref_guid
    End Sub
        ''' <summary>
        ''' Keeps the object's id and does not load geometry. An ObjRef is stored only when the
        ''' object resolves and its document is headless.
        ''' </summary>
        Friend Sub New(objectReference As ObjRef)
            m_ref_guid = objectReference.ObjectId
            Dim rhinoObject As RhinoObject = objectReference.Object()
            If rhinoObject IsNot Nothing AndAlso rhinoObject.Document.IsHeadless Then
                m_objref = New ObjRef(rhinoObject)
            End If
        End Sub
    ''' <summary>
    ''' Returns a new ObjRef: a copy of the stored one if present, otherwise one built from the
    ''' reference id with no document, otherwise Nothing for unreferenced data.
    ''' </summary>
    Private Function IGH_GeometricGoo_GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then Return New ObjRef(m_objref)
      If ReferenceID <> Guid.Empty Then Return New ObjRef(DirectCast(Nothing, RhinoDoc), ReferenceID)
      Return Nothing
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Both duplicate methods route through DuplicatePointCloud, so each copy follows the copy
    ''' constructor's rules.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DirectCast(DuplicatePointCloud(), IGH_Goo)
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DirectCast(DuplicatePointCloud(), IGH_GeometricGoo)
    End Function

    Public Function DuplicatePointCloud() As GH_PointCloud
      Return New GH_PointCloud(Me)
    End Function

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        If Not m_value.IsValid Then Return False
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatPointCloudValidity(m_value, "Point Cloud")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        ' Passing True asks for an accurate box rather than a quick estimate.
        Return m_value.GetBoundingBox(True)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    ''' <summary>
    ''' Setting a cloud detaches this instance from any document object and drops the cached
    ''' preview, since the new geometry need not match the source.
    ''' </summary>
    Public Overrides Property Value As PointCloud
      Get
        Return m_value
      End Get
      Set(ByVal value As PointCloud)
        m_value = value
        ReferenceID = Guid.Empty
        ClearCaches()
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Point Cloud"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Point Cloud"
      End Get
    End Property
#End Region
   
#Region "Public Overloads Methods"
    Public Overrides Function ToString() As String
      Return GH_Format.FormatPointCloud(Me)
    End Function
#End Region

#Region "Geometric Overloads"
    ''' <summary>
    ''' A new id that differs from the stored ObjRef's object id disposes that ObjRef, so later
    ''' lookups cannot resolve to the old object. Setting the same id keeps it.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal value As Guid)
        m_ref_guid = value
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_guid Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property

    ''' <summary>
    ''' Besides the base caches, this disposes the preview point set, so that DrawViewportWires
    ''' rebuilds it from the current cloud.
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
        Return (m_value IsNot Nothing)
      End Get
    End Property

    ''' <summary>
    ''' Resolves the source object through the stored ObjRef first and then by ReferenceID in doc.
    ''' It returns False when neither finds an object; otherwise it returns the result of converting
    ''' that object's geometry into this instance.
    ''' </summary>
    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      Dim rhobj As RhinoObject = Nothing
      If m_objref IsNot Nothing Then rhobj = m_objref.Object()
      If rhobj Is Nothing Then rhobj = doc.Objects.Find(ReferenceID)
      If rhobj Is Nothing Then Return False
      Return GH_Convert.ToGHPointCloud(rhobj.Geometry, GH_Conversion.Both, Me)
    End Function

    Public Function MakeDeformable() As Boolean
      If m_value Is Nothing Then Return False
      If Not m_value.IsDeformable Then
      End If
      Return True
    End Function
#End Region

#Region "Transformation Methods"
    ''' <summary>
    ''' Invalid data returns Nothing and nothing changes. Otherwise the cloud is transformed in
    ''' place and this same instance is returned, not a copy.
    ''' </summary>
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        MakeDeformable()
      End If
      m_value.Transform(xform)
      ' The moved cloud no longer matches its document object, so the reference is dropped and the
      ' preview cache is cleared; Morph below follows the same order.
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      MakeDeformable()
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function

#End Region

#Region "GH_ITypeCaster Overloads"
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHPointCloud(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds only when T can hold the type in GH_TypeLib.t_rc_pointcloud and a cloud is
      ' present; every other T returns False and leaves target unchanged.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_pointcloud) Then
        If m_value Is Nothing Then Return False
        ' A shallow duplicate hands out a separate object without copying the whole cloud up
        ' front.
        Dim rc As Object = m_value.DuplicateShallow()
        target = DirectCast(rc, T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return m_value.DuplicateShallow()
    End Function
#End Region

#Region "GH_ISerializable Members"
    ''' <summary>
    ''' The id is always written. The bytes are written only when a cloud exists and converts to a
    ''' non-Nothing array, so a reference-only item saves just its id.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      If m_value IsNot Nothing Then
        Dim rawdata As Byte() = GH_Convert.CommonObjectToByteArray(m_value)
        If rawdata IsNot Nothing Then
          writer.SetByteArray("ON_Data", rawdata)
        End If
      End If
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Ensure that our local pointer to element is null.
      ReferenceID = Guid.Empty
      ' State is cleared first so that nothing from an earlier value survives a read that lacks
      ' "ON_Data". A non-empty id afterwards triggers LoadGeometry.
      m_value = Nothing

      m_ref_guid = reader.GetGuid("RefID")
      If reader.ItemExists("ON_Data") Then
        Dim obj_data As Byte() = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of PointCloud)(obj_data)
      End If

      ' If this is a referenced object then load it from the document.
      If ReferenceID <> Guid.Empty Then LoadGeometry()

      Return True
    End Function

#End Region

#Region "Component Interaction Methods"

    ''' <summary>
    ''' Returns False when there is no cloud, or when the cloud is invalid and the user declines to
    ''' bake it. Otherwise it adds the cloud with att and passes the new object id out through
    ''' obj_guid.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            'Check to see if there is geometry to bake
            If m_value Is Nothing Then Return False
            'Check to see if the geometry is valid or what to do about invalid geometry
            If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject("point cloud") Then
                Return False
            End If

            obj_guid = doc.Objects.Add(m_value, att)
            Return True
    End Function

    ''' <summary>
    ''' The clipping box is the same accurate bounding box used elsewhere, or Empty when there is no
    ''' cloud.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Nothing is drawn in the mesh pass; all preview drawing happens in DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing Then Return

      If m_display Is Nothing Then
        ' Built once and then reused until ClearCaches runs. Hidden points are skipped, and when
        ' the cloud stores colors each point gets its own color as both fill and stroke.
        m_display = DisplayPointSet.Create(Value.Where(Function(w) Not w.Hidden).Select(Function(x)
                                                                                             Dim item As New DisplayPoint(x.Location)
                                                                                             If m_value.ContainsColors Then
                                                                                               item = item.WithAttributes(New DisplayPointAttributes() With {
                                                                                                 .FillColor = x.Color,
                                                                                                 .StrokeColor = x.Color
                                                                                                })
                                                                                             End If

                                                                                             Return item
                                                                                           End Function))
      End If
      ' Base style is a black circle 8 UI-scaled units across with no stroke.
      Dim fillAttributes As New DisplayPointAttributes With {
              .PointStyle = PointStyle.Circle,
              .FillColor = Color.Black,
              .Diameter = GH_GraphicsUtil.UiScale * 8.0F,
              .StrokeWidth = 0F
          }
      Dim outlineAttributes As DisplayPointAttributes
      ' A colored cloud drawn at thickness 1 or less gets default outline attributes. Any thicker
      ' preview, or an uncolored cloud, gets a 1-unit outline in args.Color.
      If args.Thickness <= 1 AndAlso m_value.ContainsColors Then
        outlineAttributes = New DisplayPointAttributes()
      Else
        outlineAttributes = New DisplayPointAttributes With {
            .StrokeColor = args.Color,
            .StrokeWidth = GH_GraphicsUtil.UiScale * 1.0F
        }
      End If
                
      If m_display IsNot Nothing Then args.Pipeline.DrawPoints(m_display, fillAttributes, outlineAttributes)
    End Sub

        ''' <summary>
        ''' Cached preview point set, created on demand by DrawViewportWires and disposed by
        ''' ClearCaches.
        ''' </summary>
        Private m_display As DisplayPointSet
#End Region

    End Class

End Namespace
