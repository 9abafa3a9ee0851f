Imports GH_IO.Serialization

Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Data
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a (grasshopper) Data Structure item address.
  '''
  ''' <para>This struct will primarily be used to exchange only structure index
  ''' information without sending any data along.</para>
  ''' </summary>
  Public Class GH_StructurePath
    Inherits GH_Goo(Of Data.GH_Path)

#Region " Constructors "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_StructurePath" /> class.
    ''' </summary>
    Public Sub New()
      ' The default is a one-index path built from 0, not an empty path, so a new instance passes
      ' IsValid.
      MyBase.New(New Data.GH_Path(0))
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_StructurePath" /> class with a
    ''' target path.
    ''' </summary>
    Public Sub New(path As Data.GH_Path)
      MyBase.New(path)
      ' A Nothing path is replaced so m_value is not Nothing after construction.
      If m_value Is Nothing Then m_value = New GH_Path
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_StructurePath" /> class with the
    ''' same path as the <paramref name="other" /> structure.
    ''' </summary>
    Public Sub New(other As GH_StructurePath)
      MyBase.New(other)
      If m_value Is Nothing Then m_value = New GH_Path
    End Sub
#End Region

    ''' <summary>
    ''' Creates a deep duplicate of this StructurePath goo. 
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicatePath()
    End Function

    ''' <summary>
    ''' Creates a deep duplicate of this <see cref="GH_StructurePath" /> object. 
    ''' </summary>
    ''' <returns>The cloned <see cref="GH_StructurePath" />.</returns>
    Public Function DuplicatePath() As GH_StructurePath
      Return New GH_StructurePath(Me)
    End Function

#Region " Properties "
    Public Overrides Property Value As Data.GH_Path
      Get
        Return MyBase.Value
      End Get
      Set(value As Data.GH_Path)
        ' Assigning Nothing stores a new GH_Path instead, keeping m_value non-null.
        m_value = value
        If m_value Is Nothing Then m_value = New GH_Path
      End Set
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        ' A path with no indices counts as invalid.
        If m_value.Length = 0 Then Return False
        Return True
      End Get
    End Property
    Public Overrides Function ToString() As String
      ' Constructors, the Value setter and the casts keep m_value non-null, so there is no null
      ' check here.
      Return m_value.ToString()
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Grasshopper data structure path"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Path"
      End Get
    End Property

    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      ' Scripts receive a new GH_Path built from m_value rather than m_value itself.
      Return New Data.GH_Path(m_value)
    End Function
#End Region

#Region "Casting"
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Called when we need to cast from [source] to [Me]
      If source Is Nothing Then Return False

      ' Casts are tried in order: path, GH_StructurePath, text, then integer. Text is therefore
      ' parsed as a path by FromString and never reaches ToInt32.
      If TypeOf source Is Data.GH_Path Then
        m_value = New GH_Path(DirectCast(source, GH_Path))
        Return True
      End If

      If TypeOf source Is GH_StructurePath Then
        m_value = New GH_Path((DirectCast(source, GH_StructurePath)).Value)
        Return True
      End If

      If TypeOf source Is String OrElse TypeOf source Is GH_String Then
        If m_value Is Nothing Then m_value = New GH_Path
        Dim str As String = source.ToString()
        ' The text is parsed into the existing path object rather than a new one, and the result
        ' of FromString decides success.
        Return m_value.FromString(str)
      End If

      Dim idx As Integer
      If GH_Convert.ToInt32(source, idx, GH_Conversion.Both) Then
        ' An integer source becomes a path from that single index; for example, 3 gives New
        ' GH_Path(3).
        m_value = New GH_Path(idx)
        Return True
      End If

      Return False
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then
        Return False
      End If

      ' Called when we need to cast from [Me] to [target]
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_path) Then
        ' The target receives this same GH_Path instance, not a new one.
        Dim value As Object = m_value

        target = CType(value, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Serialization"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Write and Read both guard against Nothing; Read fills the existing path object from the
      ' reader.
      If m_value Is Nothing Then m_value = New Data.GH_Path(0)
      Return m_value.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      If m_value Is Nothing Then m_value = New Data.GH_Path(0)
      Return m_value.Read(reader)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
#End Region

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_StructurePath)

      Public Sub New(Value As GH_StructurePath)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString([in] As String) As Boolean
        ' Parsing into a fresh path means a failed parse leaves the owner's value untouched.
        Dim ghp As New GH_Path()
        If (ghp.FromString([in])) Then
          Owner.Value = ghp
          Return True
        End If
        Return False
      End Function

      <Description("The number of indices in the path")>
      <Category("Path")>
      Public ReadOnly Property Length As Integer
        Get
          Return Owner.m_value.Length
        End Get
      End Property
    End Class

  End Class

End Namespace
