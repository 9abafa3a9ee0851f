Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Drawing
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms


Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Floating number parameter that adds one snapshot of all its collected values to Recording
  ''' every time volatile data is collected.
  ''' </summary>
  Public Class GH_ValueTracker
    Inherits GH_Param(Of GH_Number)

    Private m_period As Integer 'Number of S from left to right of the canvas

    Private ReadOnly m_recording As VT_Recording 'Recorded values in the instance of the device
    Private m_updateFrequency As Integer 'Number of values =1/s between each recording 
    Private m_domain As Interval 'If autodomain is disabled : This range give the minimum and the maximum values on h
    Private m_autodomain As Boolean

    ''' <summary>
    ''' New Valuetracker to track the values of the output of a goo objects 
    ''' </summary>
    Public Sub New()

      ' Registered under Params > Util with item access, and hidden by the Exposure flags below.
      MyBase.New("Value Tracker", "Tracker", "Tracks the output values", "Params", "Util", GH_ParamAccess.item)

      ' The recording is created once and the field is ReadOnly, so CleanRecording empties this
      ' same list rather than replacing it.
      Me.m_recording = New VT_Recording
      ' Defaults are a period of 10, an update frequency of 1, and a fixed domain from 0 to 1 with
      ' autodomain off.
      Me.m_period = 10
      Me.m_updateFrequency = 1
      Me.m_domain = New Interval(0.0, 1.0)
      Me.m_autodomain = False
    End Sub

    ' UI
    Dim m_graphColour As Color = GH_GraphColour.GetColour(TypeName)


    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ParamAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("B9AE5829-E9FD-4445-AEBE-BA19F8957247")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.e_curveCurvature
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Value Tracker"
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.hidden
      End Get
    End Property


    '''<summary>The value tracker live period (after this period time the oldest values are deleted</summary> 
    Public Property Period As Integer
      Get
        Return Me.m_period
      End Get
      Set(ByVal value As Integer)
        Me.m_period = value
      End Set
    End Property
    Public Property UpdateFrequency As Integer
      'the number of S between two updates of recorded values
      Get
        Return Me.m_updateFrequency
      End Get
      Set(ByVal value As Integer)
        Me.m_updateFrequency = value
      End Set
    End Property
    Public Property Domain As Interval
      Get
        Return Me.m_domain
      End Get
      Set(ByVal value As Interval)
        Me.m_domain = value
      End Set
    End Property
    Public Property AutoDomain As Boolean
      '''' <value>Indicates if the y-domain should automatically adjust to the available data (True) or should be fixed to the values in <see cref="Domain"/> (False).</value>
      Get
        Return Me.m_autodomain
      End Get
      Set(ByVal value As Boolean)
        Me.m_autodomain = value
      End Set
    End Property
    Public Property GraphColour As Color
      '''' <summary>Actual color of the graph on the GH canvas</summary>
      Get
        Return Me.m_graphColour
      End Get
      Set(ByVal value As Color)
        Me.m_graphColour = value
      End Set
    End Property


    ' Define Menu items
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)

    End Sub


    ''' <summary> Handles the recording of the states at each update computation</summary> 
    Public ReadOnly Property Recording As VT_Recording
      Get
        Return Me.m_recording
      End Get
    End Property
    ''' <summary> Clean the recorded states </summary> 
    Public Sub CleanRecording()
      ' Removing Count of the oldest items empties the list. On an empty recording,
      ' RemoveOldestItems gets 0 and returns at once.
      Me.m_recording.RemoveOldestItems(Me.m_recording.Count)
    End Sub

    ''' <summary> Handles the recording of the states at each update computation</summary> 
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
      'read the output values of goo list
      Dim N As Integer = VolatileDataCount
      ' When N is 0 this declares O(0 To -1), an empty array, so an empty snapshot is still
      ' recorded.
      Dim O(0 To N - 1) As Double
      Dim i As Integer = 0
      For Each item As IGH_Goo In VolatileData.AllData(False)
        ' Keeps the index inside O if AllData yields more items than VolatileDataCount.
        If i >= N Then Exit For
        Dim number As GH_Number = TryCast(item, GH_Number)
        ' Items that are not GH_Number leave their slot at 0.0. The index still advances, so each
        ' slot matches its item's position in the data.
        If number IsNot Nothing Then O(i) = number.Value
        i += 1
      Next

      ' Nothing in this method trims the recording to Period. Only RemoveOldestItems removes
      ' entries.
      Me.m_recording.Add(O)
      Me.Attributes.ExpireLayout()

    End Sub
    ''' <value>Handles the serialisation (saving)</value>
    ''' <returns>True when the component is correctly save</returns>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Read does not read MINV or MAXV back; only the base state is restored on load.
      writer.SetDouble("MINV", Me.Recording.MinimumValue)
      writer.SetDouble("MAXV", Me.Recording.MaximumValue)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)

      Return rc
    End Function

    ''' <summary>Handles the recording of the states at each update computation</summary>
    Public Class VT_Recording
      ''' <summary>
      ''' Snapshots are kept oldest first. Index 0 is the oldest, which is what RemoveOldestItems
      ''' drops.
      ''' </summary>
      Private m_recordeditems As List(Of VT_DataPoint)

      Public Sub Add(values As Double())
        Me.m_recordeditems.Add(New VT_DataPoint(values))

      End Sub

      Public Sub New()
        Me.m_recordeditems = New List(Of VT_DataPoint)
      End Sub

      Public ReadOnly Property Count As Integer
        Get
          Return Me.m_recordeditems.Count
        End Get
      End Property

      Default Public ReadOnly Property Item(ByVal index As Integer) As VT_DataPoint
        Get
          Return Me.m_recordeditems.Item(index)
        End Get
      End Property

      Public Sub RemoveOldestItems(ByVal N As Integer)
        ' Zero or negative N does nothing. An N larger than Count is clamped, so asking for too
        ' many clears the list instead of throwing.
        If N <= 0 Then Return
        Me.m_recordeditems.RemoveRange(0, Math.Min(N, Me.m_recordeditems.Count))
      End Sub

      Public ReadOnly Property MinimumValue As Double
        Get
          ' An empty recording reports 0.0. If every snapshot holds no values, the Double.MaxValue
          ' seed is returned instead.
          If Me.m_recordeditems.Count = 0 Then Return 0.0
          Dim rc As Double = Double.MaxValue
          For Each point As VT_DataPoint In Me.m_recordeditems
            For Each value As Double In point.Values
              rc = Math.Min(rc, value)
            Next
          Next
          Return rc
        End Get
      End Property

      Public ReadOnly Property MaximumValue As Double
        Get
          ' An empty recording reports 0.0. If every snapshot holds no values, the Double.MinValue
          ' seed is returned instead.
          If Me.m_recordeditems.Count = 0 Then Return 0.0
          Dim rc As Double = Double.MinValue
          For Each point As VT_DataPoint In Me.m_recordeditems
            For Each value As Double In point.Values
              rc = Math.Max(rc, value)
            Next
          Next
          Return rc
        End Get
      End Property

    End Class

    Public Class VT_DataPoint 'Inline Class
      Public Sub New(ByVal source As Double())
        ' ReDim to Count - 1 gives an array of the same length as source (an empty source gives an
        ' empty array). The copy means later changes to the caller's array do not reach this
        ' point.
        ReDim Me.Values(source.Count - 1)
        source.CopyTo(Me.Values, 0)
      End Sub
      ''' <summary>
      ''' Only the reference is ReadOnly; callers can still change the elements.
      ''' </summary>
      Public ReadOnly Values As Double()
    End Class


  End Class


End Namespace
