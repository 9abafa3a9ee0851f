' Wraps an arbitrary .NET object so it can travel through data trees as goo. Casting in stores goo
' converted by GH_Convert when possible and the raw object otherwise; casting out defers to the
' inner goo or falls back to plain type assignability. Baking, preview, validity and string output
' are forwarded to the inner value when it supports them. Read rebuilds the value as a matching
' goo type from the first usable serialized item. The nested proxy gives editors a read-only,
' non-parsable view.
Imports System
Imports System.Reflection
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Data
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents some semi-unknown .NET Object.
  ''' </summary>
  Public Class GH_ObjectWrapper
    Inherits GH_Goo(Of Object)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal obj As Object)
      MyBase.New()
      ' A null argument leaves Value unset; a wrapper argument is unwrapped one level, so this
      ' constructor never nests one wrapper directly inside another.
      If (obj Is Nothing) Then Return
      If (TypeOf obj Is GH_ObjectWrapper) Then
        Value = DirectCast(obj, GH_ObjectWrapper).Value
      Else
        Value = obj
      End If
    End Sub

#End Region

#Region "NewMembers"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateObject()
    End Function

    Public Function DuplicateObject() As GH_ObjectWrapper
      If (Value Is Nothing) Then Return New GH_ObjectWrapper()
      ' Goo values are duplicated through their own Duplicate; any other value goes into the new
      ' wrapper as the same object reference.
      If (TypeOf Value Is IGH_Goo) Then Return New GH_ObjectWrapper(DirectCast(Value, IGH_Goo).Duplicate())
      Return New GH_ObjectWrapper(Value)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_GenericProxy(Me)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Prefers a goo version of the source so later casts can use goo conversions; when
      ' GH_Convert finds none, the raw source is stored as-is.
      Dim _GooSource As IGH_Goo = GH_Convert.ToGoo(source)
      If (_GooSource Is Nothing) Then
        Value = source
      Else
        Value = _GooSource
      End If
      ' Always reports success, whatever was stored.
      Return True
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (Value Is Nothing) Then Return False

      Dim _SourceGoo As IGH_Goo = TryCast(Value, IGH_Goo)
      ' Inner goo handles the cast itself, and its answer is final; the assignability test below
      ' is not tried for goo.
      If (Not _SourceGoo Is Nothing) Then Return _SourceGoo.CastTo(Of T)(target)

      ' Plain objects only cast to types they already are or derive from; for example, a stored
      ' String casts to Object or String but not to Integer.
      If (GetType(T).IsAssignableFrom(Value.GetType)) Then
        target = DirectCast(Value, T)
        Return True
      End If

      Return False
    End Function

#End Region
    Public Overrides Function ScriptVariable() As Object
      Dim v = MyBase.ScriptVariable
      If v IsNot Nothing Then
        Dim _type = v.GetType()

        ' Reflection looks for a public, parameterless instance method named ShallowDuplicate on
        ' the script value, so scripts get a copy from it, not the stored object.
        Dim _method = _type.GetMethod("ShallowDuplicate", BindingFlags.Public Or BindingFlags.Instance)

        If Not _method Is Nothing AndAlso _method.GetParameters.Length = 0 Then ' 无参 

          Dim _duplicate = _method.Invoke(v, Nothing)

          ' When the method is missing, takes parameters or returns Nothing, the original script
          ' value is returned.
          If Not _duplicate Is Nothing Then Return _duplicate

        End If

      End If
      Return v
    End Function

#Region "Bake Aware Member Implementation"

    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      If (Value Is Nothing) Then Return False
      ' Baking only works if the inner value can bake itself; anything else reports failure.
      If Not (TypeOf Value Is IGH_BakeAwareData) Then Return False
      Dim baker As IGH_BakeAwareData = DirectCast(Value, IGH_BakeAwareData)
      Return baker.BakeGeometry(doc, att, obj_guid)
    End Function

    ReadOnly Property ClippingBox() As BoundingBox Implements Kernel.IGH_PreviewData.ClippingBox
      Get
        If (Value Is Nothing) Then Return BoundingBox.Empty
        ' Values without preview support contribute an empty box, and the draw methods below do
        ' nothing for them.
        If Not (TypeOf Value Is IGH_PreviewData) Then Return BoundingBox.Empty
        Dim preview As IGH_PreviewData = DirectCast(Value, IGH_PreviewData)
        Return preview.ClippingBox
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements Kernel.IGH_PreviewData.DrawViewportMeshes
      If (Value Is Nothing) Then Return
      If Not (TypeOf Value Is IGH_PreviewData) Then Return
      Dim preview As IGH_PreviewData = DirectCast(Value, IGH_PreviewData)
      preview.DrawViewportMeshes(args)
    End Sub

    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements Kernel.IGH_PreviewData.DrawViewportWires
      If (Value Is Nothing) Then Return
      If Not (TypeOf Value Is IGH_PreviewData) Then Return
      Dim preview As IGH_PreviewData = DirectCast(Value, IGH_PreviewData)
      preview.DrawViewportWires(args)
    End Sub

#End Region

#Region "Properties + Methods"

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Nothing is invalid, goo reports its own validity, and any other non-null object counts
        ' as valid.
        If (Value Is Nothing) Then Return False
        If (TypeOf Value Is IGH_Goo) Then Return DirectCast(Value, IGH_Goo).IsValid
        Return True
      End Get
    End Property

    Public Overrides Function ToString() As String
      If (Value Is Nothing) Then Return "Null"
      Return Value.ToString
    End Function

#End Region


#Region "IO"
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "通用goo"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Goo"
      End Get
    End Property

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Value is cleared first, so a reader with no items returns True and leaves the wrapper
      ' empty.
      Value = Nothing
      If reader.ItemCount = 0 Then Return True

      For Each it As GH_Item In reader.Items
        ' Items named null_string are skipped and never decide the result.
        If it.Name = "null_string" Then Continue For

        ' The first remaining item decides the result: each supported serialized type is turned
        ' into the closest goo, such as bytes and int32 into GH_Integer, int64, single and decimal
        ' into GH_Number, and versions into GH_String. For example, a drawing size of 10 by 20
        ' becomes the vector (10,20,0).
        Select Case it.Type

          Case GH_Types.gh_bool
            Value = New GH_Boolean(it._bool)
          Case GH_Types.gh_byte
            Value = New GH_Integer(it._byte)
          Case GH_Types.gh_int32
            Value = New GH_Integer(it._int32)
          Case GH_Types.gh_int64
            Value = New GH_Number(it._int64)
          Case GH_Types.gh_single
            Value = New GH_Number(it._single)
          Case GH_Types.gh_double
            Value = New GH_Number(it._double)
          Case GH_Types.gh_decimal
            Value = New GH_Number(it._decimal)
          Case GH_Types.gh_date
            Value = New GH_Time(it._date)
          Case GH_Types.gh_guid
            Value = New GH_Guid(it._guid)
          Case GH_Types.gh_string
            Value = New GH_String(it._string)
          Case GH_Types.gh_version
            Value = New GH_String(it._version.ToString)

          Case GH_Types.gh_drawing_color
            Value = New GH_Colour(it._drawing_color)
          Case GH_Types.gh_drawing_point
            ' Two-dimensional drawing points and sizes gain a zero z coordinate.
            Value = New GH_Point(New Point3d(it._drawing_point.X, it._drawing_point.Y, 0))
          Case GH_Types.gh_drawing_pointf
            Value = New GH_Point(New Point3d(it._drawing_pointf.X, it._drawing_pointf.Y, 0))
          Case GH_Types.gh_drawing_rectangle
            ' Rectangles, bounding boxes, unset and unknown item types all return False.
            Return False
          Case GH_Types.gh_drawing_rectanglef
            Return False
          Case GH_Types.gh_drawing_size
            Value = New GH_Vector(New Vector3d(it._drawing_size.Width, it._drawing_size.Height, 0))
          Case GH_Types.gh_drawing_sizef
            Value = New GH_Vector(New Vector3d(it._drawing_sizef.Width, it._drawing_sizef.Height, 0))

          Case GH_Types.gh_interval1d
            Value = New GH_Interval(New Interval(it._interval1d.a, it._interval1d.b))
          Case GH_Types.gh_interval2d
            Value = New GH_Interval2D(New UVInterval(New Interval(it._interval2d.u.a, it._interval2d.u.b), _
                                                     New Interval(it._interval2d.v.a, it._interval2d.v.b)))

          Case GH_Types.gh_point2d
            Value = New GH_Point(New Point3d(it._point2d.x, it._point2d.y, 0.0))
          Case GH_Types.gh_point3d
            Value = New GH_Point(New Point3d(it._point3d.x, it._point3d.y, it._point3d.z))
          Case GH_Types.gh_point4d
            ' The fourth coordinate of a point4d is dropped; only x, y and z are kept.
            Value = New GH_Point(New Point3d(it._point4d.x, it._point4d.y, it._point4d.z))

          Case GH_Types.gh_line
            Value = New GH_Line(New Line(New Point3d(it._line.A.x, it._line.A.y, it._line.A.z), New Point3d(it._line.B.x, it._line.B.y, it._line.B.z)))
          Case GH_Types.gh_boundingbox
            Return False


          Case GH_Types.unset
            Return False
          Case Else
            Return False
        End Select

        ' Returns after the first non-skipped item, so any later items are ignored.
        Return True
      Next
      ' Reached only when every item was named null_string; Value then stays Nothing.
      Return False
    End Function
#End Region

#Region "Proxy"
    ''' <summary>
    ''' Read-only proxy over the owning wrapper: validity and display text come from the wrapper,
    ''' and all editing members either do nothing or refuse.
    ''' </summary>
    Private Class GH_GenericProxy
      Implements IGH_GooProxy

      Private m_data As GH_ObjectWrapper

      Sub New(wrapper As GH_ObjectWrapper)
        m_data = wrapper
      End Sub
      Public ReadOnly Property ProxyOwner As IGH_Goo Implements IGH_GooProxy.ProxyOwner
        Get
          Return m_data
        End Get
      End Property
      Public ReadOnly Property Valid As Boolean Implements IGH_GooProxy.Valid
        Get
          If (m_data Is Nothing) Then Return False
          Return m_data.IsValid
        End Get
      End Property
      Public Function FormatInstance() As String Implements IGH_GooProxy.FormatInstance
        If (m_data Is Nothing) Then Return "null"
        Return m_data.ToString
      End Function
      ''' <summary>
      ''' Text input is never parsed, so this always reports failure, matching IsParsable returning
      ''' False.
      ''' </summary>
      Public Function FromString(ByVal [in] As String) As Boolean Implements IGH_GooProxy.FromString
        'do nothing
        Return False
      End Function
      Public ReadOnly Property IsParsable As Boolean Implements IGH_GooProxy.IsParsable
        Get
          Return False
        End Get
      End Property
      Public Function MutateString(ByVal [in] As String) As String Implements IGH_GooProxy.MutateString
        'do nothing
        Return [in]
      End Function
      Public Property UserString As String Implements IGH_GooProxy.UserString
        Get
          ' Always returns Nothing, and assigning a value is ignored.
          Return Nothing 'do nothing
        End Get
        Set(value As String)
          'do nothing
        End Set
      End Property
      Public Sub Construct() Implements IGH_GooProxy.Construct
        'do nothing
      End Sub
    End Class
#End Region

  End Class

End Namespace
