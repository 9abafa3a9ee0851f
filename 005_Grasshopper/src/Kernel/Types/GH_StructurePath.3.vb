Imports GH_IO.Serialization
Imports System.ComponentModel
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Types

Public Class GH_StructurePath
    Inherits GH_Goo(Of GH_Path)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new GH_StructurePath.
    ''' </summary>
    Public Sub New()
        MyBase.New(New GH_Path(0))
    End Sub

    ''' <summary>
    ''' Initializes a new GH_StructurePath from a GH_Path.
    ''' </summary>
    ''' <param name="path">Path to represent numerically.</param>
    Public Sub New(path As GH_Path)
        MyBase.New(path)
        ' A null path is replaced with a new GH_Path, so m_value is not Nothing after
        ' construction.
        If (m_value Is Nothing) Then
            m_value = New GH_Path()
        End If
    End Sub

    ''' <summary>
    ''' Initializes a new GH_StructurePath by casting another to GH_path.
    ''' </summary>
    ''' <param name="other">The other GH_StructurePath to cast from.</param>
    ''' <remarks>The new instance does not reference input structure path.</remarks>
    Public Sub New(other As GH_StructurePath)
        MyBase.New(other)
        If (m_value Is Nothing) Then
            m_value = New GH_Path()
        End If
    End Sub
#End Region


#Region "Methods"
    ''' <summary>
    ''' Returns a Duplicate object
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
        Return Me.DuplicatePath()
    End Function

    ''' <summary>
    ''' Creates a Duplicate of the Path
    ''' </summary>
    Public Function DuplicatePath() As GH_StructurePath
        Return New GH_StructurePath(Me)
    End Function

    ''' <summary>
    ''' Gets the Value path, but if not set, sets a New path.
    ''' </summary>
    Public Overrides Property Value() As GH_Path
        Get
            Return MyBase.Value
        End Get
        Set(value As GH_Path)
            ' Null is accepted but stored as a new GH_Path, keeping m_value non-null.
            m_value = value
            If (m_value Is Nothing) Then
                m_value = New GH_Path()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets a Value that indicates if the Value is valid (not null and has length).
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            If (m_value Is Nothing) Then Return False
            If (m_value.Length = 0) Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Gets the Value as a string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return m_value.ToString()
    End Function

    ''' <summary>
    ''' Gets and describes the type of Value in this wrapper (tree path).
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
        Get
            Return "A Grasshopper data structure path"
        End Get
    End Property

    ''' <summary>
    ''' Gets the full name of the type wrapped by this wrapper.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "Path"
        End Get
    End Property

    ''' <summary>
    ''' Gets the value as an object
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
        If (m_value Is Nothing) Then Return Nothing
        ' Scripts receive a new GH_Path built from m_value, so changes made in a script do not
        ' reach this goo.
        Return New GH_Path(m_value)
    End Function

    ''' <summary>
    ''' Tries to cast an object to a GH_Path.
    ''' </summary>
    ''' <param name="source">Object to be casted to GH_Path.</param>
    ''' <returns>True if successful, otherwise false.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
        If (source Is Nothing) Then Return False
        Dim intval As Int32

        If (TypeOf (source) Is GH_Path) Then
            m_value = New GH_Path(DirectCast(source, GH_Path))
            Return True
        End If

        If (TypeOf (source) Is GH_StructurePath) Then
            m_value = New GH_Path(DirectCast(source, GH_StructurePath).Value)
            Return True
        End If

        ' Strings and GH_String are parsed as path text before the integer branch is tried, so "5"
        ' goes through GH_Path.FromString rather than becoming an integer path.
        If TypeOf source Is String OrElse TypeOf source Is GH_String Then
            ' FromString parses into the existing path object, so it must not be Nothing.
            If (m_value Is Nothing) Then m_value = New GH_Path()
            Dim str As String = source.ToString()
            Return m_value.FromString(str)
        End If

        ' This is tried last; any value GH_Convert can turn into an Int32 becomes a path with that
        ' single number.
        If (GH_Convert.ToInt32(source, intval, GH_Conversion.Both)) Then
            m_value = New GH_Path(intval)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Converts this structure path to the assigned (T)arget, if a conversion is available.
    ''' </summary>
    ''' <param name="target">The target to convert the value of this goo to.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
        If (m_value Is Nothing) Then Return False

        If (GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_path)) Then
            ' Unlike ScriptVariable, this hands out m_value itself, not a copy.
            target = DirectCast(DirectCast(m_value, Object), T)
            Return True
        End If

        Return False
    End Function
#End Region


#Region ":: serialization"
    ''' <summary>
    ''' Serialization write
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
        ' A null path is replaced by GH_Path(0) before writing, so the writer always receives a
        ' path.
        If (m_value Is Nothing) Then m_value = New GH_Path(0)
        Return m_value.Write(writer)
    End Function
    ''' <summary>
    ''' Serialization read
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If (m_value Is Nothing) Then m_value = New GH_Path(0)
        ' The path is read into the existing m_value object.
        Return DirectCast(m_value, GH_Path).Read(reader)
    End Function
#End Region

#Region "Grasshopper Proxy"
    ''' <summary>
    ''' Creates a proxy for editing the path
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
        Return New GH_Proxy(Me)
    End Function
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
        Public Overrides Function FromString(_in As String) As Boolean
            ' Parsing happens into a fresh path, which is only assigned on success. Text that does
            ' not parse leaves the owner's path untouched.
            Dim path As New GH_Path()
            If path.FromString(_in) Then
                Owner.Value = path
                Return True
            End If
            Return False
        End Function
        <CategoryAttribute("Path"), DescriptionAttribute("The number of indices in the path")>
        Public ReadOnly Property Length As Integer
            Get
                Return Owner.m_value.Length
            End Get
        End Property
    End Class

#End Region
End Class
End Namespace
