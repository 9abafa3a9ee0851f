' Records the numbers that flow through a floating Grasshopper parameter over time. Each time
' volatile data is collected, every number in the tree is flattened into one timestamped row of
' doubles and appended to a VT_Recording. Rows older than the chosen period are then trimmed. The
' context menu edits the period (seconds), the update interval (milliseconds), the domain (manual
' or automatic) and the graph colour. These are held in fields that the public properties expose
' and Write saves. VT_Recording keeps rows oldest-first and caches the minimum and maximum over
' all non-NaN samples.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports GH_IO.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_ValueTracker
    Inherits GH_Param(Of GH_Number)

    ''' <summary>
    ''' Creates an instance of a ValueTracker parameter
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Timed numbers", "Number Tracer", "Data that is tracked during the runtime of Grasshopper.", "Params", "Util"))
      ' Defaults are a 60 second window, a 100 ms update interval, a -1 to +1 domain and a dim
      ' gray graph, in the same units as the Period and Update menu tags.
      m_period = 60.0
      m_update = 100
      m_domain = New Interval()
      m_domain.Set(-1.0, +1.0)
      m_graphcolour = Color.DimGray

    End Sub

    Public Overrides Sub CreateAttributes()
      ' The parameter's canvas appearance is handed to a GH_ValueTrackerAttributes bound to this
      ' instance.
      m_attributes = New GH_ValueTrackerAttributes(Me)
    End Sub


    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The GUID identifies this parameter type in saved documents, so it must not change.
        Return New Guid("{615367B4-C9D0-4cb7-986C-CB861226136F}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ValueTracker_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return Grasshopper.Kernel.GH_ParamKind.floating
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Timed numbers"
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    ''' <summary>
    ''' Period is in seconds; CleanRecording converts it at 10,000,000 ticks per second.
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
    ''' UpdateFrequency is in milliseconds; the menu treats zero or any negative value as "No
    ''' updates".
    ''' </summary>
    Public Property UpdateFrequency() As Integer
      Get
        Return m_update
      End Get
      Set(ByVal value As Integer)
        m_update = value
      End Set
    End Property
    ''' <summary>
    ''' Setting Domain here leaves AutoDomain as it is, whereas accepting a domain typed in the menu
    ''' switches AutoDomain off.
    ''' </summary>
    Public Property Domain() As Interval
      Get
        Return m_domain
      End Get
      Set(ByVal value As Interval)
        m_domain = value
      End Set
    End Property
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

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      Dim tsi As ToolStripMenuItem
      ' Each option's Tag carries its value (seconds here, milliseconds under Update), and an
      ' option is checked when that value equals the current field, so a custom value checks no
      ' option.
      tsi = GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Period", Nothing, Nothing, Nothing, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "1 second", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 1, True, (m_period = 1))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "5 seconds", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 5, True, (m_period = 5))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "10 seconds", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 10, True, (m_period = 10))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "30 seconds", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 30, True, (m_period = 30))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "1 minute", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 60, True, (m_period = 60))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "2 minutes", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 120, True, (m_period = 120))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "5 minutes", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 5 * 60, True, (m_period = 300))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "10 minutes", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 10 * 60, True, (m_period = 600))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "30 minutes", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 30 * 60, True, (m_period = 30 * 60))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "1 hour", New EventHandler(AddressOf Me.PeriodItemClicked), Nothing, 60 * 60, True, (m_period = 60 * 60))
      tsi = GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Update", Nothing, Nothing, Nothing, True, False)
      ' Any value of zero or below checks "No updates", not just zero itself.
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "No updates", New EventHandler(AddressOf Me.UpdateItemClicked), Nothing, 0, True, (m_update <= 0))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "Excruciating (10 s.)", New EventHandler(AddressOf Me.UpdateItemClicked), Nothing, 10 * 1000, True, (m_update = 10 * 1000))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "Slow (1 s.)", New EventHandler(AddressOf Me.UpdateItemClicked), Nothing, 1000, True, (m_update = 1000))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "Jagged (100 ms.)", New EventHandler(AddressOf Me.UpdateItemClicked), Nothing, 100, True, (m_update = 100))
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "Smooth (25 ms.)", New EventHandler(AddressOf Me.UpdateItemClicked), Nothing, 25, True, (m_update = 25))

      GH_DocumentObject.Menu_AppendSeparator(menu)

      tsi = GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Domain", Nothing, Nothing, Nothing, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(tsi.DropDown, "Automatic Domain", New EventHandler(AddressOf Me.AutoDomainClicked), Nothing, Nothing, True, m_autodomain)
      ' The text box starts with the current domain; DomainTextChanged colours invalid text while
      ' typing and DomainKeyDown commits on Return.
      GH_DocumentObject.Menu_AppendGenericTextItem(tsi.DropDown, GH_Format.FormatInterval(m_domain), AddressOf Me.DomainKeyDown, AddressOf Me.DomainTextChanged, True, -1, True)
      GH_DocumentObject.Menu_AppendGenericColourPicker(menu, "Graph Colour", m_graphcolour, True, AddressOf Me.ColourPickerChanged)
    End Sub
    Private Sub PeriodItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Try
        ' If the sender is not a menu item or its Tag cannot convert, the empty Catch swallows the
        ' error and the period stays unchanged.
        Dim tsi As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        ' The new period does not trim anything now; older rows go at the next CleanRecording, run
        ' after the next data collection or an auto-domain toggle.
        m_period = tsi.Tag
        GH_InstanceServer.RedrawCanvas()
      Catch ex As Exception
      End Try
    End Sub
    Private Sub UpdateItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Try
        Dim tsi As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        m_update = tsi.Tag
        GH_InstanceServer.RedrawCanvas()
      Catch ex As Exception
      End Try
    End Sub
    Private Sub AutoDomainClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Toggling also runs CleanRecording, so rows outside the current period are dropped at once.
      m_autodomain = (Not m_autodomain)
      Me.CleanRecording()
    End Sub
    Private Sub DomainKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
      Dim iDomain As Interval
      ' Escape or Cancel closes the menu and keeps the previous domain.
      If (e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Cancel) Then
        sender.CloseEntireMenuStructure()
      ElseIf (e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Return) Then
        ' Text that does not parse is ignored, but the menu still closes below, so the typed text
        ' is lost.
        If (GH_Convert.ToInterval(sender.Text, iDomain, GH_Conversion.Both)) Then
          m_domain = iDomain
          m_autodomain = False
        End If
        sender.CloseEntireMenuStructure()
      End If
    End Sub
    Private Sub DomainTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal nText As String)
      Dim iDomain As Interval
      ' The entered text is only validated here for colour feedback; nothing is stored until
      ' Return.
      If (GH_Convert.ToInterval(sender.Text, iDomain, GH_Conversion.Both)) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If
    End Sub
    Private Sub ColourPickerChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
      ' Only the field changes; the graph shows the new colour on the next redraw.
      m_graphcolour = e.Colour
    End Sub

    ''' <summary>
    ''' Object recording the tracking data.
    ''' </summary>
    Public ReadOnly Property Recording() As VT_Recording
      Get
        Return m_recording
      End Get
    End Property
    ''' <summary>
    ''' Nothing happens with no recording; rows are assumed ordered by time, oldest first, as
    ''' VT_Recording.Add appends them.
    ''' </summary>
    Public Sub CleanRecording()
      If (m_recording Is Nothing) Then Return

      ' Ticks are 100 ns, so a 60 s period gives a cutoff 600,000,000 ticks before now.
      Dim cutoff As Long = DateTime.Now.Ticks - (m_period * 10000000L)

      Dim ni As Integer
      Dim cut As Integer
      For ni = 0 To m_recording.Count - 1
        ' The scan stops at the first row inside the window; if every row is older, the loop ends
        ' without removing any.
        If (m_recording(ni).m_time >= cutoff) Then
          ' One row just before the window is kept: with the first recent row at index 10, cut is
          ' 9, removing indices 0 to 8 and leaving old row 9 first.
          cut = ni - 1
          ' When the first recent row is at index 3 or lower, up to two stale rows are left in
          ' place.
          If cut <= 2 Then Exit For
          m_recording.RemoveOldestItems(cut)
          Exit For
        End If
      Next
    End Sub
    Protected Overrides Sub OnVolatileDataCollected()
      ' 1000 is only the starting capacity of the list, not a limit on how many values are
      ' recorded.
      Const capacity As Integer = 1000
      Dim values As List(Of Double) = New List(Of Double)(capacity)

      Dim branch As List(Of GH_Number)
      Dim number As GH_Number
      For Each branch In m_data.Branches
        For Each number In branch
          ' Null and invalid items become NaN rather than being skipped, so each position in a row
          ' keeps referring to the same item across rows.
          If (number Is Nothing) Then
            values.Add(Double.NaN)
          ElseIf (number.IsValid) Then
            values.Add(number.Value)
          Else
            values.Add(Double.NaN)
          End If
        Next
      Next

      If (m_recording IsNot Nothing) Then
        If (m_recording.Count = 0) Then
          m_recording = Nothing
        ElseIf (m_recording(0).m_data.Length <> values.Count) Then
          m_recording = Nothing
        End If
      End If
      If (m_recording Is Nothing) Then
        m_recording = New VT_Recording
      End If

      m_recording.Add(values.ToArray)
      ' Trimming follows each Add, so the recording spans roughly one period plus one older row.
      Me.CleanRecording()
    End Sub
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("TrackerPeriod", m_period)
      writer.SetInt32("TrackerUpdate", m_update)
      writer.SetBoolean("TrackerAutoDomain", m_autodomain)
      ' Both domain ends share one key, told apart by the indices 0 and 1.
      writer.SetDouble("TrackerDomain", 0, m_domain.T0)
      writer.SetDouble("TrackerDomain", 1, m_domain.T1)
      writer.SetDrawingColor("TrackerColour", m_graphcolour)
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Holds timestamped rows in insertion order, with min and max limits cached over every non-NaN
    ''' sample.
    ''' </summary>
    Public Class VT_Recording
      Public Sub New()
        Me.ResetLimits()
      End Sub

      ''' <summary>
      ''' The list is public, so code that adds or removes rows directly bypasses the limit cache
      ''' and the oldest-first ordering CleanRecording relies on.
      ''' </summary>
      Public m_data As List(Of VT_DataPoint) = New List(Of VT_DataPoint)
      Public Sub Add(ByVal values As Double())
        Dim value As VT_DataPoint = New VT_DataPoint
        ' Rows are stamped with the local clock at the time they are added, not when the values
        ' were computed.
        value.m_time = DateTime.Now.Ticks
        value.m_data = values
        Me.m_data.Add(value)

        Dim i As Integer
        ' Limits only widen as rows are added. Math.Min and Math.Max return NaN when either
        ' argument is NaN, so NaN samples are left out of the cached limits.
        For i = 0 To values.Length - 1
          If (Double.IsNaN(values(i))) Then Continue For
          m_min = Math.Min(m_min, values(i))
          m_max = Math.Max(m_max, values(i))
        Next
      End Sub
      Public ReadOnly Property Count() As Integer
        Get
          Return Me.m_data.Count
        End Get
      End Property
      Default Public ReadOnly Property Item(ByVal index As Integer) As VT_DataPoint
        Get
          Return Me.m_data.Item(index)
        End Get
      End Property
      Public Sub RemoveOldestItems(ByVal N As Integer)
        ' Removed rows may have held the extremes, so the limits are rebuilt from scratch by
        ' scanning every remaining sample.
        Me.m_data.RemoveRange(0, N)
        Me.ResetLimits()
      End Sub

      ''' <summary>
      ''' Cached minimum value.
      ''' </summary>
      Private m_min As Double
      ''' <summary>
      ''' Cached maximum value.
      ''' </summary>
      Private m_max As Double
      ''' <summary>
      ''' Resets recording limits.
      ''' </summary>
      Private Sub ResetLimits()
        ' These sentinels are replaced by the first non-NaN sample; if every sample is NaN they
        ' stay, and MinimumValue and MaximumValue return them.
        m_min = Double.MaxValue
        m_max = Double.MinValue

        Dim i As Integer
        For i = 0 To Me.m_data.Count - 1
          Dim j As Integer
          For j = 0 To Me.m_data.Item(i).m_data.Length - 1
            If (Double.IsNaN(m_data(i).m_data(j))) Then Continue For
            m_min = Math.Min(m_min, m_data(i).m_data(j))
            m_max = Math.Max(m_max, m_data(i).m_data(j))
          Next
        Next
      End Sub
      ''' <summary>
      ''' Gets the cached minimum value.
      ''' </summary>
      Public ReadOnly Property MinimumValue() As Double
        Get
          ' An empty recording reports 0 instead of the sentinel values.
          If (Me.m_data.Count = 0) Then Return 0
          Return Me.m_min
        End Get
      End Property
      ''' <summary>
      ''' Gets the cached maximum value.
      ''' </summary>
      Public ReadOnly Property MaximumValue() As Double
        Get
          If (Me.m_data.Count = 0) Then Return 0
          Return Me.m_max
        End Get
      End Property

    End Class
  End Class


End Namespace
