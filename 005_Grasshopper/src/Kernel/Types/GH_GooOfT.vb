Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Base class for all data types that wrap a single value of type T.
  ''' </summary>
  Public MustInherit Class GH_Goo(Of T)
    Implements IGH_Goo

    ''' <summary>
    ''' The wrapped value. Derived types read and write it directly.
    ''' </summary>
    Protected m_value As T

    Protected Sub New()
    End Sub

    Protected Sub New(internal_data As T)
      m_value = internal_data
    End Sub

    Protected Sub New(other As GH_Goo(Of T))
      If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
      m_value = other.m_value
    End Sub

    ''' <summary>
    ''' Gets or sets the wrapped value.
    ''' </summary>
    Public Overridable Property Value As T
      Get
        Return m_value
      End Get
      Set(value As T)
        m_value = value
      End Set
    End Property

    Public MustOverride Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
    Public MustOverride Overrides Function ToString() As String Implements IGH_Goo.ToString
    Public MustOverride ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
    Public MustOverride ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription

    Public MustOverride ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid

    ''' <summary>
    ''' Says why the value is not valid, or an empty string when it is.
    ''' </summary>
    Public Overridable ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        If IsValid Then Return String.Empty
        Return String.Format("Invalid {0} instance.", TypeName)
      End Get
    End Property

    Public Overridable Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    ''' <summary>
    ''' A source of type T, or goo wrapping a T, is taken as is.
    ''' </summary>
    Public Overridable Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      If source Is Nothing Then Return False
      If TypeOf source Is T Then
        m_value = DirectCast(source, T)
        Return True
      End If
      Dim goo As GH_Goo(Of T) = TryCast(source, GH_Goo(Of T))
      If goo IsNot Nothing Then
        m_value = goo.m_value
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' The value is handed out when Q is T (or a base of it); wrappers of the same kind hand out
    ''' themselves.
    ''' </summary>
    Public Overridable Function CastTo(Of Q)(<System.Runtime.InteropServices.Out()> ByRef target As Q) As Boolean Implements IGH_Goo.CastTo
      If TypeOf m_value Is Q Then
        target = DirectCast(CObj(m_value), Q)
        Return True
      End If
      If TypeOf Me Is Q Then
        target = DirectCast(CObj(Me), Q)
        Return True
      End If
      Return False
    End Function

    Public Overridable Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return m_value
    End Function

    Public Overridable Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      Return True
    End Function

    Public Overridable Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      Return True
    End Function
  End Class
End Namespace
