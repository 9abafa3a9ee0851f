' Wraps a Grasshopper data-tree path (GH_Path) as Grasshopper data. The constructors, the Value
' setter and the IO methods replace a Nothing path with a new one, so the wrapper is kept holding
' a path object. Casting accepts other paths, text to be parsed, or anything convertible to an
' integer, which becomes a single-index path. Serialization is passed on to the path's own Write
' and Read. A nested proxy lets the property grid parse typed paths and shows the number of
' indices.
Imports System.ComponentModel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Path wrapper class.
  ''' </summary>
  Public Class GH_StructurePath
    Inherits GH_Goo(Of Grasshopper.Kernel.Data.GH_Path)

    ''' <summary>
    ''' Wraps a new instance of a GH_StructurePath.
    '''
    ''' </summary>
    Public Sub New()
      ' The default is a path holding the single index 0.
      MyBase.New(New Grasshopper.Kernel.Data.GH_Path(0))
    End Sub
    ''' <summary>
    ''' Wraps a reference copy of a specified GH_StructurePath instance.
    '''
    ''' </summary>
    ''' <param name="path">Path to wrap.</param>
    Public Sub New(ByVal path As Grasshopper.Kernel.Data.GH_Path)
      MyBase.New(path)
      If (m_value Is Nothing) Then m_value = New Grasshopper.Kernel.Data.GH_Path
    End Sub
    ''' <summary>
    ''' Create a copy of a GH_StructurePath.
    ''' This is a reference copy constructor.
    '''
    ''' </summary>
    ''' <param name="other">The original object.</param>
    Public Sub New(ByVal other As GH_StructurePath)
      MyBase.New(other)
      If (m_value Is Nothing) Then m_value = New Grasshopper.Kernel.Data.GH_Path
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return (Me.DuplicatePath())
    End Function
    Public Function DuplicatePath() As GH_StructurePath
      Return (New GH_StructurePath(Me))
    End Function

#Region "properties"

    Public Overrides Property Value() As Grasshopper.Kernel.Data.GH_Path
      Get
        Return (MyBase.Value)
      End Get
      Set(ByVal value As Grasshopper.Kernel.Data.GH_Path)
        m_value = value
        ' A Nothing assignment is swapped for a new path, so later members can use m_value without
        ' null checks.
        If m_value Is Nothing Then m_value = New Grasshopper.Kernel.Data.GH_Path
      End Set
    End Property
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If m_value Is Nothing Then Return False
        ' A path with no indices is invalid even though it is not Nothing.
        If Me.m_value.Length = 0 Then Return False
        Return True
      End Get
    End Property
    Public Overrides Function ToString() As System.String
      Return (m_value.ToString())
    End Function
    Public Overrides ReadOnly Property TypeDescription() As System.String
      Get
        Return ("A Grasshopper data structure path")
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As System.String
      Get
        Return ("Path")
      End Get
    End Property

#End Region

    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      ' Scripts get a new GH_Path built from the wrapped one, not the wrapped instance itself.
      Return New Grasshopper.Kernel.Data.GH_Path(m_value)
    End Function
#Region "casting"

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      If (source Is Nothing) Then Return (False)

      'Direct assignment
      If (TypeOf source Is Grasshopper.Kernel.Data.GH_Path) Then
        ' Incoming paths are wrapped in a new GH_Path rather than stored by reference.
        m_value = New Grasshopper.Kernel.Data.GH_Path(DirectCast(source, Grasshopper.Kernel.Data.GH_Path))
        Return (True)
      End If
      If (TypeOf source Is GH_StructurePath) Then
        m_value = New Grasshopper.Kernel.Data.GH_Path(DirectCast(source, GH_StructurePath).Value)
        Return (True)
      End If

      'String parsing
      If (TypeOf source Is System.String OrElse TypeOf source Is GH_String) Then
        If m_value Is Nothing Then m_value = New Grasshopper.Kernel.Data.GH_Path
        Dim str As String = source.ToString
        ' The text is parsed into the existing path object, and the cast reports the parse result.
        ' A string such as "5" is handled here and never reaches the integer branch below.
        Return (m_value.FromString(str))
      End If

      'Integer parsing
      Dim i As Integer
      ' Numeric input, allowing both exact and inexact conversion, becomes a one-index path. For
      ' example, 5 gives a path with the single index 5.
      If (GH_Convert.ToInt32(source, i, GH_Conversion.Both)) Then
        m_value = New Grasshopper.Kernel.Data.GH_Path(i)
        Return (True)
      End If

      Return (False)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then Return (False)

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_path)) Then
        Dim ptr As Object = m_value
        target = DirectCast(ptr, T)
        Return (True)
      End If

      Return (False)
    End Function

#End Region

#Region "IO"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' A missing path is replaced by the single-index 0 path before GH_Path does the writing.
      ' Read does the same so that it has an object to fill.
      If Me.m_value Is Nothing Then Me.m_value = New Grasshopper.Kernel.Data.GH_Path(0)
      Return (Me.m_value.Write(writer))
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      If Me.m_value Is Nothing Then Me.m_value = New Grasshopper.Kernel.Data.GH_Path(0)
      Return (Me.m_value.Read(reader))
    End Function

#End Region

#Region "proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return (New GH_Proxy(Me))
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_StructurePath)

      Public Sub New(ByVal Value As GH_StructurePath)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return (True)
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As System.String) As Boolean
        ' The text is parsed into a fresh path, and the owner is updated only on success, so a
        ' failed parse leaves the current value unchanged.
        Dim path As Grasshopper.Kernel.Data.GH_Path = New Grasshopper.Kernel.Data.GH_Path
        If (path.FromString([in])) Then
          Owner.Value = path
          Return (True)
        End If

        Return (False)
      End Function

      <Category("Path")> _
      <Description("The number of indices in the path")> _
      Public ReadOnly Property Length() As Integer
        Get
          ' The proxy reads the count of indices straight from the owner's path.
          Return (Owner.m_value.Length)
        End Get
      End Property

    End Class
#End Region

  End Class
End Namespace
