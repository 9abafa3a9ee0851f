' Wraps an object of any type as goo, so values without a dedicated goo type can still travel
' through the data system. CastFrom accepts any non-null object without copying it, and Duplicate
' shares the same object. CastTo unwraps either the stored object itself or, for geometric goo,
' its script variable. Baking follows the same unwrapping path and adds the result to the Rhino
' document when it is GeometryBase. Preview reports an empty box and draws nothing. The nested
' proxy is read-only: it cannot parse text and discards user strings.
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Unreferenced object wrapper.
  ''' </summary>
  Public Class GH_ObjectWrapper
    Inherits GH_Goo(Of Object)
    Implements IGH_BakeAwareData, IGH_PreviewData

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ObjectWrapper"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ObjectWrapper"/> class.
    ''' </summary>
    Public Sub New([object] As Object)
      Value = [object]
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateObject()
    End Function

    Public Function DuplicateObject() As GH_ObjectWrapper
      ' Only the wrapper is new; the wrapped object is shared by both wrappers.
      Return New GH_ObjectWrapper(Value)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_GenericProxy(Me)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      If source Is Nothing Then Return False
      ' Every non-null source is accepted without a type check, so this cast only fails on
      ' Nothing.
      Value = source
      Return True
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If Value Is Nothing Then Return False
      ' A wrapped value that is already a T is handed back as is.
      If TypeOf Value Is T Then
        target = DirectCast(Value, T)
        Return True
      End If
      ' Otherwise only geometric goo is unwrapped.
      If TypeOf Value Is IGH_GeometricGoo Then
        Dim geo As IGH_GeometricGoo = TryCast(Value, IGH_GeometricGoo)
        Dim rhobj As Object = geo.ScriptVariable()
        If TypeOf rhobj Is T Then
          ' The check is on the unwrapped script variable, so a goo wrapping Rhino geometry can be
          ' cast straight to that geometry type.
          target = DirectCast(rhobj, T)
          Return True
        End If
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then
        Return False
      End If

      Dim geometry As Object
      ' Geometric goo is unwrapped to its script variable first, so both raw Rhino geometry and
      ' geometric goo can be baked.
      If TypeOf m_value Is IGH_GeometricGoo Then
        Dim geo As IGH_GeometricGoo = TryCast(m_value, IGH_GeometricGoo)
        geometry = geo.ScriptVariable()
      Else
        geometry = m_value
      End If

      If TypeOf geometry Is GeometryBase Then
        ' The call returns True once the geometry has been passed to the document, with the new
        ' object's id placed in obj_guid. Wrapped values that are not GeometryBase bake nothing
        ' and return False.
        obj_guid = doc.Objects.Add(TryCast(geometry, GeometryBase), att)
        Return True
      End If

      Return False
    End Function

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' An empty box plus the empty draw methods below mean wrapped objects take no part in the
        ' viewport preview.
        Return BoundingBox.Empty
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    End Sub

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property

    Public Overrides Function ToString() As String
      If Not IsValid Then Return "Invalid object"
      ' For a wrapped value whose ToString gives "Foo" the result is "Unknown object Foo".
      Return String.Concat("Unknown object ", m_value.ToString())
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a wrapped unspecified object."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Object"
      End Get
    End Property

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Nothing is read from the archive, so Value keeps whatever it held before, yet Read reports
      ' success.
      Return True
    End Function

    Private Class GH_GenericProxy
      Implements IGH_GooProxy

      Public ReadOnly Property ProxyOwner As IGH_Goo Implements IGH_GooProxy.ProxyOwner
        Get
          Return m_value
        End Get
      End Property

      Public ReadOnly Property Valid As Boolean Implements IGH_GooProxy.Valid
        Get
          Return True
        End Get
      End Property

      Public Function FormatInstance() As String Implements IGH_GooProxy.FormatInstance
        ' The text shown for the wrapper is its TypeName, which is always "Object" rather than the
        ' wrapped value's type.
        Return m_value.TypeName
      End Function

      Public Function FromString([in] As String) As Boolean Implements IGH_GooProxy.FromString
        Return False
      End Function

      Public ReadOnly Property IsParsable As Boolean Implements IGH_GooProxy.IsParsable
        Get
          Return False
        End Get
      End Property

      Public Function MutateString([in] As String) As String Implements IGH_GooProxy.MutateString
        ' MutateString returns its input unchanged, and UserString below reads empty and discards
        ' whatever is assigned to it.
        Return [in]
      End Function

      Public Property UserString As String Implements IGH_GooProxy.UserString
        Get
          Return String.Empty
        End Get
        Set(value As String)
        End Set
      End Property

      Public Sub Construct() Implements IGH_GooProxy.Construct
      End Sub

      Private m_value As GH_ObjectWrapper

      Public Sub New(ByVal item As GH_ObjectWrapper)
        m_value = item
      End Sub
    End Class
  End Class 'Class GH_ObjectWrapper
End Namespace
