' Wraps an arbitrary object as Grasshopper goo so that data of any type can flow through generic
' parameters. Input is first offered to GH_Convert.ToGoo and stored as goo when that succeeds;
' otherwise the raw object is kept. Casting, validity, baking and previewing go to the wrapped
' value when it implements the matching interface; otherwise they report failure or an unset box.
' Reading restores a single primitive item from a GH_IO reader into the nearest goo type. A
' private proxy exposes the wrapper read-only to the data editors.
Imports System.Drawing
Imports System.Reflection

Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports GH_IO.Types

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Rhino.Runtime
Imports Rhino.Display

Namespace Grasshopper.Kernel.Types
  Public Class GH_ObjectWrapper
    Inherits GH_Goo(Of Object)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData

#Region "System"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Passing another GH_ObjectWrapper copies its inner value, so one wrapper never nests inside
    ''' another; Nothing leaves the value unset.
    ''' </summary>
    Public Sub New(ByVal obj As Object)
      If (obj Is Nothing) Then Return
      If (TypeOf obj Is GH_ObjectWrapper) Then
        m_value = DirectCast(obj, GH_ObjectWrapper).m_value
      Else
        m_value = obj
      End If
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateObject()
    End Function

    ''' <summary>
    ''' Goo values are duplicated through their own Duplicate. Any other value is passed as it is,
    ''' so a reference-type value ends up shared by both wrappers. An empty wrapper duplicates to a
    ''' new empty one.
    ''' </summary>
    Public Function DuplicateObject() As GH_ObjectWrapper
      If (m_value Is Nothing) Then Return New GH_ObjectWrapper

      If (TypeOf m_value Is IGH_Goo) Then
        Return New GH_ObjectWrapper(DirectCast(m_value, IGH_Goo).Duplicate())
      Else
        Return New GH_ObjectWrapper(m_value)
      End If
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_GenericProxy(Me)
    End Function
#End Region

#Region "Input & Casting"
    ''' <summary>
    ''' Never rejects input: a source that ToGoo can convert is stored as goo, and anything else,
    ''' Nothing included, is stored unchanged, so this always returns True.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim wrapped As IGH_Goo = GH_Convert.ToGoo(source)
      If wrapped IsNot Nothing Then
        m_value = wrapped
      Else
        m_value = source
      End If
      Return True
    End Function

    ''' <summary>
    ''' Only a wrapped goo value can cast, and the request is forwarded to its CastTo. A null value
    ''' or a plain object returns False and leaves target as it was passed in.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (m_value Is Nothing) Then
        Return False
      End If

      Dim goo As IGH_Goo = TryCast(m_value, IGH_Goo)
      If (goo IsNot Nothing) Then
        Return goo.CastTo(Of T)(target)
      End If

      Return False
    End Function

    ''' <summary>
    ''' Takes the base script value and checks whether its runtime type has a public instance method
    ''' named ShallowDuplicate with no parameters. If so, it calls that method by reflection and
    ''' hands the script the copy. A missing method or a Nothing result falls back to the original
    ''' value.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      Dim v As Object = MyBase.ScriptVariable()

      If v IsNot Nothing Then
        Dim v_type = v.GetType()
        Dim v_mtyp = v_type.GetMethod("ShallowDuplicate", BindingFlags.Public Or BindingFlags.Instance)
        If v_mtyp IsNot Nothing Then
          If v_mtyp.GetParameters().Length = 0 Then
            Dim v_copy = v_mtyp.Invoke(v, Nothing)
            If v_copy IsNot Nothing Then
              Return v_copy
            End If
          End If
        End If
      End If

      Return v
    End Function
#End Region

#Region "Baking and Previewing"
    ''' <summary>
    ''' Baking succeeds only when the wrapped value is itself bake-aware, and its result and object
    ''' id are passed back unchanged. Anything else returns False without touching obj_guid.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (m_value Is Nothing) Then Return False
      If (Not TypeOf m_value Is IGH_BakeAwareData) Then Return False

      Dim bake As IGH_BakeAwareData = DirectCast(m_value, IGH_BakeAwareData)
      Return bake.BakeGeometry(doc, att, obj_guid)
    End Function

    ''' <summary>
    ''' An empty wrapper, or a value that is not IGH_PreviewData, reports BoundingBox.Unset;
    ''' otherwise the wrapped value's own box is returned.
    ''' </summary>
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If (m_value Is Nothing) Then Return BoundingBox.Unset
        If (Not TypeOf m_value Is IGH_PreviewData) Then Return BoundingBox.Unset

        Dim bake As IGH_PreviewData = DirectCast(m_value, IGH_PreviewData)
        Return bake.ClippingBox
      End Get
    End Property
    ''' <summary>
    ''' Drawing is forwarded only to previewable values; all others draw nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal material As Rhino.Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
      If (m_value Is Nothing) Then Return
      If (Not TypeOf m_value Is IGH_PreviewData) Then Return

      Dim bake As IGH_PreviewData = DirectCast(m_value, IGH_PreviewData)
      bake.DrawViewportMeshes(vp, pl, material)
    End Sub

    Public Sub DrawViewportWires(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
      If (m_value Is Nothing) Then Return
      If (Not TypeOf m_value Is IGH_PreviewData) Then Return

      Dim bake As IGH_PreviewData = DirectCast(m_value, IGH_PreviewData)
      bake.DrawViewportWires(vp, pl, color, thickness)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' A null value is invalid, goo reports its own validity, and any other non-null object counts
    ''' as valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        If (TypeOf m_value Is IGH_Goo) Then Return DirectCast(m_value, IGH_Goo).IsValid
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Shows Null for an empty wrapper, and otherwise the wrapped value's own text.
    ''' </summary>
    Public Overrides Function ToString() As String
      If (m_value Is Nothing) Then Return "Null"
      Return m_value.ToString()
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Generic goo"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Goo"
      End Get
    End Property
#End Region

#Region "IO"
    ''' <summary>
    ''' Clears the value, converts the first item not named null_string into a goo type and returns
    ''' True, so later items are never read. Zero items give True with no value, while a reader
    ''' whose items are all named null_string ends the loop and returns False. Some conversions
    ''' change kind: a byte becomes GH_Integer, an int64 becomes GH_Number, a version becomes its
    ''' string, and a 2D size of 3 by 4 becomes the vector (3,4,0).
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_value = Nothing
      If (reader.ItemCount = 0) Then Return True
      For Each item As GH_IO.Types.GH_Item In reader.Items
        ' Items with this name are passed over without being converted.
        If (item.Name = "null_string") Then Continue For
        Select Case item.Type
          Case GH_Types.gh_bool
            Me.m_value = New GH_Boolean(item._bool)
          Case GH_Types.gh_byte
            Me.m_value = New GH_Integer(item._byte)
          Case GH_Types.gh_int32
            Me.m_value = New GH_Integer(item._int32)
          Case GH_Types.gh_int64
            Me.m_value = New GH_Number(item._int64)
          Case GH_Types.gh_single
            Me.m_value = New GH_Number(item._single)
          Case GH_Types.gh_double
            Me.m_value = New GH_Number(item._double)
          Case GH_Types.gh_decimal
            Me.m_value = New GH_Number(item._decimal)
          Case GH_Types.gh_DateTime
            Me.m_value = New GH_Time(item._date)
          Case GH_Types.gh_Guid
            Me.m_value = New GH_Guid(item._guid)
          Case GH_Types.gh_string
            Me.m_value = New GH_String(item._string)
          Case GH_Types.gh_version
            Me.m_value = New GH_String(item._version.ToString())
          Case GH_Types.gh_drawing_color
            Me.m_value = New GH_Colour(item._drawing_color)
          ' Drawing points and 2D points gain a zero Z, while the 4D point further down keeps x, y
          ' and z and drops its fourth coordinate.
          Case GH_Types.gh_drawing_point
            Me.m_value = New GH_Point(New Rhino.Geometry.Point3d(item._drawing_point.X, item._drawing_point.Y, 0.0))
          Case GH_Types.gh_drawing_pointf
            Me.m_value = New GH_Point(New Rhino.Geometry.Point3d(item._drawing_pointf.X, item._drawing_pointf.Y, 0.0))
          ' This type, and the others marked the same way below, end the read with False and leave
          ' the value Nothing.
          Case GH_Types.gh_drawing_rectangle
            Return False '(Not supported)
          Case GH_Types.gh_drawing_rectanglef
            Return False '(Not supported)
          Case GH_Types.gh_drawing_size
            Me.m_value = New GH_Vector(New Rhino.Geometry.Vector3d(item._drawing_size.Width, item._drawing_size.Height, 0.0))
          Case GH_Types.gh_drawing_sizef
            Me.m_value = New GH_Vector(New Rhino.Geometry.Vector3d(item._drawing_sizef.Width, item._drawing_sizef.Height, 0.0))
          Case GH_Types.gh_interval1d
            Me.m_value = New GH_Interval(New Interval(item._interval1d.a, item._interval1d.b))
          Case GH_Types.gh_interval2d
            Me.m_value = New GH_Interval2D(New UVInterval(New Interval(item._interval2d.u.a, item._interval2d.u.b), New Interval(item._interval2d.v.a, item._interval2d.v.b)))
          Case GH_Types.gh_point2d
            Me.m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point2d.x, item._point2d.y, 0.0))
          Case GH_Types.gh_point3d
            Me.m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point3d.x, item._point3d.y, item._point3d.z))
          Case GH_Types.gh_point4d
            Me.m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point4d.x, item._point4d.y, item._point4d.z))
          Case GH_Types.gh_line
            Me.m_value = New GH_Line(New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(item._line.A.x, item._line.A.y, item._line.A.z), New Rhino.Geometry.Point3d(item._line.B.x, item._line.B.y, item._line.B.z)))
          Case GH_Types.gh_plane
            Return False '(Not supported)
          Case GH_Types.gh_null
            Return False '(Not supported)
          Case Else
            Return False
        End Select
        Return True
      Next
      Return False
    End Function
#End Region

#Region "Proxy"
    ''' <summary>
    ''' Read-only proxy for the editors: it shows the wrapper's text and validity but cannot parse
    ''' input. FromString always fails, MutateString returns its input unchanged and UserString
    ''' ignores writes.
    ''' </summary>
    Private Class GH_GenericProxy
      Implements IGH_GooProxy

      Public Sub New(ByVal wrapper As GH_ObjectWrapper)
        m_data = wrapper
      End Sub

      Public Function FormatInstance() As String Implements IGH_GooProxy.FormatInstance
        If (m_data Is Nothing) Then Return "null"
        Return m_data.ToString()
      End Function

      Public Function FromString(ByVal [in] As String) As Boolean Implements IGH_GooProxy.FromString
        Return False
      End Function

      Public ReadOnly Property IsParsable() As Boolean Implements IGH_GooProxy.IsParsable
        Get
          Return False
        End Get
      End Property

      Public Function MutateString(ByVal [in] As String) As String Implements IGH_GooProxy.MutateString
        Return [in]
      End Function

      Public Property UserString() As String Implements IGH_GooProxy.UserString
        Get
          Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
      End Property

      Public ReadOnly Property Valid() As Boolean Implements IGH_GooProxy.Valid
        Get
          If (m_data Is Nothing) Then Return False
          Return m_data.IsValid
        End Get
      End Property

      ''' <summary>
      ''' Set once in the constructor; this is the wrapper the proxy describes and returns as its
      ''' owner.
      ''' </summary>
      Private ReadOnly m_data As GH_ObjectWrapper
      Public ReadOnly Property ProxyOwner() As IGH_Goo Implements IGH_GooProxy.ProxyOwner
        Get
          Return m_data
        End Get
      End Property
    End Class
#End Region
  End Class
End Namespace
