' Turns incoming numbers into a histogram. After the parameter collects its data,
' OnVolatileDataCollected keeps every finite, valid number and finds their minimum and maximum. It
' splits that range into BarCount equal bins, counts the values in each bin, remembers the fullest
' bin and scales every bin's percent against it. Bars, MaxBarIndex and MaxBar expose the result to
' the attributes object made in CreateAttributes. The context menu changes the bar count, which
' forces a new solve, or the colour, which only redraws. Write and Read store both settings.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Represents a Bar Grap display for Grasshopper
  ''' </summary>
  Public Class GH_BarGraph
    Inherits GH_Param(Of GH_Number)


#Region "Nested types"

    ''' <summary>
    ''' One histogram bin covering the range m_min to m_max, with the number of values that fell
    ''' into it.
    ''' </summary>
    Public Class GH_BarData
      Public Sub New(min As Double, max As Double)
        m_min = min
        m_max = max
        m_count = 0
        m_percent = 0.0
      End Sub

      Public m_count As Integer
      ''' <summary>
      ''' Fraction from 0 to 1 of this bin's count divided by the count of the fullest bin, not by
      ''' the total number of values.
      ''' </summary>
      Public m_percent As Double
      Public m_min As Double
      Public m_max As Double
    End Class

#End Region

#Region "Data members"

    ''' <summary>
    ''' Nothing until the first data collection; after that it always holds at least one bar.
    ''' </summary>
    Private m_bars As List(Of GH_BarData)
    Private m_barcount As Integer = 10
    ''' <summary>
    ''' Index into m_bars of the fullest bar, or -1 while no bars have been built.
    ''' </summary>
    Private m_maxindex As Integer = -1
    Private m_graphcolour As Color = Color.FromArgb(255, 0, 90)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Public Constructor
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Bar Graph", "Bar Graph", "Bar graph representation of a set of numbers", "Display", "Graphs"))
    End Sub

#End Region

#Region "UI methods"

    Public Overrides Sub CreateAttributes()
      MyBase.m_attributes = New GH_BarGraphAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Number"
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' The bitmap icon for the Bar Graph
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BarGraph_24x24
      End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Accessor for the bars array
    ''' </summary>
    Public ReadOnly Property Bars() As List(Of GH_BarData)
      Get
        Return m_bars
      End Get
    End Property

    ''' <summary>
    ''' Accessor for the maximum index
    ''' </summary>
    Public ReadOnly Property MaxBarIndex() As Integer
      Get
        Return m_maxindex
      End Get
    End Property

    ''' <summary>
    ''' Accessor for the bar at the maximum index
    ''' </summary>
    Public ReadOnly Property MaxBar() As GH_BarData
      Get
        ' Before any collection m_bars is Nothing, so this guard stops the indexer from running on
        ' it.
        If (m_maxindex < 0) Then
          Return Nothing
        End If
        Return m_bars(m_maxindex)
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the number of bars inside the graph
    ''' </summary>
    Public Property BarCount() As Integer
      Get
        Return m_barcount
      End Get
      Set(value As Integer)
        m_barcount = value
      End Set
    End Property

#End Region

#Region "Add-on Methods"

    ''' <summary>
    ''' Collect data from the data storage and store it in the local storage.
    ''' This is sort of a mini-solve.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      ' Earlier results are dropped first, so MaxBar returns Nothing until the new bars are
      ' complete.
      m_bars = Nothing
      m_maxindex = -1

      '================================================================
      ' Collect all numbers, and determine the min and max.
      '================================================================
      Dim minValue As Double = Double.MaxValue
      ' Double.MinValue is the most negative double, so the first accepted value replaces both
      ' seeds.
      Dim maxValue As Double = Double.MinValue
      ' VolatileDataCount is only a starting capacity; skipped items leave it larger than needed,
      ' and TrimExcess releases the extra.
      Dim tmp As New List(Of Double)(VolatileDataCount)

      For Each branch As List(Of GH_Number) In m_data.Branches
        For Each number As GH_Number In branch
          If (number Is Nothing) Then Continue For
          If (Not number.IsValid) Then Continue For
          ' Infinite values are left out because they would make the min/max range, and therefore
          ' every bin width, infinite.
          If (Double.IsInfinity(number.Value)) Then Continue For

          tmp.Add(number.Value)
          minValue = Math.Min(minValue, number.Value)
          maxValue = Math.Max(maxValue, number.Value)
        Next
      Next

      tmp.TrimExcess()

      '================================================================
      ' Special case.
      '================================================================
      If (tmp.Count = 0) Then
        ' With no usable numbers the graph still gets one empty bar spanning all reals, so
        ' consumers never see an empty list.
        Dim empty As New GH_BarData(Double.NegativeInfinity, Double.PositiveInfinity)
        empty.m_percent = 0.0
        empty.m_count = 0

        m_bars = New List(Of GH_BarData)(1)
        m_bars.Add(empty)
        m_maxindex = 0
        Return

      End If

      ' A range below 1e-6 would make the bin width and the 1/range factor below meaningless or
      ' infinite, so all values go into one full bar; for example, five copies of 3.0 give one bar
      ' from 3 to 3 with count 5 and percent 1.
      If (Math.Abs(minValue - maxValue) < 0.000001) Then
        Dim one As New GH_BarData(minValue, maxValue)
        one.m_percent = 1.0
        one.m_count = tmp.Count

        m_bars = New List(Of GH_BarData)(1)
        m_bars.Add(one)
        m_maxindex = 0
        Return
      End If

      '================================================================
      ' Create bars.
      '================================================================
      m_bars = New List(Of GH_BarData)(m_barcount)
      ' For example, with min 0, max 10 and 10 bars, each bin is 1 wide and bin i covers i to i+1.
      Dim barsize As Double = (maxValue - minValue) / m_barcount
      For i As Integer = 0 To m_barcount - 1
        Dim lowbound As Double = minValue + i * barsize
        Dim upbound As Double = lowbound + barsize

        Dim bar As GH_BarData = New GH_BarData(lowbound, upbound)
        m_bars.Add(bar)
      Next

      '================================================================
      ' Distribute tmp values into bars
      '================================================================
      Dim rng As Double = 1.0 / (maxValue - minValue)
      For Each value As Double In tmp
        ' The value's offset from the minimum, as a fraction of the range, times the bar count
        ' gives the bin; for example, 3.5 in a 0 to 10 range with 10 bars gives floor(3.5) = 3.
        Dim index As Integer = Convert.ToInt32(Math.Floor(m_bars.Count * rng * (value - minValue)))

        ' The maximum itself maps to index BarCount (10 in the 0 to 10 example), one past the end,
        ' so it is clamped into the last bar.
        If (index >= m_barcount) Then index = m_barcount - 1
        m_bars(index).m_count += 1
      Next

      '================================================================
      ' Find bar with highest amount of values
      '================================================================
      Dim maxcount As Integer = 0

      For i As Integer = 0 To m_bars.Count - 1
        ' Using >= means a tie for the highest count picks the last such bar.
        If (m_bars(i).m_count >= maxcount) Then
          maxcount = m_bars(i).m_count
          m_maxindex = i
        End If
      Next
      '================================================================
      ' Calculate percent values
      '================================================================
      For Each bar As GH_BarData In m_bars
        ' This guard keeps the division below from dividing by zero; otherwise, for example, a bar
        ' with 4 values next to a fullest bar of 8 gets 0.5.
        If (maxcount = 0) Then
          bar.m_percent = 0
        Else
          bar.m_percent = bar.m_count / (maxcount * 1.0)
        End If
      Next
    End Sub


    ''' <summary>
    ''' Gets or sets the colour for the bars in this graph.
    ''' </summary>
    Public Property GraphColour() As Color
      Get
        Return m_graphcolour
      End Get
      Set(value As Color)
        m_graphcolour = value
      End Set
    End Property

    ''' <summary>
    ''' Returns false since this is a display surface and it's entirely automated.
    ''' </summary>
    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property


    ''' <summary>
    ''' Adds a "Bars" submenu holding a numeric box and a "Colour" submenu holding a colour picker.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Dim bars As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Bars")

      Dim ctr As New NumericUpDown()
      ctr.Minimum = 1
      ctr.Maximum = 9999
      ctr.DecimalPlaces = 0
      ctr.ThousandsSeparator = True
      ctr.Value = BarCount
      ctr.Increment = 1
      ' The count at the moment the menu opens is kept in Tag, so Menu_BarCountKeyDown can restore
      ' it when the user presses Escape.
      ctr.Tag = BarCount
      AddHandler ctr.ValueChanged, AddressOf Menu_BarCountChanged
      GH_DocumentObject.Menu_AppendCustomItem(bars.DropDown, ctr, AddressOf Menu_BarCountKeyDown, True, 200, True)

      Dim clr As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Colour")
      GH_DocumentObject.Menu_AppendColourPicker(clr.DropDown, m_graphcolour, AddressOf ColourPicker_ColourChanged)

    End Sub
    ''' <summary>
    ''' Runs on every change of the numeric box, but only acts when the value differs from BarCount.
    ''' The undo record is taken before the change, and the solution is expired so the bars are
    ''' rebuilt with the new count.
    ''' </summary>
    Protected Overloads Sub Menu_BarCountChanged(sender As Object, e As EventArgs)
      Dim ctr As NumericUpDown = DirectCast(sender, NumericUpDown)
      If (BarCount <> Convert.ToInt32(ctr.Value)) Then
        Me.RecordUndoEvent("BarGraph Count")
        BarCount = Convert.ToInt32(ctr.Value)

        MyBase.Attributes.ExpireLayout()
        MyBase.ExpireSolution(True)
      End If
    End Sub
    Protected Overloads Sub Menu_BarCountKeyDown(sender As GH_MenuCustomControl, e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Cancel, Keys.Escape

          ' Restores the count saved in the control's Tag, then relays out and re-solves as if the
          ' value had been edited.
          BarCount = CInt(DirectCast(sender.Control, NumericUpDown).Tag)
          MyBase.Attributes.ExpireLayout()
          MyBase.ExpireSolution(True)
          Return
      End Select
    End Sub

    ''' <summary>
    ''' The colour does not affect how values are binned, so only the layout is expired and the
    ''' canvas redrawn; no new solution is started.
    ''' </summary>
    Private Sub ColourPicker_ColourChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
      m_graphcolour = e.Colour
      MyBase.Attributes.ExpireLayout()
      Instances.RedrawCanvas()
    End Sub


#End Region

#Region "IO methods"

    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        ' The number of sources decides which wording is used: none, one, or several.
        Dim sources As Integer = SourceCount
        Dim value_count As Integer = VolatileDataCount

        Select Case (sources)
          Case 0
            Return [String].Format("Empty bar graph object")
          Case 1
            Return [String].Format("{0} values inherited from 1 source…", value_count) + Environment.NewLine + VolatileDataDescription()
          Case Else
            Return [String].Format("{0} values inherited from {1} sources…", value_count, sources) + Environment.NewLine + VolatileDataDescription()
        End Select
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me)
      Help.Title = "Bar Graph"
      Help.Description = "The Bar Graph component displays the distribution of a set of numbers. The entire numbe " _
                        & "range (as defined by the difference between the smallest and largest numbers in the set) is " _
                        & "subdivided into a number of equal-length domains. Then, the amount of numbers contained within " _
                        & "each sub-domain determines the height of that domain bar. <BR><BR>" _
                        & "The horizontal percent lines indicate what percentage of the entire set is contained " _
                        & "within a specific bar. Under typical circumstances, the sum of all bars equals 100%, " _
                        & "however, invalid numbers (#NaN) are skipped during bar assignment but they still contribute to " _
                        & "the total count. Hence, if you feed #NaN values in the Graph Bar component, the sum of all bars " _
                        & "will be less than 100%. If this is the case, a warning will be displayed. <BR><BR>" _
                        & ""
      Help.ContactURI = "https://forum.example/"

      Help.AddRemark("You can alter the number of bars through the component menu. The default is 10.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Help.AddRemark("You can alter the colour of the bars through the component menu.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Help.AddRemark("If the Graph area is small, the number lines will not be drawn in order to maximize bar display.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return Help.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{E1905A16-DA43-4705-BD65-41D34328C4E6}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("BarCount", m_barcount)
      writer.SetDrawingColor("BarColor", m_graphcolour)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set first, so that a file without these keys leaves 10 bars and the initial
      ' colour, because the TryGet calls only overwrite on success.
      m_barcount = 10
      m_graphcolour = Color.FromArgb(255, 0, 90)

      reader.TryGetInt32("BarCount", m_barcount)
      reader.TryGetDrawingColor("BarColor", m_graphcolour)
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class


End Namespace
