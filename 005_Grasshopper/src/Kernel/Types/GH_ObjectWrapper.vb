' Wraps an arbitrary object as generic goo, so values without a dedicated Grasshopper type can
' still be passed between components. Everything works off the one inherited m_value: casting,
' validity, baking and previewing defer to it whenever it is goo or implements the matching
' interface, and otherwise give a neutral result. Read restores m_value from the first meaningful
' stored item by mapping serialised primitives to their goo types, and the nested proxy exposes a
' read-only text view for the editor. Option Strict On requires every narrowing conversion below
' to be written out.
Option Strict On

Imports System
Imports System.Reflection
Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Provides a generic goo class that wraps up any type of data that can be "cast to goo".
  ''' </summary>
  Public Class GH_ObjectWrapper
    Inherits GH_Goo(Of Object)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Wrapping a wrapper copies its inner reference instead of nesting; Nothing returns early and
    ''' leaves m_value untouched.
    ''' </summary>
    Public Sub New(obj As Object)
      If (obj Is Nothing) Then Return

      If (TypeOf obj Is GH_ObjectWrapper) Then
        Me.m_value = CType(obj, GH_ObjectWrapper).m_value
      Else
        Me.m_value = obj
      End If
    End Sub
#End Region

#Region "Public Methods"
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateObject()
    End Function
    ''' <summary>
    ''' Goo contents get their own Duplicate, Nothing gives an empty wrapper, and other objects are
    ''' shared by reference, so both wrappers then point to the same instance.
    ''' </summary>
    Overloads Function DuplicateObject() As GH_ObjectWrapper
      If (Me.m_value Is Nothing) Then _
        Return New GH_ObjectWrapper()

      If (TypeOf (Me.m_value) Is IGH_Goo) Then
        Return New GH_ObjectWrapper(DirectCast(Me.m_value, IGH_Goo).Duplicate())
      End If

      Return New GH_ObjectWrapper(Me.m_value)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_GenericProxy(Me)
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Recognised values are converted to goo so later casts and validity checks can use that
      ' type's logic; unrecognised ones are stored as they are, so this always returns True.
      Dim goo As IGH_Goo = GH_Convert.ToGoo(source)
      If (goo IsNot Nothing) Then
        m_value = goo
        Return True
      End If

      m_value = source
      Return True
    End Function
    ''' <summary>
    ''' Goo contents handle the cast themselves; plain objects cast only when Q is their runtime
    ''' type or a base or interface of it, through DirectCast with no value conversion. A stored
    ''' String casts to Object but not to Integer.
    ''' </summary>
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      If (m_value Is Nothing) Then Return False

      Dim goo As IGH_Goo = TryCast(m_value, IGH_Goo)
      If (goo IsNot Nothing) Then Return goo.CastTo(Of Q)(target)

      If (GetType(Q).IsAssignableFrom(m_value.GetType())) Then
        target = DirectCast(m_value, Q)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      Dim obj As Object = MyBase.ScriptVariable()
      If (obj IsNot Nothing) Then
        Dim info As Type = obj.GetType()
        ' Looks up a public instance ShallowDuplicate with no parameters on the base script value;
        ' when it exists and returns a non-null result, the script receives that copy instead of
        ' the stored object.
        Dim method As MethodInfo = info.GetMethod("ShallowDuplicate", BindingFlags.[Public] Or BindingFlags.Instance)
        If ((method IsNot Nothing) AndAlso (method.GetParameters().Length = 0)) Then
          Dim dup As Object = method.Invoke(obj, Nothing)
          If (dup IsNot Nothing) Then Return dup
        End If
      End If
      Return obj 'fallback
    End Function

#End Region

#Region "IGH_BakeAwareElement Functions"
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Only content that implements baking is baked; otherwise False comes back and obj_guid is
      ' untouched.
      If Me.m_value Is Nothing Then Return False
      If Not (TypeOf (Me.m_value) Is IGH_BakeAwareData) Then Return False

      Dim baker As IGH_BakeAwareData = DirectCast(Me.m_value, IGH_BakeAwareData)
      Return baker.BakeGeometry(doc, att, obj_guid)
    End Function

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Non-previewable content reports BoundingBox.Empty.
        If Me.m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty
        If Not (TypeOf (Me.m_value) Is IGH_PreviewData) Then Return Rhino.Geometry.BoundingBox.Empty

        Dim prev As IGH_PreviewData = DirectCast(Me.m_value, IGH_PreviewData)
        Return prev.ClippingBox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Drawing is skipped for empty or non-previewable content; DrawViewportWires follows the
      ' same guards.
      If Me.m_value Is Nothing Then Return
      If Not (TypeOf (Me.m_value) Is IGH_PreviewData) Then Return

      Dim prev As IGH_PreviewData = DirectCast(Me.m_value, IGH_PreviewData)
      prev.DrawViewportMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.m_value Is Nothing Then Return
      If Not (TypeOf (Me.m_value) Is IGH_PreviewData) Then Return

      Dim prev As IGH_PreviewData = DirectCast(Me.m_value, IGH_PreviewData)
      prev.DrawViewportWires(args)
    End Sub
#End Region

#Region " Basic Properties "
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Nothing is invalid, non-goo objects count as valid, and goo defers to its own check.
        If (Me.m_value Is Nothing) Then Return False
        If (Not (TypeOf (Me.m_value) Is IGH_Goo)) Then Return True
        Return (DirectCast(Me.m_value, IGH_Goo).IsValid)
      End Get
    End Property
    Public Overrides Function ToString() As String
      ' Gives "Null" for an empty wrapper, otherwise the wrapped object's own text.
      If (Me.m_value Is Nothing) Then Return "Null"
      Return Me.m_value.ToString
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
#End Region

#Region " I/O "


    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      ' Reset before reading so the failure paths below leave the wrapper empty.
      Me.m_value = Nothing
      ' No items means an empty wrapper was stored, which is a successful read.
      If reader.ItemCount = 0 Then Return True

      For Each item As GH_IO.Types.GH_Item In reader.Items
        ' The first item not named null_string decides the result: it either maps to a goo value
        ' and reaches Return True, or hits an unsupported type and returns False; later items are
        ' never read.
        If item.Name <> "null_string" Then
          Select Case item.Type
            Case GH_IO.Types.GH_Types.gh_bool
              Me.m_value = New GH_Boolean(item._bool)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_byte
              ' Bytes become integers, while 64-bit integers, singles and decimals become
              ' Double-based numbers, so very large or very fine values can lose precision.
              Me.m_value = New GH_Integer(CType(item._byte, Integer))
              Exit Select

            Case GH_IO.Types.GH_Types.gh_int32
              Me.m_value = New GH_Integer(item._int32)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_int64
              Me.m_value = New GH_Number(CType(item._int64, Double))
              Exit Select

            Case GH_IO.Types.GH_Types.gh_single
              Me.m_value = New GH_Number(CType(item._single, Double))
              Exit Select

            Case GH_IO.Types.GH_Types.gh_double
              Me.m_value = New GH_Number(item._double)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_decimal
              ' Decimal widens implicitly to Double, which Option Strict allows; a Decimal such as
              ' 1.00000000000000000001 arrives as 1.0.
              Me.m_value = New GH_Number(item._decimal)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_datetime
              Me.m_value = New GH_Time(item._date)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_guid
              Me.m_value = New GH_Guid(item._guid)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_string
              Me.m_value = New GH_String(item._string)
              Exit Select

            ' 3D geometric primitive deserialisation
            Case GH_IO.Types.GH_Types.gh_point
              ' Drawing-based points and sizes lie in the XY plane with Z = 0.
              Dim point As New Rhino.Geometry.Point3d(item._drawing_point.X, item._drawing_point.Y, 0)
              Me.m_value = New GH_Point(point)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_point2f
              Dim point As New Rhino.Geometry.Point3d(item._drawing_pointf.X, item._drawing_pointf.Y, 0)
              Me.m_value = New GH_Point(point)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_size
              Dim size As New Rhino.Geometry.Vector3d(item._drawing_size.Width, item._drawing_size.Height, 0)
              Me.m_value = New GH_Vector(size)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_size2f
              Dim size As New Rhino.Geometry.Vector3d(item._drawing_sizef.Width, item._drawing_sizef.Height, 0)
              Me.m_value = New GH_Vector(size)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_rect
              ' Rectangles, planes, triangles, polylines and boxes have no mapping here, so the
              ' read reports failure and m_value stays Nothing.
              Return False

            Case GH_IO.Types.GH_Types.gh_rect2f
              Return False

            Case GH_IO.Types.GH_Types.gh_color
              Me.m_value = New GH_Colour(item._drawing_color)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_point2d
              Dim point As New Rhino.Geometry.Point3d(item._point2d.x, item._point2d.y, 0.0)
              Me.m_value = New GH_Point(point)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_point3d
              Dim point As New Rhino.Geometry.Point3d(item._point3d.x, item._point3d.y, item._point3d.z)
              Me.m_value = New GH_Point(point)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_point4d
              ' Only x, y and z are kept; w is ignored rather than used to divide the coordinates.
              Dim point As New Rhino.Geometry.Point3d(item._point4d.x, item._point4d.y, item._point4d.z)
              Me.m_value = New GH_Point(point)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_interval1d
              Dim interval As New Rhino.Geometry.Interval(item._interval1d.a, item._interval1d.b)
              Me.m_value = New GH_Interval(interval)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_interval2d
              Dim uInt As New Rhino.Geometry.Interval(item._interval2d.u.a, item._interval2d.u.b)
              Dim vInt As New Rhino.Geometry.Interval(item._interval2d.v.a, item._interval2d.v.b)
              Dim domain As New UVInterval(uInt, vInt)
              Me.m_value = New GH_Interval2D(domain)
              Exit Select

            ' 3D aggregate geometry deserialisation
            Case GH_IO.Types.GH_Types.gh_line
              Dim point_A As New Rhino.Geometry.Point3d(item._line.A.x, item._line.A.y, item._line.A.z)
              Dim Point_B As New Rhino.Geometry.Point3d(item._line.B.x, item._line.B.y, item._line.B.z)
              Dim line As New Rhino.Geometry.Line(point_A, Point_B)
              Me.m_value = New GH_Line(line)
              Exit Select

            Case GH_IO.Types.GH_Types.gh_plane
              Return (False)

            Case GH_IO.Types.GH_Types.gh_triangle, GH_IO.Types.GH_Types.gh_polyline, GH_IO.Types.GH_Types.gh_box
              Return (False)

            Case GH_IO.Types.GH_Types.gh_version
              ' Versions are stored as their text form.
              Me.m_value = New GH_String(item._version.ToString)
              Exit Select

            ' Unrecognised item types fail the read.
            Case Else : Return (False)

          End Select

          Return True
        End If
      Next

      ' Reached only when every item is named null_string.
      Return False

    End Function

#End Region

#Region " Proxy "

    ''' <summary>
    ''' Read-only editor proxy: it reports the wrapper's validity and text, names the type for
    ''' display and rejects typed input.
    ''' </summary>
    Private Class GH_GenericProxy
      Implements IGH_GooProxy
      Public Sub New(wrapper As GH_ObjectWrapper)
        Me.m_data = wrapper
      End Sub

      Private ReadOnly m_data As GH_ObjectWrapper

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
        Return m_data.ToString()
      End Function

      Public Function FromString(in_ As String) As Boolean Implements IGH_GooProxy.FromString
        Return (False)
      End Function

      Public ReadOnly Property TypeName As String Implements IGH_GooProxy.TypeName
        Get
          ' Falls back to generic names when no wrapper is attached; otherwise reports the
          ' wrapper's own names.
          If m_data Is Nothing Then Return "Generic"
          Return m_data.TypeName
        End Get
      End Property

      Public ReadOnly Property TypeDescription As String Implements IGH_GooProxy.TypeDescription
        Get
          If m_data Is Nothing Then Return "Generic data"
          Return m_data.TypeDescription
        End Get
      End Property

      Public ReadOnly Property IsParsable As Boolean Implements IGH_GooProxy.IsParsable
        Get
          ' Not parsable, consistent with FromString always failing.
          Return (False)
        End Get
      End Property

      Public Function MutateString(old As String) As String Implements IGH_GooProxy.MutateString
        ' Passes text through unchanged since nothing is parsed.
        Return old
      End Function

      ''' <summary>
      ''' Holds no user text: reads give Nothing and writes are ignored.
      ''' </summary>
      Public Property UserString As String Implements IGH_GooProxy.UserString
        Get
          Return Nothing
        End Get
        Set(value As String)
        End Set
      End Property

      ''' <summary>
      ''' Nothing to build, because the proxy only reflects an existing wrapper.
      ''' </summary>
      Public Sub Construct() Implements IGH_GooProxy.Construct
      End Sub
    End Class

#End Region

  End Class

End Namespace
