' Runs one batch of bucket meshers at a time. Buckets are queued with AddBucket, and Start then
' walks the queue either on the calling thread or on a background thread. RequestAbort stops the
' walk before the next bucket. The m_Accessible flag is the shared lock-out: Start sets it to
' False, only the end of a walk sets it back to True, and while it is False both AddBucket and
' Start refuse. Each walk empties the queue, so a finished mesher is ready for a new batch.
Imports RMA.OpenNURBS
Imports System.Threading
Imports System.Collections.Generic
Imports System
Namespace Grasshopper.Display
Public Class GH_ThreadMesher
    Protected m_BucketPile As New List(Of IGH_BucketMesher)
    Protected m_AbortRequested As Boolean = False
    ''' <summary>
    ''' Stays False from Start until the walk ends, so the queue cannot change while it is being
    ''' walked.
    ''' </summary>
    Protected m_Accessible As Boolean = True
    Public ReadOnly Property Accessible() As Boolean
        Get
            Return m_Accessible
        End Get
    End Property
    Public Sub AddBucket(ByVal Bucket As IGH_BucketMesher)
        If Not (m_Accessible) Then
            ASSERT_Util.ASSERT(New Guid("{073405D9-B86E-4010-A11D-21A58FDEBC56}"), "Cannot add Bucket when ThreadMesher has already begun.")
            Return
        End If

        m_BucketPile.Add(Bucket)
    End Sub
    Public Shared Function MeshParams() As IOnMeshParameters
        ' This is a Static local, so it is built on the first call and every later call returns
        ' the same instance; a change made through it is seen by all callers.
        Static cg As OnMeshParameters
        If Not (cg Is Nothing) Then Return cg

        cg = New OnMeshParameters
        cg.m_bComputeCurvature = False
        cg.m_bCustomSettings = True
        cg.m_bJaggedSeams = True
        cg.m_bRefine = False
        cg.m_bSimplePlanes = False
        cg.m_grid_min_count = 100
        cg.m_grid_max_count = 1000
        Return cg
    End Function

    Public Sub Start(ByVal bUseThreads As Boolean)

        If Not (Accessible) Then
            ASSERT_Util.ASSERT(New Guid("{B91FA557-E4DC-43b6-AC15-657052FAAE74}"), "Meshing cannot start if the mesher engine is not accessible")
            Return
        End If

        m_Accessible = False

        If (bUseThreads) Then
            'New thread has to be made.
            Dim thr As New Thread(AddressOf Start_Threaded)
            thr.IsBackground = True
            thr.Name = "Grasshopper:MeshingMasterThread"
            ' Start returns right away on this path; the flags reset later on the background
            ' thread, when the walk ends.
            thr.Start()
        Else
            'Otherwise, start regularly.
            Start_Regular()
        End If
    End Sub
    Private Sub Start_Threaded()
        Start_Regular()
        Return
    End Sub
    Private Sub Start_Regular()
        For Each bucket In m_BucketPile
            ' The abort flag is checked only between buckets, so a bucket that has already begun
            ' is not interrupted.
            If (m_AbortRequested) Then GoTo finalise

            ' Only buckets still in the null state are begun, each with this mesher passed in;
            ' buckets already meshing or finished are skipped.
            If (bucket.MeshingState = GH_BucketMesherState.null) Then bucket.BeginMeshing(Me)
        Next

finalise:
        ' Reached both after a normal end and after an abort. Either way the queue is emptied and
        ' both flags are reset, so the mesher accepts new buckets again.
        m_BucketPile.Clear()
        m_Accessible = True
        m_AbortRequested = False

        RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().DeferredRedraw()

        Return
    End Sub

    Public Sub RequestAbort()
        m_AbortRequested = True
    End Sub
End Class
End Namespace
