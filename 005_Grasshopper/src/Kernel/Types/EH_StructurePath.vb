' Wraps an EH_Path as a goo value for data-structure paths. Every constructor and setter stores a
' new EH_Path built from its argument and turns Nothing into an empty path. CastFrom accepts
' paths, wrapped paths, strings and integers. The nested proxy lets a property editor parse text
' into the path and read its length, and Write/Read delegate to the held path.
Imports System
Imports System.ComponentModel

Imports Grasshopper.Kernel.Data
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

#Region "Interfaces"

    Public Class EH_StructurePath
        Inherits EH_Goo

#Region "BEGIN Standard Implementation"

#Region "Standard Constructors"
        Public Sub New()
            m_path = New EH_Path()
        End Sub
        Public Sub New(ByVal nNumber As Integer)
            [Set](nNumber)
        End Sub
        Public Sub New(ByVal nPath As EH_Path)
            [Set](nPath)
        End Sub
        Public Sub New(ByVal nPath As EH_StructurePath)
            [Set](nPath)
        End Sub
#End Region
        Public Overloads Sub [Set](ByVal int As Integer)
            m_path = New EH_Path(int)
        End Sub
        ''' <summary>
        ''' Nothing gives an empty path; otherwise a new EH_Path is built from the argument rather
        ''' than storing the caller's instance.
        ''' </summary>
        Public Overloads Sub [Set](ByVal path As EH_Path)
            If (path Is Nothing) Then
                m_path = New EH_Path()
            Else
                m_path = New EH_Path(path)
            End If
        End Sub
        ''' <summary>
        ''' A wrapper whose m_path is Nothing is also treated as empty.
        ''' </summary>
        Public Overloads Sub [Set](ByVal path As EH_StructurePath)
            If (path Is Nothing OrElse path.m_path Is Nothing) Then
                m_path = New EH_Path()
            Else
                m_path = New EH_Path(path.m_path)
            End If
        End Sub

#Region "TYPES ONLY; don't touch"
        Public Overrides Function Duplicate() As IEH_Goo
            Return DuplicatePath()
        End Function
        ''' <summary>
        ''' Goes through the EH_Path constructor, which calls Set, so the duplicate holds its own
        ''' newly built EH_Path.
        ''' </summary>
        Public Function DuplicatePath() As EH_StructurePath
            Return New EH_StructurePath(m_path)
        End Function

#End Region
        Public Overrides Function EmitProxy() As IEH_GooProxy
            Return New EH_PathProxy(Me)
        End Function

#Region "push & pull"
        ''' <summary>
        ''' The getter hands out the held instance itself, while the setter stores a new one built
        ''' from the value.
        ''' </summary>
        Public Property Value() As EH_Path
            Get
                Return m_path
            End Get
            Set(ByVal value As EH_Path)
                If (value Is Nothing) Then
                    m_path = New EH_Path()
                Else
                    m_path = New EH_Path(value)
                End If
            End Set
        End Property
#End Region

#Region "Parsing logic"
        ''' <summary>
        ''' A missing path and a path with no indices both count as invalid.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                If (m_path Is Nothing) Then Return False
                If (m_path.Length = 0) Then Return False
                Return True
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return m_path.ToString()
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
        ''' <summary>
        ''' Tries EH_Path, then EH_StructurePath, then text, then integer conversion under the
        ''' primary rules. Nothing and anything else return False. Unlike the other branches, text
        ''' is parsed into the held path rather than replacing it, and the parse result is returned
        ''' as the cast result.
        ''' </summary>
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            If (source Is Nothing) Then Return False
            If (TypeOf (source) Is EH_Path) Then
                [Set](CType(source, EH_Path))
                Return True
            End If
            If (TypeOf (source) Is EH_StructurePath) Then
                [Set](CType(source, EH_StructurePath))
                Return True
            End If
            If (TypeOf (source) Is String OrElse TypeOf (source) Is EH_String) Then
                If (m_path Is Nothing) Then m_path = New EH_Path()
                Dim tmpStr As String = source.ToString()
                Return m_path.FromString(tmpStr)
            End If
            Dim tmpInt As Integer = Nothing
            If (EH_Convert.ToInt32(source, tmpInt, EH_Conversion.Primary) = True) Then
                [Set](tmpInt)
                Return True
            End If
            Return False
        End Function
#End Region

#Region "IO logic"
        ''' <summary>
        ''' Both Write and Read ensure a path exists before delegating, so serialization never works
        ''' on a Nothing path.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            If (m_path Is Nothing) Then m_path = New EH_Path()
            Return m_path.Write(writer)
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            If (m_path Is Nothing) Then m_path = New EH_Path()
            Return m_path.Read(reader)
        End Function
#End Region

#Region "EH_PathProxy"
        Public Class EH_PathProxy
            Inherits EH_GooProxy(Of EH_StructurePath)
            Public Sub New(ByVal Value As EH_StructurePath)
                MyBase.New(Value)
            End Sub
#Region "Properties"
            Public Overrides ReadOnly Property IsParsable() As Boolean
                Get
                    Return True
                End Get
            End Property
#End Region

#Region "Custom methods"
            ''' <summary>
            ''' Parses into a temporary path and assigns it only on success, so invalid text leaves
            ''' the owner's path unchanged.
            ''' </summary>
            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                Dim tmp As EH_Path = New EH_Path()
                If (tmp.FromString([in]) = True) Then
                    m_owner.Value = tmp
                    Return True
                End If
                Return False
            End Function

            <Description("The number of indices in the path")> _
            <Category("Path")> _
            Public ReadOnly Property Length() As Integer
                Get
                    Return m_owner.m_path.Length
                End Get
            End Property
#End Region

        End Class
#End Region

#End Region

#Region "public variables"
        ''' <summary>
        ''' Assigned by every constructor; Write, Read and CastFrom still create an empty path if it
        ''' is Nothing.
        ''' </summary>
        Friend m_path As EH_Path
#End Region

    End Class

#End Region


End Namespace
