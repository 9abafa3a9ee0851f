' Records each solution's numbers as timestamped samples in a rolling history that a custom
' attributes object draws, and offers menu settings for the time window, update interval, value
' domain and graph colour. OnVolatileDataCollected flattens every branch into one array of
' doubles, adds it to the VT_Recording, and then calls CleanRecording to drop samples older than
' the period. VT_Recording keeps a running minimum and maximum that skip NaN entries, and rescans
' all samples after each removal. The menu handlers and the property setters write the same fields
' that Write saves before it hands off to the base parameter.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry
Imports Rhino

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_ValueTracker
    Inherits GH_Param(Of GH_Number)

#Region " Custom Attributes "

    ''' <summary>
    ''' Replaces the default attributes so that this parameter is drawn by
    ''' GH_ValueTrackerAttributes, which gets the owner passed in.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ValueTrackerAttributes(Me)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' A fixed identifier for this object type; it must stay the same so that saved documents can
    ''' be matched to it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{615367B4-C9D0-4cb7-986C-CB861226136F}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ValueTracker_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Timed numbers"
      End Get
    End Property

    ''' <summary>
    ''' The two exposure flags are combined with a bitwise Or.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' In seconds. Nothing validates the value, and CleanRecording converts it to ticks as given.
    ''' </summary>
    Public Property Period As Integer
      Get
        Return Me.m_period
      End Get
      Set(value As Integer)
        Me.m_period = value
      End Set
    End Property

    ''' <summary>
    ''' In milliseconds, going by the menu labels. The menu treats zero or less as no updates.
    ''' </summary>
    Public Property UpdateFrequency As Integer
      Get
        Return Me.m_update
      End Get
      Set(value As Integer)
        Me.m_update = value
      End Set
    End Property

    Public Property Domain As Interval
      Get
        Return Me.m_domain
      End Get
      Set(value As Interval)
        Me.m_domain = value
      End Set
    End Property

    Public Property AutoDomain As Boolean
      Get
        Return Me.m_autodomain
      End Get
      Set(value As Boolean)
        Me.m_autodomain = value
      End Set
    End Property

    Public Property GraphColour As System.Drawing.Color
      Get
        Return Me.m_graphcolour
      End Get
      Set(value As System.Drawing.Color)
        Me.m_graphcolour = value
      End Set
    End Property

#End Region

#Region " Menu Integration "

    ''' <summary>
    ''' Each checkable item is marked checked when it equals the current field value, and its Tag
    ''' holds the number that the shared click handler reads back.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As System.Windows.Forms.ToolStripDropDown)

      MyBase.AppendAdditionalMenuItems(menu)

      Dim mpm As ToolStripMenuItem = Menu_AppendItem(menu, "Period")
      Dim mp1 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "1 second", AddressOf PeriodItemClicked, True, Me.m_period = 1)
      Dim mp5 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "5 seconds", AddressOf PeriodItemClicked, True, Me.m_period = 5)
      Dim mp10 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "10 seconds", AddressOf PeriodItemClicked, True, Me.m_period = 10)
      Dim mp30 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "30 seconds", AddressOf PeriodItemClicked, True, Me.m_period = 30)
      Dim mp60 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "1 minute", AddressOf PeriodItemClicked, True, Me.m_period = 60)
      Dim mp120 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "2 minutes", AddressOf PeriodItemClicked, True, Me.m_period = 120)
      Dim mp300 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "5 minutes", AddressOf PeriodItemClicked, True, Me.m_period = 300)
      Dim mp600 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "10 minutes", AddressOf PeriodItemClicked, True, Me.m_period = 600)
      Dim mp1800 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "30 minutes", AddressOf PeriodItemClicked, True, Me.m_period = 1800)
      Dim mp3600 As ToolStripMenuItem = Menu_AppendItem(mpm.DropDown, "1 hour", AddressOf PeriodItemClicked, True, Me.m_period = 3600)

      mp1.Tag = 1
      mp5.Tag = 5
      mp10.Tag = 10
      mp30.Tag = 30
      mp60.Tag = 60
      mp120.Tag = 120
      mp300.Tag = 300
      mp600.Tag = 600
      mp1800.Tag = 1800
      mp3600.Tag = 3600

      Dim mum As ToolStripMenuItem = Menu_AppendItem(menu, "Update")
      ' Checked for any value at or below zero, so a negative setting also shows as "No updates".
      Dim mu0 As ToolStripMenuItem = Menu_AppendItem(mum.DropDown, "No updates", AddressOf UpdateItemClicked, True, Me.m_update <= 0)
      Dim mu10000 As ToolStripMenuItem = Menu_AppendItem(mum.DropDown, "Excruciating (10 s.)", AddressOf UpdateItemClicked, True, Me.m_update = 10000)
      Dim mu1000 As ToolStripMenuItem = Menu_AppendItem(mum.DropDown, "Slow (1 s.)", AddressOf UpdateItemClicked, True, Me.m_update = 1000)
      Dim mu100 As ToolStripMenuItem = Menu_AppendItem(mum.DropDown, "Jagged (100 ms.)", AddressOf UpdateItemClicked, True, Me.m_update = 100)
      Dim mu25 As ToolStripMenuItem = Menu_AppendItem(mum.DropDown, "Smooth (25 ms.)", AddressOf UpdateItemClicked, True, Me.m_update = 25)

      mu0.Tag = 0
      mu10000.Tag = 10000
      mu1000.Tag = 1000
      mu100.Tag = 100
      mu25.Tag = 25

      Menu_AppendSeparator(menu)

      Dim mdm As ToolStripMenuItem = Menu_AppendItem(menu, "Domain")
      Menu_AppendItem(mdm.DropDown, "Automatic Domain", AddressOf AutoDomainClicked, True, Me.m_autodomain)
      ' The text box starts with the current domain formatted as text. Typing only recolours it,
      ' and Enter commits it.
      Menu_AppendTextItem(mdm.DropDown, GH_Format.FormatInterval(Me.m_domain), AddressOf DomainKeyDown, AddressOf DomainTextChanged, True)

      Dim mcm As ToolStripMenuItem = Menu_AppendItem(menu, "Graph Colour")
      Menu_AppendColourPicker(mcm.DropDown, Me.m_graphcolour, AddressOf ColourPickerChanged)

    End Sub

    ''' <summary>
    ''' Takes the new period in seconds from the clicked item's Tag. Any failure is swallowed, and
    ''' if the cast throws the period stays as it was.
    ''' </summary>
    Private Sub PeriodItemClicked(sender As Object, e As EventArgs)
      Try
        Dim tag As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Me.m_period = DirectCast(tag.Tag, Integer)
        Instances.RedrawCanvas()
      Catch ex As Exception
      End Try
    End Sub

    Private Sub UpdateItemClicked(sender As Object, e As EventArgs)
      Try
        Dim tag As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Me.m_update = DirectCast(tag.Tag, Integer)
        Instances.RedrawCanvas()
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Toggles automatic domain and then trims the recording to the current period.
    ''' </summary>
    Private Sub AutoDomainClicked(sender As Object, e As EventArgs)
      Me.m_autodomain = Not Me.m_autodomain
      Me.CleanRecording()
    End Sub

    Private Sub DomainKeyDown(sender As GUI.GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Escape, Keys.Cancel
          sender.CloseEntireMenuStructure()
          Exit Select

        ' Parses the typed text as an interval. On success it sets the domain and turns automatic
        ' domain off, so a typed domain takes over. On failure the old domain stays. The menu
        ' closes in both cases.
        Case Keys.Enter, Keys.Return
          Dim interval As Interval = New Interval()
          If GH_Convert.ToInterval(sender.Text, interval, GH_Conversion.Both) Then
            Me.m_domain = interval
            Me.m_autodomain = False
          End If
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    ''' <summary>
    ''' Gives validity feedback only: the text turns red while it cannot be parsed, and the domain
    ''' is left unchanged.
    ''' </summary>
    Private Sub DomainTextChanged(sender As GUI.GH_MenuTextBox, nText As String)
      Dim interval As Interval = New Interval()
      If GH_Convert.ToInterval(sender.Text, interval, GH_Conversion.Both) Then
        sender.TextBoxItem.ForeColor = Drawing.SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Drawing.Color.Red
      End If
    End Sub

    Private Sub ColourPickerChanged(sender As GUI.GH_ColourPicker, e As GUI.Base.GH_ColourPickerEventArgs)
      Me.m_graphcolour = e.Colour
    End Sub

#End Region

#Region " Persistent collection "

    Partial Public Class VT_Recording
      Public Sub New()
        Me.m_data = New List(Of VT_DataPoint)()
        Me.ResetLimits()
      End Sub

      ''' <summary>
      ''' Stamps the sample with the current time in ticks and widens the limits incrementally,
      ''' skipping NaN values because they mark missing or invalid inputs.
      ''' </summary>
      Public Sub Add(values As Double())
        Dim data As New VT_DataPoint()
        data.m_time = DateTime.Now.Ticks
        data.m_data = values
        m_data.Add(data)

        For i As Integer = 0 To values.Length - 1
          If Double.IsNaN(values(i)) Then Continue For
          Me.m_min = Math.Min(Me.m_min, values(i))
          Me.m_max = Math.Max(Me.m_max, values(i))
        Next
      End Sub

      Public ReadOnly Property Count As Integer
        Get
          Return Me.m_data.Count
        End Get
      End Property

      Default Public ReadOnly Property Item(index As Integer) As VT_DataPoint
        Get
          Return Me.m_data(index)
        End Get
      End Property

      ''' <summary>
      ''' RemoveRange throws if N is larger than Count. The limits are fully recomputed because the
      ''' removed samples may have held the extremes.
      ''' </summary>
      Public Sub RemoveOldestItems(N As Integer)
        Me.m_data.RemoveRange(0, N)
        Me.ResetLimits()
      End Sub

      ''' <summary>
      ''' Starts from inverted sentinels so that the first real value replaces both. If every value
      ''' is NaN, the sentinels remain and the limit properties return them.
      ''' </summary>
      Private Sub ResetLimits()
        Me.m_min = [Double].MaxValue
        Me.m_max = [Double].MinValue

        For i As Integer = 0 To Me.m_data.Count - 1
          For j As Integer = 0 To Me.m_data(i).m_data.Length - 1
            If Double.IsNaN(Me.m_data(i).m_data(j)) Then Continue For
            Me.m_min = Math.Min(Me.m_min, Me.m_data(i).m_data(j))
            Me.m_max = Math.Max(Me.m_max, Me.m_data(i).m_data(j))
          Next
        Next
      End Sub

      ''' <summary>
      ''' Returns 0 only for an empty recording. A recording made up only of NaN values returns the
      ''' sentinel.
      ''' </summary>
      Public ReadOnly Property MinimumValue As Double
        Get
          If m_data.Count = 0 Then Return 0
          Return Me.m_min
        End Get
      End Property

      Public ReadOnly Property MaximumValue As Double
        Get
          If m_data.Count = 0 Then Return 0
          Return Me.m_max
        End Get
      End Property
    End Class

    Public ReadOnly Property Recording As GH_ValueTracker.VT_Recording
      Get
        Return Me.m_recording
      End Get
    End Property

    ''' <summary>
    ''' The cutoff is now minus the period, at 10,000,000 ticks per second. The loop finds the first
    ''' sample at or after the cutoff, removes i - 1 samples before it, and keeps one older sample.
    ''' For example, with a period of 5 and the first recent sample at index 6, count is 5, so
    ''' indices 0 to 4 go and index 5 stays. A count of 2 or less removes nothing, and if no sample
    ''' is recent, nothing is removed.
    ''' </summary>
    Public Sub CleanRecording()
      If m_recording Is Nothing Then Return
      Dim timevalue As Long = DateTime.Now.Ticks - (Me.m_period * 10000000L)
      For i As Integer = 0 To Me.m_recording.Count - 1
        If Me.m_recording(i).m_time < timevalue Then Continue For

        Dim count As Integer = i - 1
        If count <= 2 Then Exit For

        Me.m_recording.RemoveOldestItems(count)
        Exit For
      Next
    End Sub

    ''' <summary>
    ''' Flattens every branch in order into one list of doubles. A null or invalid item becomes NaN,
    ''' so every item keeps its position in the sample.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      Dim doubles As New List(Of Double)(1000)
      For Each branch As List(Of GH_Number) In m_data.Branches
        For Each v As GH_Number In branch
          If v Is Nothing Then doubles.Add(Double.NaN) : Continue For
          If v.IsValid Then doubles.Add(v.Value) : Continue For
          doubles.Add(Double.NaN)
        Next
      Next

      ' Discards the history when it is empty or when the item count differs from the first
      ' sample's. This keeps every stored sample the same length. For example, growing from 3
      ' inputs to 4 starts a new recording.
      If m_recording IsNot Nothing Then
        If m_recording.Count = 0 Then
          m_recording = Nothing
        ElseIf m_recording(0).m_data.Length <> doubles.Count Then
          m_recording = Nothing
        End If
      End If

      If m_recording Is Nothing Then m_recording = New GH_ValueTracker.VT_Recording()
      m_recording.Add(doubles.ToArray())
      CleanRecording()
    End Sub

    ''' <summary>
    ''' The domain is stored as two indexed values under one key, with index 0 for T0 and index 1
    ''' for T1. The base parameter data is written after the tracker settings.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("TrackerPeriod", Me.m_period)
      writer.SetInt32("TrackerUpdate", Me.m_update)
      writer.SetBoolean("TrackerAutoDomain", Me.m_autodomain)
      writer.SetDouble("TrackerDomain", 0, Me.m_domain.T0)
      writer.SetDouble("TrackerDomain", 1, Me.m_domain.T1)
      writer.SetDrawingColor("TrackerColour", Me.m_graphcolour)
      Return MyBase.Write(writer)
    End Function

#End Region

  End Class

End Namespace
