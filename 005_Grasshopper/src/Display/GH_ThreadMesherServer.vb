' Static front end that holds the single current GH_ThreadMesher. Buckets are funnelled into it,
' and StartMeshing runs it with the UseThreading choice. When new buckets arrive while that engine
' is already running, it is told to abort and a fresh one takes its place.
Imports RMA.Rhino
Namespace Grasshopper.Display
Public NotInheritable Class GH_ThreadMesherServer
    Private Shared m_engine As GH_ThreadMesher
    Private Shared m_usethreading As Boolean = False
    Private Sub New()
        ' Do nothing.
    End Sub

    Public Shared Property UseThreading() As Boolean
        Get
            Return m_usethreading
        End Get
        Set(ByVal value As Boolean)
            m_usethreading = value
        End Set
    End Property

    Public Shared Sub BeginNewRecord()
        If Not (m_engine Is Nothing) Then
            m_engine.RequestAbort()
            m_engine = Nothing
        End If

        m_engine = New GH_ThreadMesher
    End Sub

    Public Shared Sub AddBucket(ByVal bucket As IGH_BucketMesher)
        If (m_engine Is Nothing) Then BeginNewRecord()
        ' A running engine refuses buckets, so it is abandoned and the bucket goes into a new
        ' record instead.
        If Not (m_engine.Accessible) Then
            RequestAbort()
            BeginNewRecord()
        End If

        m_engine.AddBucket(bucket)
    End Sub

    Public Shared Sub StartMeshing()
        ' Does nothing when no buckets have been added or the engine is still busy.
        If (m_engine Is Nothing) Then Return
        If Not (m_engine.Accessible) Then Return

        m_engine.Start(m_usethreading)
    End Sub

    Public Shared Sub RequestAbort()
        If (m_engine Is Nothing) Then Return

        m_engine.RequestAbort()
        ' Only the reference is dropped here; the old engine's own walk ends at its next abort
        ' check.
        m_engine = Nothing
    End Sub
End Class
End Namespace
