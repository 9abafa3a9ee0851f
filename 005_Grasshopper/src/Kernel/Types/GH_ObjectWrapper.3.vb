' Wraps an arbitrary object so it can travel through Grasshopper as goo. The value lives in the
' inherited m_value. When that value is itself goo, validity, casting, baking and previewing are
' forwarded to it; otherwise simple type checks decide what is possible. Duplication copies goo
' content through its own Duplicate and shares other objects. Reading from a file rebuilds m_value
' from the first recognised stored item as a native goo type, and a private proxy shows the
' wrapper in the interface as a read-only, non-parsable value.
Imports System.Reflection

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Treat an object as goo. This class is used to wrap objects that Grasshopper cannot handle directly.
  ''' </summary>
  Public Class GH_ObjectWrapper
    Inherits GH_Goo(Of Object)
    Implements IGH_BakeAwareData, IGH_PreviewData

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Passing another wrapper takes its inner value instead of nesting one wrapper inside another;
    ''' a null argument leaves m_value as Nothing.
    ''' </summary>
    Public Sub New(obj As Object)
      If obj Is Nothing Then Return
      If TypeOf obj Is GH_ObjectWrapper Then
        m_value = DirectCast(obj, GH_ObjectWrapper).m_value
      Else
        m_value = obj
      End If
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateObject()
    End Function
    ''' <summary>
    ''' An empty wrapper duplicates to an empty wrapper. Goo values are duplicated through their own
    ''' Duplicate, while any other object goes into the new wrapper as the same instance, so
    ''' reference-type values end up shared between the two wrappers.
    ''' </summary>
    Public Function DuplicateObject() As GH_ObjectWrapper
      If m_value Is Nothing Then Return New GH_ObjectWrapper

      If TypeOf m_value Is IGH_Goo Then
        Return New GH_ObjectWrapper(DirectCast(m_value, IGH_Goo).Duplicate)
      Else
        Return New GH_ObjectWrapper(m_value)
      End If
    End Function
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_GenericProxy(Me)
    End Function
    ''' <summary>
    ''' Prefers a native goo form of the source when GH_Convert.ToGoo finds one, and otherwise
    ''' stores the source object itself, so this cast reports success for every input.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim v As IGH_Goo = GH_Convert.ToGoo(source)
      If v IsNot Nothing Then
        m_value = v
      Else
        m_value = source
      End If

      Return True
    End Function
    ''' <summary>
    ''' Goo contents decide the cast themselves. Otherwise the raw object is handed out only when T
    ''' is assignable from its runtime type; for example, a wrapped Rhino Curve casts to T =
    ''' GeometryBase or Object but not to T = Point3d.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then Return False

      Dim goo = TryCast(m_value, IGH_Goo)
      If goo IsNot Nothing Then Return goo.CastTo(Of T)(target)

      If GetType(T).IsAssignableFrom(m_value.GetType) Then
        target = DirectCast(m_value, T)
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Looks up a public instance method named ShallowDuplicate by reflection. If that method takes
    ''' no parameters and returns a non-null object, the copy is handed to scripts; in every other
    ''' case the base script value is returned unchanged.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      Dim obj As Object = MyBase.ScriptVariable()
      If obj IsNot Nothing Then
        Dim t As Type = obj.GetType
        Dim m As MethodInfo = t.GetMethod("ShallowDuplicate", BindingFlags.Public Or BindingFlags.Instance)
        If m IsNot Nothing Then
          Dim p As Integer = m.GetParameters().Length
          If p = 0 Then
            Dim v As Object = m.Invoke(obj, Nothing)
            If v IsNot Nothing Then
              Return v
            End If
          End If
        End If
      End If
      Return obj
    End Function

    ''' <summary>
    ''' Baking succeeds only when the wrapped value can bake itself; a null or non-bakeable value
    ''' returns False without touching obj_guid.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      If Not TypeOf m_value Is IGH_BakeAwareData Then Return False

      Dim bake As IGH_BakeAwareData = DirectCast(m_value, IGH_BakeAwareData)
      Return bake.BakeGeometry(doc, att, obj_guid)
    End Function
    ''' <summary>
    ''' Null or non-previewable contents give an empty box, so they do not enlarge the preview
    ''' bounds.
    ''' </summary>
    ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty
        If Not TypeOf m_value Is IGH_PreviewData Then Return Rhino.Geometry.BoundingBox.Empty

        Dim preview As IGH_PreviewData = DirectCast(m_value, IGH_PreviewData)
        Return preview.ClippingBox
      End Get
    End Property

    ''' <summary>
    ''' Both drawing passes forward to the wrapped value and draw nothing for null or
    ''' non-previewable contents.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If m_value Is Nothing Then Return
      If Not TypeOf m_value Is IGH_PreviewData Then Return

      Dim preview As IGH_PreviewData = DirectCast(m_value, IGH_PreviewData)
      preview.DrawViewportMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing Then Return
      If Not TypeOf m_value Is IGH_PreviewData Then Return

      Dim preview As IGH_PreviewData = DirectCast(m_value, IGH_PreviewData)
      preview.DrawViewportWires(args)
    End Sub

    ''' <summary>
    ''' Null is invalid, goo reports its own validity, and any other non-null object counts as
    ''' valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        If TypeOf m_value Is IGH_Goo Then Return DirectCast(m_value, IGH_Goo).IsValid

        Return True
      End Get
    End Property
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return "Null"
      Return m_value.ToString
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Generic goo"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Goo"
      End Get
    End Property

    ''' <summary>
    ''' m_value is cleared first, so a failed read leaves the wrapper empty; a chunk with no items
    ''' reads successfully as an empty wrapper.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_value = Nothing

      If reader.ItemCount = 0 Then Return True
      For Each item In reader.Items
        ' Items with this name are skipped, so the loop moves on to the next stored item.
        If item.Name = "null_string" Then
          'Special case for empty strings
          Continue For
        End If

        ' Each stored primitive maps to the nearest native goo. Bytes and 32-bit integers become
        ' GH_Integer, while 64-bit integers, singles, doubles and decimals become GH_Number.
        ' Drawing points and sizes get z = 0, and a 4D point keeps only x, y and z, so (1, 2, 3,
        ' 4) becomes the point (1, 2, 3). Versions are kept as their string form.
        Select Case item.Type
          Case GH_IO.Types.GH_Types.gh_byte
            m_value = New GH_Integer(item._byte)
          Case GH_IO.Types.GH_Types.gh_int32
            m_value = New GH_Integer(item._int32)
          Case GH_IO.Types.GH_Types.gh_bool
            m_value = New GH_Boolean(item._bool)
          Case GH_IO.Types.GH_Types.gh_drawing_color
            m_value = New GH_Colour(item._drawing_color)
          Case GH_IO.Types.GH_Types.gh_drawing_point
            m_value = New GH_Point(New Rhino.Geometry.Point3d(item._drawing_point.X, item._drawing_point.Y, 0.0))
          Case GH_IO.Types.GH_Types.gh_drawing_pointf
            m_value = New GH_Point(New Rhino.Geometry.Point3d(item._drawing_pointf.X, item._drawing_pointf.Y, 0.0))
          ' Rectangles, bounding boxes, unset and unlisted types have no mapping and fail the
          ' read.
          Case GH_IO.Types.GH_Types.gh_drawing_rectangle
            Return False
          Case GH_IO.Types.GH_Types.gh_drawing_rectanglef
            Return False
          Case GH_IO.Types.GH_Types.gh_drawing_size
            m_value = New GH_Vector(New Rhino.Geometry.Vector3d(item._drawing_size.Width, item._drawing_size.Height, 0.0))
          Case GH_IO.Types.GH_Types.gh_drawing_sizef
            m_value = New GH_Vector(New Rhino.Geometry.Vector3d(item._drawing_sizef.Width, item._drawing_sizef.Height, 0.0))
          Case GH_IO.Types.GH_Types.gh_guid
            m_value = New GH_Guid(item._guid)
          Case GH_IO.Types.GH_Types.gh_int64
            m_value = New GH_Number(item._int64)
          Case GH_IO.Types.GH_Types.gh_single
            m_value = New GH_Number(item._single)
          Case GH_IO.Types.GH_Types.gh_double
            m_value = New GH_Number(item._double)
          Case GH_IO.Types.GH_Types.gh_decimal
            m_value = New GH_Number(Convert.ToDouble(item._decimal))
          Case GH_IO.Types.GH_Types.gh_version
            m_value = New GH_String(item._version.ToString())
          Case GH_IO.Types.GH_Types.gh_string
            m_value = New GH_String(item._string)
          Case GH_IO.Types.GH_Types.gh_date
            m_value = New GH_Time(item._date)
          Case GH_IO.Types.GH_Types.gh_point2d
            m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point2d.x, item._point2d.y, 0.0))
          Case GH_IO.Types.GH_Types.gh_point3d
            m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point3d.x, item._point3d.y, item._point3d.z))
          Case GH_IO.Types.GH_Types.gh_point4d
            m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point4d.x, item._point4d.y, item._point4d.z))
          Case GH_IO.Types.GH_Types.gh_interval1d
            m_value = New GH_Interval(New Rhino.Geometry.Interval(item._interval1d.a, item._interval1d.b))
          Case GH_IO.Types.GH_Types.gh_interval2d
            m_value = New GH_Interval2D(New UVInterval(New Rhino.Geometry.Interval(item._interval2d.u.a, item._interval2d.u.b),
                                                       New Rhino.Geometry.Interval(item._interval2d.v.a, item._interval2d.v.b)))
          Case GH_IO.Types.GH_Types.gh_line
            m_value = New GH_Line(New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(item._line.A.x, item._line.A.y, item._line.A.z),
                                                          New Rhino.Geometry.Point3d(item._line.B.x, item._line.B.y, item._line.B.z)))
          Case GH_IO.Types.GH_Types.gh_boundingbox
            Return False
          Case GH_IO.Types.GH_Types.unset
            Return False

          Case Else
            Return False
        End Select

        ' The read ends after the first item that is not skipped, so any later items are ignored.
        Return True
      Next
      ' Reached only when every item was skipped by name; this counts as failure, with m_value
      ' still Nothing.
      Return False

    End Function

    ''' <summary>
    ''' Proxy the interface uses for a wrapper: it can format and validate the wrapped value but
    ''' cannot parse or construct one.
    ''' </summary>
    Private Class GH_GenericProxy
      Implements IGH_GooProxy

      Public Sub New(wrapper As GH_ObjectWrapper)
        m_data = wrapper
      End Sub
      Private m_data As GH_ObjectWrapper

      Public ReadOnly Property ProxyOwner As IGH_Goo Implements IGH_GooProxy.ProxyOwner
        Get
          Return m_data
        End Get
      End Property
      Public ReadOnly Property Valid As Boolean Implements IGH_GooProxy.Valid
        Get
          If m_data Is Nothing Then Return False
          Return m_data.IsValid
        End Get
      End Property

      Public Function FormatInstance() As String Implements IGH_GooProxy.FormatInstance
        If m_data Is Nothing Then Return "null"
        Return m_data.ToString
      End Function
      ''' <summary>
      ''' String input is never parsed. Together with IsParsable returning False, a MutateString
      ''' that passes input through unchanged and a UserString that ignores assignments, no text is
      ''' ever turned into a value here.
      ''' </summary>
      Public Function FromString([in] As String) As Boolean Implements IGH_GooProxy.FromString
        Return False
      End Function

      Public ReadOnly Property IsParsable As Boolean Implements IGH_GooProxy.IsParsable
        Get
          Return False
        End Get
      End Property
      Public Function MutateString([in] As String) As String Implements IGH_GooProxy.MutateString
        Return [in]
      End Function
      Public Property UserString As String Implements IGH_GooProxy.UserString
        Get
          Return Nothing
        End Get
        Set(value As String)
          Return
        End Set
      End Property

      Public Sub Construct() Implements IGH_GooProxy.Construct
        Return
      End Sub
    End Class
  End Class

End Namespace
