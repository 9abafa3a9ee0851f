' Undo actions for a definition. EH_UndoAction keeps a display name and a flag telling whether
' undoing should expire the solution, and subclasses implement PerformUndo and PerformRedo.
' EH_ArchivedUndoAction stores an object's state as an XML string through GH_Archive under the key
' UndoData. SerializeObject captures that state, and DeserializeObject writes it back into an
' existing object.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel.Undo
    Public Class EH_UndoException : Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
    Public MustInherit Class EH_UndoAction : Implements IEH_UndoAction
#Region "members"
        Private m_name As String
        Private m_flag As Boolean
#End Region
        Public MustOverride Function PerformRedo(ByVal doc As EH_Definition) As Boolean Implements IEH_UndoAction.PerformRedo
        Public MustOverride Function PerformUndo(ByVal doc As EH_Definition) As Boolean Implements IEH_UndoAction.PerformUndo

        Public Sub New()
            m_name = String.Empty
            m_flag = False
        End Sub
        Public Property Name() As String Implements IEH_UndoAction.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property
        Public ReadOnly Property SolutionExpired() As Boolean Implements IEH_UndoAction.SolutionExpired
            Get
                Return m_flag
            End Get
        End Property
        Protected Sub SetExpirationFlag(ByVal bExpireSolution As Boolean)
            m_flag = bExpireSolution
        End Sub

        ''' <summary>
        ''' Formats msg with the arguments, so ("Object {0} missing", 7) throws with "Object 7
        ''' missing"; a malformed pattern raises FormatException instead.
        ''' </summary>
        Protected Sub ThrowUndoException(ByVal msg As String, ByVal ParamArray d() As Object)
            Me.ThrowUndoException(String.Format(msg, d))
        End Sub
        Protected Sub ThrowUndoException(ByVal msg As String)
            ' Null or empty messages get a default text, so the exception always carries one.
            If String.IsNullOrEmpty(msg) Then msg = "unspecified exception"
            Throw New EH_UndoException(msg)
        End Sub
    End Class
    Public MustInherit Class EH_ArchivedUndoAction : Inherits EH_UndoAction
        Protected m_xml_archive As String
        ''' <summary>
        ''' Rebuilds a fresh archive from the stored XML on each call; returns Nothing when nothing
        ''' was stored or parsing fails.
        ''' </summary>
        Protected Function EmitArchive() As GH_Archive
            If String.IsNullOrEmpty(m_xml_archive) Then Return Nothing
            Dim arc = New GH_Archive
            If arc.Deserialize_Xml(m_xml_archive) = False Then Return Nothing
            Return arc
        End Function
        Protected Function DeserializeObject(ByVal obj As GH_IO.GH_ISerializable) As Boolean
            If obj Is Nothing Then Return False
            Dim arc As GH_Archive
            arc = EmitArchive()
            If arc Is Nothing Then Return False
            ' Fills the given object in place rather than creating a new one.
            Return arc.ExtractObject(obj, "UndoData")
        End Function
        Protected Function SerializeObject(ByVal obj As GH_IO.GH_ISerializable) As Boolean

            If obj Is Nothing Then Return False

            ' Cleared first, so a failed append leaves no stale state from an earlier capture.
            m_xml_archive = Nothing
            Dim arc As New GH_Archive
            If arc.AppendObject(obj, "UndoData") = False Then Return False

            m_xml_archive = arc.Serialize_Xml
            Return (m_xml_archive IsNot Nothing)

        End Function
    End Class
End Namespace
