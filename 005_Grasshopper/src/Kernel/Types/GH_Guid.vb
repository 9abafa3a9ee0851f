Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Goo wrapper for globally unique identifiers.
  ''' </summary>
  Public Class GH_Guid
    Inherits GH_Goo(Of Guid)

    ''' <summary>
    ''' Starts from Guid.Empty, and IsValid still reports True for it, so an empty id counts as a
    ''' valid value here.
    ''' </summary>
    Public Sub New()
      MyBase.New(Guid.Empty)
    End Sub
    Public Sub New(ByVal id As Guid)
      MyBase.New(id)
    End Sub
    Public Sub New(ByVal other As GH_Guid)
      MyBase.New(other.Value)
    End Sub

    ''' <summary>
    ''' Returns a new wrapper holding the same Guid. Guid is a value type, so the copy shares
    ''' nothing with this instance.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_Guid(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Format "B" gives the 32 hex digits in hyphen-separated groups wrapped in braces. CastTo
    ''' hands out this same text when a string is requested.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return m_value.ToString("B")
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A globally unique identifier"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Guid"
      End Get
    End Property

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGUID(source, m_value, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' The checks run in order, so a request for Object matches the first test and receives the
    ''' boxed Guid rather than its text.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_guid) Then
        Dim obj As Object = m_value
        target = DirectCast(obj, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_string) Then
        Dim obj As Object = ToString()
        target = DirectCast(obj, T)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("guid", m_value)
      Return True
    End Function
    ''' <summary>
    ''' Reads back the "guid" key that Write stores, and the stored value replaces the current one
    ''' outright.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value = reader.GetGuid("guid")
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Guid)
      Public Sub New(ByVal owner As GH_Guid)
        MyBase.New(owner)
      End Sub
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' Guid.TryParse accepts the braced form that ToString produces, so displayed text parses
      ''' back. On failure the owner keeps its old value and False is returned.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim id As Guid
        If Not Guid.TryParse([in], id) Then Return False
        Owner.Value = id
        Return True
      End Function
    End Class
  End Class

End Namespace
