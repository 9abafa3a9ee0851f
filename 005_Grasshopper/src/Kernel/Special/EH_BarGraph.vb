' Shows a histogram of the incoming numbers. OnVolatileDataCollected splits the range between the
' smallest and largest usable value into BarCount equal-width bars, counts the values in each bar
' and scales every bar against the fullest one. The results stay in Bars and MaxBarIndex for the
' attributes object to draw. The component menu edits BarCount, which expires the solution so the
' bars are recomputed, and GraphColour, which only redraws the canvas. Mouse handlers let the
' object be resized by dragging its border, and Write/Read persist the bar count and colour ahead
' of the base parameter data.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports Grasshopper.GUI.Colours
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Plugin

Namespace Grasshopper.Kernel.Special


Public Class EH_BarGraph
  Inherits EH_Param(Of EH_Number)

#Region "Constructors"
  Public Sub New()
    MyBase.New(New EH_InstanceDescription("Bar Graph", "Bar Graph", "Bar graph representation of a set of numbers", "Params", "Special"), False)
  End Sub
  ''' <summary>
  ''' Only one attributes object is expected; an existing one triggers an assertion but is then
  ''' replaced.
  ''' </summary>
  Public Overrides Function CreateStandAloneAttributes() As Boolean
    If (Not Attributes Is Nothing) Then
      ASSERT(New System.Guid("{5D7F81BE-D4BB-4893-BF01-E7C8BDF80F01}"), "Attributes already exist")
    End If
    m_Attributes = New EH_BarGraphAttributes(Me)
    Return True
  End Function

#End Region

#Region "Properties"

  Public Overrides ReadOnly Property Kind(Optional ByVal bForceRecompute As Boolean = False) As EH_ParamKind
    Get
      Return EH_ParamKind.floating
    End Get
  End Property
  Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Number"
    End Get
  End Property

#End Region

#Region "Icon"
  Public Overrides ReadOnly Property Icon_24x24() As Bitmap
    Get
      Return My.Resources.Default_24x24_BarGraph
    End Get
  End Property
#End Region

#Region "Custom attributes"
  ''' <summary>
  ''' One histogram bin: the range it covers, how many values fell into it, and its height relative
  ''' to the fullest bin, from 0 to 1.
  ''' </summary>
  Public Class EH_BarData
    Public m_min As Double
    Public m_max As Double
    Public m_count As Integer
    Public m_percent As Double
    Public Sub New(ByVal min As Double, ByVal max As Double)
      m_min = min
      m_max = max
      m_count = 0
      m_percent = 0
    End Sub
  End Class

  ''' <summary>
  ''' Holds Nothing until the first data collection; after that, collection always leaves at least
  ''' one bar here.
  ''' </summary>
  Private m_bars As List(Of EH_BarData)
  Public ReadOnly Property Bars() As List(Of EH_BarData)
    Get
      Return m_bars
    End Get
  End Property

  ''' <summary>
  ''' Holds -1 until data has been collected, and MaxBar returns Nothing in that case.
  ''' </summary>
  Private m_maxindex As Integer = -1
  Public ReadOnly Property MaxBarIndex() As Integer
    Get
      Return m_maxindex
    End Get
  End Property

  Public ReadOnly Property MaxBar() As EH_BarData
    Get
      If m_maxindex < 0 Then Return Nothing
      Return m_bars(m_maxindex)
    End Get
  End Property

  ''' <summary>
  ''' The value is not range-checked here; the menu control limits user input to 1 through 9999.
  ''' </summary>
  Private m_barcount As Integer = 10
  Public Property BarCount() As Integer
    Get
      Return m_barcount
    End Get
    Set(ByVal value As Integer)
      m_barcount = value
    End Set
  End Property
#End Region

#Region "Computation"
  Protected Overrides Sub OnVolatileDataCollected()
    m_bars = Nothing
    m_maxindex = -1

    Dim deltaX As Double
    Dim dep As Double

    Dim min As Double = Double.MaxValue
    Dim max As Double = Double.MinValue
    ' Sized to the total item count up front; TrimExcess afterwards frees the slots left unused by
    ' skipped items.
    Dim list As New List(Of Double)(VolatileDataCount)

    For Each stream As List(Of EH_Number) In m_VolatileData.Branches
      For Each item As EH_Number In stream
        ' Null, invalid and infinite items are kept out of both the value list and the min/max
        ' range.
        If item Is Nothing Then Continue For
        If Not item.IsValid Then Continue For
        If Double.IsInfinity(item.Value) Then Continue For

        list.Add(item.Value)
        min = Math.Min(min, item.Value)
        max = Math.Max(max, item.Value)
      Next
    Next
    list.TrimExcess()

    'If there are no items, make a silly bar that says 0 = 0
    If list.Count = 0 Then
      ' With no usable values, a single bar with zero count spanning negative to positive infinity
      ' is produced, so Bars and MaxBar still have something to show.
      Dim inf_bar As New EH_BarData(Double.NegativeInfinity, Double.PositiveInfinity)
      inf_bar.m_percent = 0
      inf_bar.m_count = 0
      m_bars = New List(Of EH_BarData)(1)
      m_bars.Add(inf_bar)
      m_maxindex = 0
      Return
    End If

    ' When all values lie within 0.000001 of each other, the bar width would be near zero, so one
    ' full-height bar holds every value; inputs 5, 5, 5 give one bar from 5 to 5 with a count of
    ' 3.
    If Math.Abs(min - max) < 0.000001 Then
      Dim flat_bar As New EH_BarData(min, max)
      flat_bar.m_percent = 1.0
      flat_bar.m_count = list.Count
      m_bars = New List(Of EH_BarData)(1)
      m_bars.Add(flat_bar)
      m_maxindex = 0
      Return
    End If


    'Generate bar ranges
    m_bars = New List(Of EH_BarData)(m_barcount)
    ' Bars have equal widths: min 0, max 10 and 10 bars give deltaX 1 and ranges 0–1, 1–2, up to
    ' 9–10.
    deltaX = (max - min) / CDbl(m_barcount)
    For i As Integer = 0 To m_barcount - 1
      Dim tmin As Double
      Dim tmax As Double
      tmin = min + i * deltaX
      tmax = tmin + deltaX
      Dim b As New EH_BarData(tmin, tmax)
      m_bars.Add(b)
    Next

    'Allot numbers to ranges.
    dep = 1.0 / (max - min)
    For Each d As Double In list
      Dim index As Integer
      ' The value's fraction of the range times the bar count gives its bar; with min 0, max 10
      ' and 10 bars, the value 3.5 goes to floor(3.5) = 3.
      index = Convert.ToInt32(Math.Floor(m_bars.Count * dep * (d - min)))
      ' The maximum value itself maps to index BarCount, one past the end (10 in the example
      ' above), so it is folded into the last bar.
      If index >= m_barcount Then index = m_barcount - 1
      Dim b As EH_BarData
      b = m_bars(index)
      b.m_count += 1
    Next

    'Find the maximum number of nums per bar.
    Dim overall_max As Integer = 0
    For i As Integer = 0 To m_bars.Count - 1
      ' Because the test is >=, ties go to the later bar, so counts 4, 7, 7 give MaxBarIndex 2.
      If m_bars(i).m_count >= overall_max Then
        overall_max = m_bars(i).m_count
        m_maxindex = i
      End If
    Next

    'Calculate percent coverage.
    For Each b As EH_BarData In m_bars
      If overall_max = 0 Then
        b.m_percent = 0
      Else
        ' Heights are relative to the fullest bar rather than to the total, so counts 2, 8, 4 give
        ' heights 0.25, 1.0 and 0.5.
        b.m_percent = CDbl(b.m_count) / CDbl(overall_max)
      End If
    Next

  End Sub
#End Region

#Region "Custom Graph Colour"
  Private m_graphcolour As Color = Color.FromArgb(255, 0, 90)
  Public Property GraphColour() As Color
    Get
      Return m_graphcolour
    End Get
    Set(ByVal value As Color)
      m_graphcolour = value
    End Set
  End Property
#End Region

#Region "Menu"

  Public Overrides ReadOnly Property IconCapableUI() As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
    EH_DefinitionObject.Menu_AppendSeparator(iMenu)

    'Bar count.
    Dim concat As ToolStripMenuItem = EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Bars", Nothing, Nothing, Nothing, True, False)
    ' The Tag keeps the count from when the menu opened, so Escape can restore it.
    Dim numeric As New NumericUpDown
    numeric.Minimum = 1
    numeric.Maximum = 9999
    numeric.DecimalPlaces = 0
    numeric.ThousandsSeparator = True
    numeric.Value = BarCount
    numeric.Increment = 1
    numeric.Tag = BarCount
    AddHandler numeric.ValueChanged, AddressOf Menu_BarCountChanged
    EH_DefinitionObject.Menu_AppendGenericCustomItem(concat.DropDown, numeric, AddressOf Menu_BarCountKeyDown, True, 200, True)

    'Colour
    Dim colorItem As ToolStripMenuItem = EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Colour", Nothing, Nothing, Nothing, True, False)
    Dim ncp As New EH_ColourPicker()
    ncp.ChannelSliders = True
    ncp.SetColour(m_graphcolour, True)
    ncp.BackColor = SystemColors.Window
    ncp.FieldOffsetX = 10
    ncp.FieldOffsetY = 10
    ncp.FieldSize = 100
    ncp.Size = ncp.DesiredSize
    AddHandler ncp.ColourChanged, AddressOf ColourPicker_ColourChanged
    EH_DefinitionObject.Menu_AppendGenericCustomItem(colorItem.DropDown, ncp, True, 300, True)
  End Sub

  'Number of bars.
  Protected Sub Menu_BarCountChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim n As NumericUpDown = CType(sender, NumericUpDown)

    ' A new solution is needed because bars are built only during data collection.
    BarCount = Convert.ToInt32(n.Value)
    Attributes.ExpireLayout()
    ExpireSolution(True)
  End Sub
  Protected Sub Menu_BarCountKeyDown(ByVal sender As EH_MenuCustomControlCollection, ByVal e As KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Enter, Keys.Return
        'This is handled by the value changed event.

      Case Keys.Cancel, Keys.Escape
        'Restore original value.
        BarCount = Convert.ToInt32(CType(sender.Control, NumericUpDown).Tag)
        ' Escape writes back the Tag value and then recomputes, just as a value change does.
        Attributes.ExpireLayout()
        ExpireSolution(True)
    End Select
  End Sub

  'Graph Colour
  Private Sub ColourPicker_ColourChanged(ByVal sender As EH_ColourPicker, ByVal e As EH_ColourPickerEventArgs)
    ' Colour affects only drawing, so the canvas is redrawn without expiring the solution.
    m_graphcolour = e.NewColour
    Attributes.ExpireLayout()
    EH_InstanceServer.RegenCanvas()
  End Sub

#End Region

#Region "IO"
  Public Overrides ReadOnly Property InstanceDescription As String
    Get
      Dim src, cnt As Integer
      src = SourceCount
      cnt = VolatileDataCount

      ' The text depends on the source count; two sources and 40 values give "40 values inherited
      ' from 2 sources…" followed by the data description.
      Select Case src
        Case 0 : Return String.Format("Empty bar graph object")
        Case 1 : Return String.Format("{0} values inherited from 1 source…", cnt) & ASSERT_Util.lf & _
          VolatileDataDescription()
        Case Else : Return String.Format("{0} values inherited from {1} sources…", cnt, src) & ASSERT_Util.lf & _
          VolatileDataDescription()
      End Select
    End Get
  End Property
#End Region

#Region "Online Help Support"
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim H As New EH_HtmlFormatter(Me)
    H.Title = "Bar Graph"
    H.Description = "The Bar Graph component displays the distribution of a set of numbers. The entire numbe range (as defined by the difference between the smallest and largest numbers in the set) is subdivided into a number of equal-length domains. Then, the amount of numbers contained within each sub-domain determines the height of that domain bar. <BR><BR>" & _
    "The horizontal percent lines indicate what percentage of the entire set is contained within a specific bar. Under typical circumstances, the sum of all bars equals 100%, however, invalid numbers (#NaN) are skipped during bar assignment but they still contribute to the total count. Hence, if you feed #NaN values in the Graph Bar component, the sum of all bars will be less than 100%. If this is the case, a warning will be displayed. <BR><BR>"

    H.ContactURI = "support@vendor.example"

    H.AddRemark("You can alter the number of bars through the component menu. The default is 10.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
    H.AddRemark("You can alter the colour of the bars through the component menu.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
    H.AddRemark("If the Graph area is small, the number lines will not be drawn in order to maximize bar display.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

    Return H.HtmlFormat
  End Function
#End Region

#Region "Resizing"
  Private m_GraphInteraction As Boolean = False
  Private m_Size_Border As EH_ResizeBorderComponent

  Public Overrides Function RespondToMouseDown(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Select Case e.Button
      Case MouseButtons.Left
        ' Border regions are built around the current bounding box. A left press inside one starts
        ' a resize and captures the mouse until release.
        Dim brs As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Attributes.BoundingBox, 6)
        For Each comp As EH_BorderComponent In brs
          If comp.Region.Contains(e.CanvasLocation) Then
            m_Size_Border = New EH_ResizeBorderComponent(comp)
            m_Size_Border.Setup(Attributes, e.CanvasLocation, New Size(50, 50))
            Return EH_ObjectResponse.Capture
          End If
        Next
    End Select
    Return EH_ObjectResponse.Ignore
  End Function

  Public Overrides Function RespondToMouseUp(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    ' Releasing the button ends any resize in progress and gives up mouse capture.
    If m_Size_Border IsNot Nothing Then
      m_Size_Border = Nothing
      Return EH_ObjectResponse.Release
    End If
    Return Nothing
  End Function

  Public Overrides Function RespondToMouseMove(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Select Case e.Button
      Case MouseButtons.None
        ' With no button held, hovering over a border only changes the cursor, and a border whose
        ' index is None is reported as ignored.
        Dim brs As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Attributes.BoundingBox, 6)
        For Each comp As EH_BorderComponent In brs
          If comp.Region.Contains(e.CanvasLocation) Then
            sender.Cursor = comp.Size_Cursor
            If comp.Index = EH_BorderIndex.None Then
              Return EH_ObjectResponse.Ignore
            Else
              Return EH_ObjectResponse.HandledButNoCaptureRequired
            End If
          End If
        Next
        Return EH_ObjectResponse.Ignore

      Case MouseButtons.Left
        ' While a resize is active, each move solves a new box and pivot from the cursor, applies
        ' them and regenerates the canvas.
        If m_Size_Border IsNot Nothing Then

          Dim pivot As PointF
          Dim rec As RectangleF
          m_Size_Border.Solve(e.CanvasLocation, rec, pivot)
          Attributes.Pivot = pivot
          Attributes.BoundingBox = rec
          Attributes.ExpireLayout()
          sender.Regen()

          Return EH_ObjectResponse.HandledButNoCaptureRequired
        End If
    End Select
  End Function

  Public Overrides Function RespondToMouseDoubleClick(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Return Nothing
  End Function
#End Region

#Region "I/O"
  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{E1905A16-DA43-4705-BD65-41D34328C4E6}")
    End Get
  End Property

  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    ' The object's own settings are written before the base data, and Read takes them in the same
    ' order.
    writer.SetInt32("BarCount", m_barcount)
    writer.SetDrawingColor("BarColor", m_graphcolour)
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' Defaults are set first so that a file lacking either key still gets the standard 10 bars and
    ' the standard colour.
    m_barcount = 10
    m_graphcolour = Color.FromArgb(255, 0, 90)

    reader.TryGetInt32("BarCount", m_barcount)
    reader.TryGetDrawingColor("BarColor", m_graphcolour)
    Return MyBase.Read(reader)
  End Function

#End Region

End Class

End Namespace
