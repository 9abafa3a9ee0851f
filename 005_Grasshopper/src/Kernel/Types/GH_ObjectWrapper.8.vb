' Wraps an arbitrary object as generic goo so data with no dedicated type can still travel through
' Grasshopper. Casting, validity, baking and preview all look at the single m_value: when it is
' itself goo or supports baking or preview, the call is forwarded to it, otherwise a neutral
' answer comes back. Read rebuilds m_value from the first stored item, turning serialised
' primitives into matching goo types. The private proxy gives the editor a read-only view that
' shows the text but cannot take edits.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports System.Reflection

Namespace Grasshopper.Kernel.Types
  Public Class GH_ObjectWrapper
    Inherits GH_Goo(Of Object)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData


#Region "Construction"
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Passing Nothing returns before m_value is touched.
    ''' </summary>
    Public Sub New(obj As Object)
      If obj Is Nothing Then
        Return
      End If
      ' Another wrapper is unwrapped one level so wrappers do not nest; the new wrapper then
      ' refers to the same inner object, not a copy.
      If TypeOf obj Is GH_ObjectWrapper Then
        m_value = CType(obj, GH_ObjectWrapper).m_value
        Return
      End If
      m_value = obj
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateObject()
    End Function

    Public Function DuplicateObject() As GH_ObjectWrapper
      ' An empty wrapper duplicates to a new empty one.
      If m_value Is Nothing Then
        Return New GH_ObjectWrapper()
      End If
      ' Goo contents are copied through their own Duplicate; any other object is shared by
      ' reference between the original and the duplicate, so changing it affects both.
      If TypeOf m_value Is IGH_Goo Then
        Return New GH_ObjectWrapper(DirectCast(m_value, IGH_Goo).Duplicate())
      End If
      Return New GH_ObjectWrapper(m_value)
    End Function

#End Region

#Region "Proxies"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_GenericProxy(Me)
    End Function

#End Region

#Region "Casting"
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' GH_Convert.ToGoo is tried first so recognised values are stored as their proper goo type
      ' and later use its casts and validity; anything it cannot convert is stored raw, so this
      ' cast never reports failure.
      Dim goo As IGH_Goo = GH_Convert.ToGoo(source)

      If goo IsNot Nothing Then
        m_value = goo
      Else
        m_value = source
      End If

      Return True
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then Return False

      ' Goo contents decide the cast themselves; only plain objects reach the direct type check
      ' below.
      Dim goo As IGH_Goo = TryCast(m_value, IGH_Goo)
      If goo IsNot Nothing Then
        Return goo.CastTo(target)
      End If

      ' Succeeds when T is the stored runtime type or one of its base types or interfaces; no
      ' value conversion is attempted, so a stored Integer does not cast to Double.
      If GetType(T).IsAssignableFrom(m_value.GetType()) Then
        target = CType(m_value, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "ScriptVariable"
    Public Overrides Function ScriptVariable() As Object
      ' The base result is searched by reflection for a public parameterless ShallowDuplicate
      ' method; when one is found and returns something, that copy is handed to the script in
      ' place of the stored object.
      Dim obj As Object = MyBase.ScriptVariable()
      If obj IsNot Nothing Then
        Dim methodInfo As MethodInfo = obj.[GetType]().GetMethod("ShallowDuplicate", BindingFlags.[Public])
        If methodInfo IsNot Nothing AndAlso methodInfo.GetParameters().Length = 0 Then
          Dim obj2 As Object = methodInfo.Invoke(obj, Nothing)
          If obj2 IsNot Nothing Then Return obj2
        End If
      End If

      Return obj
    End Function
#End Region

#Region "Methods"
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Baking is delegated only when the wrapped object can bake itself; otherwise False reports
      ' nothing was added and obj_guid is left as passed in.
      If m_value Is Nothing Then Return False
      If Not (TypeOf m_value Is IGH_BakeAwareData) Then
        Return False
      End If
      Return DirectCast(m_value, IGH_BakeAwareData).BakeGeometry(doc, att, obj_guid)
    End Function


    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' A value that cannot be previewed contributes BoundingBox.Empty.
        If m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty
        If Not (TypeOf m_value Is IGH_PreviewData) Then
          Return Rhino.Geometry.BoundingBox.Empty
        End If
        Return DirectCast(m_value, IGH_PreviewData).ClippingBox
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Empty or non-previewable content draws nothing; the wire pass below follows the same rule.
      If m_value Is Nothing OrElse Not (TypeOf m_value Is IGH_PreviewData) Then
        Return
      End If
      DirectCast(m_value, IGH_PreviewData).DrawViewportMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing OrElse Not (TypeOf m_value Is IGH_PreviewData) Then
        Return
      End If
      DirectCast(m_value, IGH_PreviewData).DrawViewportWires(args)
    End Sub
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' An empty wrapper is invalid, goo contents answer for themselves, and any other non-null
        ' object counts as valid.
        If m_value Is Nothing Then Return False
        If TypeOf m_value Is IGH_Goo Then
          Return DirectCast(m_value, IGH_Goo).IsValid
        End If
        Return True
      End Get
    End Property

    Public Overrides Function ToString() As String
      If m_value Is Nothing Then
        ' Empty wrappers display as "Null" rather than as blank text.
        Return "Null"
      End If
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

#Region "I/O"

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Cleared first so a read that finds no usable item leaves the wrapper empty rather than
      ' holding the previous value.
      m_value = Nothing

      ' A record with no items stands for a stored empty wrapper and counts as success.
      If reader.ItemCount = 0 Then
        Return True
      End If

      Dim item As GH_Item
      For Each item In reader.Items
        ' Items named null_string are skipped; the first other item alone determines the value,
        ' since each branch below returns.
        If item.Name = "null_string" Then Continue For

        Select Case item.Type
          Case GH_Types.gh_bool
          m_value = New GH_Boolean(item._bool)
          Return True

          Case GH_Types.gh_byte
          ' Bytes widen to an integer value.
          m_value = New GH_Integer(CInt(item._byte))
          Return True

          Case GH_Types.gh_int32
          m_value = New GH_Integer(item._int32)
          Return True

          Case GH_Types.gh_int64
          ' Int64 values become Doubles, so those above 2^53 lose precision: 2^53 + 1 reads back
          ' as 2^53.
          m_value = New GH_Number(CDbl(item._int64))
          Return True

          Case GH_Types.gh_single
          m_value = New GH_Number(CDbl(item._single))
          Return True

          Case GH_Types.gh_double
          m_value = New GH_Number(item._double)
          Return True

          Case GH_Types.gh_decimal
          m_value = New GH_Number(CDbl(item._decimal))
          Return True

          Case GH_Types.gh_date
          m_value = New GH_Time(item._date)
          Return True

          Case GH_Types.gh_guid
          m_value = New GH_Guid(item._guid)
          Return True

          Case GH_Types.gh_string
          m_value = New GH_String(item._string)
          Return True

          Case GH_Types.gh_version
          ' Version values are kept as their text form.
          m_value = New GH_String(item._version.ToString())
          Return True

          Case GH_Types.gh_drawing_color
          m_value = New GH_Colour(item._drawing_color)
          Return True

          Case GH_Types.gh_drawing_point
          ' Two-dimensional drawing points and sizes are placed in the XY plane with zero Z.
          m_value = New GH_Point(New Rhino.Geometry.Point3d(item._drawing_point.X, item._drawing_point.Y, 0.0))
          Return True

          Case GH_Types.gh_drawing_pointf
          m_value = New GH_Point(New Rhino.Geometry.Point3d(item._drawing_pointf.X, item._drawing_pointf.Y, 0.0))
          Return True

          Case GH_Types.gh_drawing_rectangle
            ' Rectangle items have no goo counterpart here, so the read fails and m_value stays
            ' Nothing.
            Return False

          Case GH_Types.gh_drawing_rectanglef
            Return False

          Case GH_Types.gh_drawing_size
          m_value = New GH_Vector(New Rhino.Geometry.Vector3d(item._drawing_size.Width, item._drawing_size.Height, 0.0))
          Return True

          Case GH_Types.gh_drawing_sizef
          m_value = New GH_Vector(New Rhino.Geometry.Vector3d(item._drawing_sizef.Width, item._drawing_sizef.Height, 0.0))
          Return True

          Case GH_Types.gh_interval1d
          m_value = New GH_Interval(New Rhino.Geometry.Interval(item._interval1d.a, item._interval1d.b))
          Return True

          Case GH_Types.gh_interval2d
          m_value = New GH_Interval2D(New UVInterval( _
                  New Rhino.Geometry.Interval(item._interval2d.u.a, item._interval2d.u.b), _
                  New Rhino.Geometry.Interval(item._interval2d.v.a, item._interval2d.v.b)))
          Return True

          Case GH_Types.gh_point2d
          m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point2d.x, item._point2d.y, 0.0))
          Return True

          Case GH_Types.gh_point3d
          m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point3d.x, item._point3d.y, item._point3d.z))
          Return True

          Case GH_Types.gh_point4d
          ' The w coordinate is dropped and x, y, z are used unchanged, without dividing by w.
          m_value = New GH_Point(New Rhino.Geometry.Point3d(item._point4d.x, item._point4d.y, item._point4d.z))
          Return True

          Case GH_Types.gh_line
          m_value = New GH_Line(New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(item._line.A.x, item._line.A.y, item._line.A.z), New Rhino.Geometry.Point3d(item._line.B.x, item._line.B.y, item._line.B.z)))
          Return True

          Case GH_Types.gh_boundingbox
            Return False

          Case GH_Types.unset
            Return False

          Case Else
            Return False

        End Select
      Next

      ' Reached only when every item was named null_string, which reports failure.
      Return False
    End Function

#End Region

#Region "Proxy"
    ''' <summary>
    ''' Read-only proxy for the editor: it shows the wrapped value's text but accepts no typed
    ''' input.
    ''' </summary>
    Private Class GH_GenericProxy
      Implements IGH_GooProxy

      Public Sub New(wrapper As GH_ObjectWrapper)
        m_data = wrapper
      End Sub

#Region "Wrapped"
      Private m_data As GH_ObjectWrapper

      Public ReadOnly Property ProxyOwner() As IGH_Goo Implements IGH_GooProxy.ProxyOwner
        Get
          Return m_data
        End Get
      End Property

      Public ReadOnly Property Valid() As Boolean Implements IGH_GooProxy.Valid
        Get
          ' Mirrors the wrapper's IsValid so the editor can mark empty or invalid content.
          If m_data Is Nothing Then Return False
          Return m_data.IsValid
        End Get
      End Property
#End Region

#Region "Methods"
      Public Function FormatInstance() As String Implements IGH_GooProxy.FormatInstance
        If m_data Is Nothing Then Return "null"
        Return m_data.ToString()
      End Function

      Public Function FromString(ByVal [in] As String) As Boolean Implements IGH_GooProxy.FromString
        ' Text cannot be turned back into an arbitrary object, so editing fails, matching
        ' IsParsable.
        Return False
      End Function

      Public ReadOnly Property IsParsable() As Boolean Implements IGH_GooProxy.IsParsable
        Get
          Return False
        End Get
      End Property

      Public Function MutateString(ByVal [in] As String) As String Implements IGH_GooProxy.MutateString
        ' Returns the input untouched because no parsing rules apply.
        Return [in]
      End Function

      ''' <summary>
      ''' No user text is kept: the getter gives Nothing and assignments are discarded.
      ''' </summary>
      Public Property UserString() As String Implements IGH_GooProxy.UserString
        Get
          Return Nothing
        End Get
        Set(value As String)

        End Set
      End Property

      Public Sub Construct() Implements IGH_GooProxy.Construct

      End Sub
#End Region

    End Class
#End Region

  End Class
End Namespace
