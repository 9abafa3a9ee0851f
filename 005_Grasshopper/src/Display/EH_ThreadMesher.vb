' Collects bucket meshers into a pile and starts each one that has not begun yet, either on a
' background thread or on the calling thread. EH_ThreadMesher accepts buckets only while
' Accessible is True. Start sets it to False, walks the pile calling BeginMeshing on buckets whose
' state is null, then clears the pile, resets the abort flag, becomes accessible again and asks
' the active Rhino document for a deferred redraw. EH_ThreadMesherServer keeps one shared engine:
' AddBucket creates a fresh engine when none exists or the current one is busy, StartMeshing runs
' it, and RequestAbort flags the engine and drops it so the next bucket begins a new record.
Imports System
Imports System.Collections.Generic
Imports System.Threading

Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Grasshopper.Display
	''' <summary>
	''' Class that studies the state of the Bucket meshers.
	''' </summary>
	Public Class EH_ThreadMesher
		''' <summary>
		''' Buckets queued for the next Start; they are appended only while Accessible is True, and
		''' the pile is emptied at the end of every run.
		''' </summary>
		Protected m_BucketPile As List(Of IEH_BucketMesher)
		''' <summary>
		''' Checked before each bucket in Start_Regular, so an abort stops later buckets from
		''' beginning but does not reach a bucket whose BeginMeshing has already been called.
		''' </summary>
		Protected m_AbortRequested As Boolean = False
		''' <summary>
		''' False from the moment Start is called until Start_Regular finishes; AddBucket and Start
		''' refuse work while it is False.
		''' </summary>
		Protected m_Accessible As Boolean = True

		Public Sub New()
			m_BucketPile = New List(Of IEH_BucketMesher)
		End Sub

		Public ReadOnly Property Accessible() As Boolean
			Get
				Return m_Accessible
			End Get
		End Property


		Public Sub AddBucket(ByVal Bucket As IEH_BucketMesher)
			If (Accessible = False) Then
				ASSERT(New Guid("{073405D9-B86E-4010-A11D-21A58FDEBC56}"), "Cannot add Bucket when ThreadMesher has already begun.")
				Return
			End If

			m_BucketPile.Add(Bucket)
		End Sub


		''' <summary>
		''' Builds the mesh settings on the first call and returns the same instance on later calls
		''' through the Static local. Grid quad counts are bounded to 100..1000, with refinement and
		''' curvature off.
		''' </summary>
		Public Shared Function MeshParams() As IOnMeshParameters
			Static cachedParams As OnMeshParameters
			If (cachedParams Is Nothing = False) Then Return cachedParams
			cachedParams = New OnMeshParameters()
			cachedParams.m_bComputeCurvature = False
			cachedParams.m_bCustomSettings = True
			cachedParams.m_bJaggedSeams = True
			cachedParams.m_bRefine = False
			cachedParams.m_bSimplePlanes = False
			cachedParams.m_grid_min_count = 100
			cachedParams.m_grid_max_count = 1000

			Return cachedParams
		End Function

		Public Sub Start(ByVal bUseThreads As Boolean)
			If (Accessible = False) Then
				ASSERT(New Guid("{B91FA557-E4DC-43b6-AC15-657052FAAE74}"), "Meshing cannot start if the mesher engine is not accessible")
				Return
			End If

			' Set before branching so that a second Start or AddBucket made while the background
			' thread runs is rejected.
			m_Accessible = False

			If (bUseThreads = True) Then
				Dim accThread As New Thread(AddressOf Start_Threaded)
				accThread.IsBackground = True
				accThread.Name = "Grasshopper:MeshingMasterThread"
				accThread.Start()
			Else
				Start_Regular()
			End If
		End Sub
		Private Sub Start_Threaded()
			Start_Regular()
		End Sub
		Private Sub Start_Regular()
			For Each Bucket As IEH_BucketMesher In m_BucketPile
				If (m_AbortRequested = True) Then Exit For
				' Only buckets still in the null state are started; a bucket that is already
				' meshing or finished is skipped.
				If (Bucket.MeshingState = EH_BucketMesherState.null) Then Bucket.BeginMeshing(Me)
			Next

			' This reset also runs after an abort, so the engine can take a new pile afterwards.
			m_BucketPile.Clear()
			m_Accessible = True
			m_AbortRequested = False
			RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.DeferredRedraw()
		End Sub


		Public Sub RequestAbort()
			m_AbortRequested = True
		End Sub

	End Class


	Public NotInheritable Class EH_ThreadMesherServer

		Private Shared m_engine As EH_ThreadMesher
		Private Shared m_usethreading As Boolean = False

		Private Sub New()

		End Sub

		Public Shared Property UseThreading() As Boolean
			Get
				Return m_usethreading
			End Get
			Set(ByVal Value As Boolean)
				m_usethreading = Value
			End Set
		End Property

		''' <summary>
		''' Any previous engine is told to abort and discarded before a fresh one replaces it; a
		''' background run of the old engine keeps its own reference through the thread delegate.
		''' </summary>
		Public Shared Sub BeginNewRecord()
			If (Not (m_engine Is Nothing)) Then
				m_engine.RequestAbort()
				m_engine = Nothing
			End If

			m_engine = New EH_ThreadMesher()
		End Sub
		Public Shared Sub AddBucket(ByVal bucket As IEH_BucketMesher)
			If (m_engine Is Nothing) Then BeginNewRecord()
			' A running engine cannot take more buckets, so it is aborted and replaced, and the
			' bucket goes to the new engine.
			If (m_engine.Accessible = False) Then
				RequestAbort()
				BeginNewRecord()
			End If

			m_engine.AddBucket(bucket)
		End Sub
		Public Shared Sub StartMeshing()
			If (m_engine Is Nothing) Then Return
			If (m_engine.Accessible = False) Then Return

			' UseThreading decides whether the engine runs on a background thread or blocks the
			' caller until every bucket has begun.
			m_engine.Start(m_usethreading)
		End Sub

		Public Shared Sub RequestAbort()
			If (m_engine Is Nothing) Then Return
			m_engine.RequestAbort()
			m_engine = Nothing
		End Sub


	End Class
End Namespace
