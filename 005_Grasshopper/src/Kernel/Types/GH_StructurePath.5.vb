' Wraps a GH_Path data-tree path as Grasshopper data and keeps m_value non-null: the path
' constructor, the copy constructor, the Value setter, Write and Read all replace Nothing with a
' new empty GH_Path. An empty path is still stored but reports itself invalid. CastFrom tries path
' objects first, then parses text, and falls back to an integer last. The proxy parses edited text
' into a fresh path before committing it.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms.Design

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports GH_IO
Imports GH_IO.Types
Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Utility

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Grasshopper.Kernel.Types.GH_StructurePath is an entity that encapsulates a Grasshopper.Kernel.Data.GH_Path class.
    ''' GH_StructurePath is designed for interoperability with Grasshopper.
    ''' </summary>
Public Class GH_StructurePath
        Inherits GH_Goo(Of GH_Path)

#Region "Constructors"

        Public Sub New()
            MyBase.New(New GH_Path)
        End Sub
        Public Sub New(ByVal path As GH_Path)
            MyBase.New(path)
            ' A null path argument is replaced by an empty one, so members such as ToString can
            ' call into m_value without a null check.
            If (Me.m_value Is Nothing) Then Me.m_value = New GH_Path
        End Sub
        Public Sub New(ByVal other As GH_StructurePath)
            MyBase.New(other)
            ' As in the path constructor, a null value left by the base constructor is replaced by
            ' an empty path.
            If (Me.m_value Is Nothing) Then Me.m_value = New GH_Path
        End Sub

#End Region

#Region "Properties"

        Public Overrides Function Duplicate() As IGH_Goo
            Return DuplicatePath()
        End Function
        Public Function DuplicatePath() As GH_StructurePath
            Return New GH_StructurePath(Me)
        End Function

        Public Overrides Property Value() As GH_Path
            Get
                Return MyBase.Value
            End Get
            Set(ByVal value As GH_Path)
                ' Assigning Nothing stores a new empty path instead, keeping the non-null rule the
                ' other members rely on.
                Me.m_value = value
                If Me.m_value Is Nothing Then Me.m_value = New GH_Path
            End Set
        End Property

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                If (Me.m_value Is Nothing) Then Return False
                ' A path with no indices is kept but treated as invalid.
                If (Me.m_value.Length = 0) Then Return False
                Return True
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Me.m_value.ToString()
        End Function

        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "A Grasshopper data structure path"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Path"
            End Get
        End Property

        Public Overrides Function ScriptVariable() As Object
            If (Me.m_value Is Nothing) Then Return Nothing
            ' Hands the script a new GH_Path built from the stored one rather than the stored
            ' instance itself.
            Return New GH_Path(Me.m_value)
        End Function
#End Region

#Region "Casting"
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            If (source Is Nothing) Then Return False

            If (TypeOf source Is GH_Path) Then
                ' The source path is wrapped in a new GH_Path rather than stored by reference; a
                ' GH_StructurePath source below is handled the same way through its Value.
                Me.m_value = New GH_Path(CType(source, GH_Path))
                Return True
            End If

            If (TypeOf source Is GH_StructurePath) Then
                Me.m_value = New GH_Path(CType(source, GH_StructurePath).Value)
                Return True
            End If

            If (TypeOf source Is String) OrElse (TypeOf source Is GH_String) Then
                If (Me.m_value Is Nothing) Then Me.m_value = New GH_Path
                Dim str As String = source.ToString()
                ' Text is parsed into the existing path object and GH_Path.FromString decides the
                ' result, so unparsable text fails here without reaching the integer fallback.
                Return m_value.FromString(str)
            End If

            Dim index As Integer
          ' Last resort: anything GH_Convert can turn into an Int32, at primary or secondary
          ' level, becomes a path built from that single number, so 3 gives New GH_Path(3).
          If (GH_Convert.ToInt32(source, index, GH_Conversion.Both)) Then
            Me.m_value = New GH_Path(index)
            Return True
          End If

            Return False
        End Function

        Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
            If (Me.m_value Is Nothing) Then Return False

            ' Only targets that can hold a GH_Path succeed; the value passes through Object so the
            ' generic cast compiles.
            If (GetType(Q).IsAssignableFrom(GH_TypeLib.t_gh_path)) Then

                '---- unbox as type
                Dim ptr As Object = Me.m_value

                '---- break the box in new location 
                target = CType(ptr, Q)
                Return True

            End If

            Return False
        End Function
#End Region

#Region "Serialization"
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            If (Me.m_value Is Nothing) Then Me.m_value = New GH_Path
            ' Serialization is left entirely to GH_Path, so the stored entries are whatever
            ' GH_Path writes and reads.
            Return Me.m_value.Write(writer)
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            If (Me.m_value Is Nothing) Then Me.m_value = New GH_Path
            Return Me.m_value.Read(reader)
        End Function
#End Region

#Region "Proxy Class"
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_Proxy(Me)
        End Function

        Private Class GH_Proxy
            Inherits GH_GooProxy(Of GH_StructurePath)

            Public Sub New(ByVal Value As GH_StructurePath)
                MyBase.New(Value)
            End Sub

            Public Overrides ReadOnly Property IsParsable() As Boolean
                Get
          Return True
                End Get
            End Property
            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                Dim P As New GH_Path
          ' Parses into a separate path and assigns it only on success, so rejected text leaves
          ' the owner's path unchanged.
          If (P.FromString([in])) Then
            Me.m_owner.Value = P
            Return True
          End If
                Return False
            End Function

            <Category("Path"), _
            Description("The number of indices in the path")> _
            Public ReadOnly Property Length() As Integer
                Get
                    ' Reads m_value directly; an empty path shows 0.
                    Return Me.m_owner.m_value.Length
                End Get
            End Property

        End Class
#End Region

    End Class

End Namespace
