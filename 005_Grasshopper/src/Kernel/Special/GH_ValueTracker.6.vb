' Records each batch of numbers that flows through this floating parameter as a time-stamped row,
' and keeps only the rows inside a trailing period. It also holds settings for that period, an
' update interval, a value domain and a graph colour. OnVolatileDataCollected flattens the
' incoming tree into one array, passes it to VT_Recording.Add, then calls CleanRecording to drop
' rows older than the period. VT_Recording tracks the minimum and maximum over all stored values
' and rebuilds them whenever old rows are removed. The menu handlers and properties change the
' same fields that Write stores.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Drawing

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_ValueTracker
    Inherits GH_Param(Of GH_Number)

#Region " Basic component information "
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ValueTrackerAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{615367B4-C9D0-4cb7-986C-CB861226136F}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ValueTracker_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Timed numbers"
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

#End Region

#Region " Component properties "
    ''' <summary>
    ''' Length of the trailing window in seconds, because CleanRecording multiplies it by
    ''' TicksPerSecond. The setter accepts any value without checks and does not trim the recording.
    ''' </summary>
    Public Property Period() As Integer
      Get
        Return m_period
      End Get
      Set(ByVal value As Integer)
        m_period = value
      End Set
    End Property

    ''' <summary>
    ''' The menu offers 0, 25, 100, 1000 and 10000, labelled in milliseconds. Any value at or below
    ''' zero shows as No updates.
    ''' </summary>
    Public Property UpdateFrequency() As Integer
      Get
        Return m_update
      End Get
      Set(ByVal value As Integer)
        m_update = value
      End Set
    End Property

    Public Property Domain() As Interval
      Get
        Return m_domain
      End Get
      Set(ByVal value As Interval)
        m_domain = value
      End Set
    End Property

    ''' <summary>
    ''' Unlike the menu toggle, setting this property does not call CleanRecording.
    ''' </summary>
    Public Property AutoDomain() As Boolean
      Get
        Return m_autodomain
      End Get
      Set(ByVal value As Boolean)
        m_autodomain = value
      End Set
    End Property

    Public Property GraphColour() As Color
      Get
        Return m_graphcolour
      End Get
      Set(ByVal value As Color)
        m_graphcolour = value
      End Set
    End Property
#End Region

#Region " Menu handlers "
    ''' <summary>
    ''' Each choice carries its value in the item Tag and is checked when it equals the current
    ''' field. A value set through the properties that is not in these lists leaves no item checked.
    ''' </summary>
    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As ToolStripDropDown)
      MyBase.Menu_AppendDerivedItems(iMenu)

      Dim timem As ToolStripMenuItem
      Dim upm As ToolStripMenuItem
      Dim unim As ToolStripMenuItem

      timem = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Period", Nothing, Nothing, Nothing, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "1 second", AddressOf PeriodItemClicked, Nothing, 1, True, m_period = 1)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "5 seconds", AddressOf PeriodItemClicked, Nothing, 5, True, m_period = 5)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "10 seconds", AddressOf PeriodItemClicked, Nothing, 10, True, m_period = 10)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "30 seconds", AddressOf PeriodItemClicked, Nothing, 30, True, m_period = 30)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "1 minute", AddressOf PeriodItemClicked, Nothing, 60, True, m_period = 60)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "2 minutes", AddressOf PeriodItemClicked, Nothing, 120, True, m_period = 120)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "5 minutes", AddressOf PeriodItemClicked, Nothing, 300, True, m_period = 300)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "10 minutes", AddressOf PeriodItemClicked, Nothing, 600, True, m_period = 600)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "30 minutes", AddressOf PeriodItemClicked, Nothing, 1800, True, m_period = 1800)
      GH_DocumentObject.Menu_AppendGenericMenuItem(timem.DropDown, "1 hour", AddressOf PeriodItemClicked, Nothing, 3600, True, m_period = 3600)

      upm = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Update", Nothing, Nothing, Nothing, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(upm.DropDown, "No updates", AddressOf UpdateItemClicked, Nothing, 0, True, m_update <= 0)
      GH_DocumentObject.Menu_AppendGenericMenuItem(upm.DropDown, "Excruciating (10 s.)", AddressOf UpdateItemClicked, Nothing, 10000, True, m_update = 10000)
      GH_DocumentObject.Menu_AppendGenericMenuItem(upm.DropDown, "Slow (1 s.)", AddressOf UpdateItemClicked, Nothing, 1000, True, m_update = 1000)
      GH_DocumentObject.Menu_AppendGenericMenuItem(upm.DropDown, "Jagged (100 ms.)", AddressOf UpdateItemClicked, Nothing, 100, True, m_update = 100)
      GH_DocumentObject.Menu_AppendGenericMenuItem(upm.DropDown, "Smooth (25 ms.)", AddressOf UpdateItemClicked, Nothing, 25, True, m_update = 25)

      GH_DocumentObject.Menu_AppendSeparator(iMenu)

      unim = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Domain", Nothing, Nothing, Nothing, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(unim.DropDown, "Automatic Domain", AddressOf AutoDomainClicked, Nothing, Nothing, True, m_autodomain)
      ' The text box starts with the current domain. DomainTextChanged validates as the user
      ' types, and DomainKeyDown applies the value.
      GH_DocumentObject.Menu_AppendGenericTextItem(unim.DropDown, GH_Format.FormatInterval(m_domain), AddressOf DomainKeyDown, AddressOf DomainTextChanged, True, -1, True)

      GH_DocumentObject.Menu_AppendGenericColourPicker(iMenu, "Graph Colour", m_graphcolour, True, AddressOf ColourPickerChanged)
    End Sub

    ''' <summary>
    ''' The Tag holds the period in seconds. If the cast fails, the exception is swallowed and
    ''' m_period keeps its old value.
    ''' </summary>
    Private Sub PeriodItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Try
        Dim tsm As ToolStripMenuItem
        tsm = CType(sender, ToolStripMenuItem)
        m_period = DirectCast(tsm.Tag, Integer)
        GH_InstanceServer.RegenCanvas()
      Catch ex As Exception
      End Try
    End Sub
    Private Sub UpdateItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Try
        Dim tsm As ToolStripMenuItem
        tsm = CType(sender, ToolStripMenuItem)
        m_update = DirectCast(tsm.Tag, Integer)
        GH_InstanceServer.RegenCanvas()
      Catch ex As Exception
      End Try
    End Sub
    ''' <summary>
    ''' Flips the flag and then trims the recording to the current period.
    ''' </summary>
    Private Sub AutoDomainClicked(ByVal sender As Object, ByVal e As EventArgs)
      m_autodomain = Not m_autodomain
      CleanRecording()
    End Sub
    Private Sub DomainKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
      Dim dom As Interval
      Select Case e.KeyCode
        Case Keys.Escape, Keys.Cancel
          sender.CloseEntireMenuStructure()
        ' A parsed interval replaces the domain and turns automatic domain off. Unparseable text
        ' is discarded, but the menu still closes.
        Case Keys.Enter, Keys.Return
          If GH_Convert.ToInterval(sender.Text, dom, GH_Conversion.Both) Then
            m_domain = dom : m_autodomain = False
          End If
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
    ''' <summary>
    ''' Gives live feedback only. The text turns red while it cannot be read as an interval, and no
    ''' field changes here.
    ''' </summary>
    Private Sub DomainTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal nText As String)
      Dim dom As Interval
      If GH_Convert.ToInterval(sender.Text, dom, GH_Conversion.Both) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = System.Drawing.SystemColors.WindowText
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If
    End Sub
    Private Sub ColourPickerChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
      m_graphcolour = e.Colour
    End Sub
#End Region

#Region " Data management "
    Partial Public Class VT_Recording

      Public Sub New()
        ResetLimits()
      End Sub
      ''' <summary>
      ''' Rows are stamped with DateTime.Now.Ticks, in 100-nanosecond units, and keep the passed
      ''' array itself. NaN entries are skipped for the limits, so adding {3, NaN, -1} to an empty
      ''' recording gives min -1 and max 3.
      ''' </summary>
      Public Sub Add(ByVal values() As Double)
        Dim dp As New VT_DataPoint
        dp.m_time = System.DateTime.Now.Ticks
        dp.m_data = values

        m_data.Add(dp)
        For i As Integer = 0 To values.Length - 1
          If Double.IsNaN(values(i)) Then Continue For
          m_min = Math.Min(m_min, values(i))
          m_max = Math.Max(m_max, values(i))
        Next
      End Sub
      Public ReadOnly Property Count() As Integer
        Get
          Return m_data.Count
        End Get
      End Property
      Default Public ReadOnly Property Item(ByVal index As Integer) As VT_DataPoint
        Get
          Return m_data(index)
        End Get
      End Property
      ''' <summary>
      ''' RemoveRange throws if N exceeds Count. The limits are rebuilt by rescanning every
      ''' remaining row, so the cost grows with the recording size.
      ''' </summary>
      Public Sub RemoveOldestItems(ByVal N As Integer)
        m_data.RemoveRange(0, N)
        ResetLimits()
      End Sub
      ''' <summary>
      ''' Starts from the opposite extremes so the first real value replaces both. If every stored
      ''' value is NaN, the limits stay at Double.MaxValue and Double.MinValue.
      ''' </summary>
      Private Sub ResetLimits()
        m_min = Double.MaxValue
        m_max = Double.MinValue
        For i As Integer = 0 To m_data.Count - 1
          For j As Integer = 0 To m_data(i).m_data.Length - 1
            If Double.IsNaN(m_data(i).m_data(j)) Then Continue For
            m_min = Math.Min(m_min, m_data(i).m_data(j))
            m_max = Math.Max(m_max, m_data(i).m_data(j))
          Next
        Next
      End Sub
      Public ReadOnly Property MinimumValue() As Double
        Get
          ' An empty recording reports 0 instead of the sentinel extremes.
          If m_data.Count = 0 Then Return 0.0
          Return m_min
        End Get
      End Property
      Public ReadOnly Property MaximumValue() As Double
        Get
          If m_data.Count = 0 Then Return 0.0
          Return m_max
        End Get
      End Property
    End Class

    Public ReadOnly Property Recording() As VT_Recording
      Get
        Return m_recording
      End Get
    End Property

    ''' <summary>
    ''' Finds the first row whose time lies within the last m_period seconds and removes the rows
    ''' before it, except the one just before the window. For example, if the first in-window row is
    ''' index 6, n0 is 5, so rows 0 to 4 go and row 5 becomes the oldest. Nothing is removed when n0
    ''' is 2 or less, or when no row is in the window.
    ''' </summary>
    Public Sub CleanRecording()
      If m_recording Is Nothing Then Return

      Dim t1 As Long
      Dim t0 As Long = DateTime.Now.Ticks - Me.m_period * System.TimeSpan.TicksPerSecond
      Dim n0 As Integer
      For i As Integer = 0 To m_recording.Count - 1
        t1 = m_recording(i).m_time
        If t1 >= t0 Then
          n0 = i - 1
          If n0 > 2 Then
            m_recording.RemoveOldestItems(n0)
          End If
          Return
        End If
      Next
    End Sub

    ''' <summary>
    ''' Flattens all branches, in order, into one list. Null or invalid items become NaN, so each
    ''' value keeps its position and every row has one entry per item.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      Dim Values As New List(Of Double)(1000)
      For Each Branch As List(Of GH_Number) In m_data.Branches
        For Each item As GH_Number In Branch
          If item Is Nothing Then
            Values.Add(Double.NaN)
          Else
            If item.IsValid Then
              Values.Add(item.Value)
            Else
              Values.Add(Double.NaN)
            End If
          End If
        Next
      Next

      ' The recording is discarded when it is empty or when the number of incoming values differs
      ' from the first row's length. This way all rows always share one length.
      If Not m_recording Is Nothing Then
        If m_recording.Count = 0 Then
          m_recording = Nothing
        Else
          Dim a As VT_DataPoint = m_recording.Item(0)
          If a.m_data.Length <> Values.Count Then
            m_recording = Nothing
          End If
        End If
      End If

      ' After a reset, a new recording starts with just this row, and the trim then applies the
      ' current period.
      If m_recording Is Nothing Then m_recording = New VT_Recording
      m_recording.Add(Values.ToArray)
      CleanRecording()
    End Sub
#End Region

    ''' <summary>
    ''' The domain is stored as two indexed doubles under one key, T0 at index 0 and T1 at index 1.
    ''' The base class writes the rest, and its result is returned.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("TrackerPeriod", m_period)
      writer.SetInt32("TrackerUpdate", m_update)
      writer.SetBoolean("TrackerAutoDomain", m_autodomain)
      writer.SetDouble("TrackerDomain", 0, m_domain.T0)
      writer.SetDouble("TrackerDomain", 1, m_domain.T1)
      writer.SetDrawingColor("TrackerColour", m_graphcolour)
      Return MyBase.Write(writer)
    End Function
  End Class
End Namespace
