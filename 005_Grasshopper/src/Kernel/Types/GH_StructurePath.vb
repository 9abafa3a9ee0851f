Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a GH_Path wrapper in Grasshopper.
  ''' </summary>
  Public Class GH_StructurePath
    Inherits GH_Goo(Of Data.GH_Path)

    'quickcast not declared here becuase really, in 99% of the cases, when casting to this type, a copy of the data will need to occur. 

#Region " Conversion Methods "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_StructurePath"/> class
    ''' with an empty value.
    ''' </summary>
    Public Sub New()
      ' The default value is built from the single index 0 rather than left as Nothing.
      MyBase.New(New Data.GH_Path(0))
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_StructurePath"/> class
    ''' with a given value.
    ''' </summary>
    ''' <param name="path">Value to assign internally.</param>
    Public Sub New(ByVal path As Data.GH_Path)

      MyBase.New(path)
      ' A Nothing path is replaced so that m_value is never Nothing after construction. ToString
      ' and the proxy's Length rely on this.
      If Me.m_value Is Nothing Then Me.m_value = New Data.GH_Path

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_StructurePath"/> class
    ''' by duplicating another instance.
    ''' </summary>
    ''' <param name="other">Instance to duplicate.</param>
    Public Sub New(ByVal other As GH_StructurePath)

      MyBase.New(other)
      ' This keeps the same non-null rule when the source instance holds no path; otherwise the path is copied.
      If Me.m_value Is Nothing Then Me.m_value = New Data.GH_Path Else Me.m_value = New Data.GH_Path(Me.m_value)

    End Sub

    ''' <summary>
    ''' Creates a duplicate of this Goo instance.
    ''' </summary>
    ''' <returns>A complete duplicate of this instance.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicatePath
    End Function

    ''' <summary>
    ''' Creates an Object copy of this Goo instance.
    ''' </summary>
    ''' <returns>Grasshopper GH_StructurePath class</returns>
    Public Function DuplicatePath() As GH_StructurePath
      Return New GH_StructurePath(Me)
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the internal data structure path.
    ''' </summary>
    Public Overrides Property Value As Data.GH_Path
      Get
        Return MyBase.Value
      End Get
      Set(value As Data.GH_Path)
        ' The path is stored by reference, not copied.
        Me.m_value = value
        ' Assigning Nothing yields a new path instead, which keeps m_value non-null.
        If Me.m_value Is Nothing Then Me.m_value = New Data.GH_Path
      End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether or not this Goo is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Me.m_value Is Nothing Then Return False
        ' A path with no indices is invalid even though it is not Nothing.
        If Me.m_value.Length = 0 Then Return False

        Return True
      End Get
    End Property

    ''' <summary>
    ''' Gets the string representation of the value.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' Relies on m_value being non-null, which the constructors and the Value setter ensure.
      Return Me.m_value.ToString
    End Function

    ''' <summary>
    ''' Gets a nicely formatted type name for the current instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Grasshopper data structure path"
      End Get
    End Property

    ''' <summary>
    ''' Gets a nicely formatted type name for the current instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Path"
      End Get
    End Property

#End Region

#Region " Casting Methods "

    ''' <summary>
    ''' Creates an instance of the script variable.
    ''' This is a duplicate of the Goo value.
    ''' In the SDK this function only needs to be overloaded by reference types.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      If Me.m_value Is Nothing Then Return Nothing

      ' Scripts receive a copy, so their changes do not reach the stored path.
      Return New Data.GH_Path(Me.m_value)
    End Function

    ''' <summary>
    ''' Attempts to cast a value to the current class.
    ''' </summary>
    ''' <param name="source">The source object that will be cast to the current internal value type.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      If source Is Nothing Then Return False

      If TypeOf source Is Data.GH_Path Then
        ' Paths are copied on the way in, so this goo never shares a path object with its source.
        Me.m_value = New Data.GH_Path(DirectCast(source, Data.GH_Path))
        Return True
      End If

      If TypeOf source Is GH_StructurePath Then
        Me.m_value = New Data.GH_Path(DirectCast(source, GH_StructurePath).Value)
        Return True
      End If

      ' A GH_String source is parsed through its ToString text.
      If TypeOf source Is String OrElse TypeOf source Is GH_String Then
        ' FromString fills an existing path, so one must exist. A False result means the text did
        ' not parse.
        If (Me.m_value Is Nothing) Then Me.m_value = New Data.GH_Path
        Dim text As String = source.ToString
        Return (Me.m_value.FromString(text))
      End If

      'Integer number.
      Dim v1 As Integer = 0
      ' Values convertible to an integer become a path with that single index. For example, 3
      ' gives a path with the index 3.
      If GH_Convert.ToInt32(source, v1, GH_Conversion.Both) Then
        Me.m_value = New Data.GH_Path(v1)
        Return True
      End If

      Return False

    End Function

    ''' <summary>
    ''' Attempts to cast the internal value of the current class to the output target.
    ''' </summary>
    ''' <param name="target">The target object reference to store the converted value.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If (Me.m_value Is Nothing) Then Return False

      ' Unlike ScriptVariable, this hands out the stored path itself rather than a copy.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_path) Then
        Dim box As Object = Me.m_value
        target = CType(box, T)
        Return True

      End If

      Return False

    End Function

#End Region

#Region " I/O Methods "

    ''' <summary>
    ''' Writes the contents of this data structure to a GH_IWriter interface.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The path object does its own serialization, so it must exist before writing.
      If (Me.m_value Is Nothing) Then Me.m_value = New Data.GH_Path(0)

      Return Me.m_value.Write(writer)
    End Function
    ''' <summary>
    ''' Reads the contents of this class from a GH_IReader interface.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reading fills the existing path object in place, so one is created first if needed.
      If (Me.m_value Is Nothing) Then Me.m_value = New Data.GH_Path(0)

      Return Me.m_value.Read(reader)
    End Function

#End Region

#Region " Proxy Methods "

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_StructurePath)

      Public Sub New(ByVal Value As GH_StructurePath)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' The text is parsed into a scratch path so that text that fails to parse leaves the
        ' owner's value unchanged.
        Dim pth As New Data.GH_Path()

        If (pth.FromString([in])) Then
          Me.Owner.Value = pth
          Return True
        End If

        Return False
      End Function

      <Description("The number of indices in the path")>
      <CategoryAttribute("Path")>
      Public ReadOnly Property Length() As Int32
        Get
          ' This reads m_value directly and relies on its non-null invariant.
          Return Me.Owner.m_value.Length
        End Get
      End Property

    End Class

#End Region

  End Class

End Namespace
