' Collects numbers from its inputs and sorts them into equal-width bars for a histogram display.
' Each time volatile data is collected the bar list is rebuilt from scratch with the current bar
' count, and the tallest bar's index is recorded for the attributes object made in
' CreateAttributes. The bar count and colour are edited through the context menu, which expires
' layout and solution or just redraws the canvas. Both settings are saved and loaded with the
' object.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special

  Public Class GH_BarGraph
    Inherits GH_Param(Of GH_Number)

#Region " Members "

    ''' <summary>
    ''' Nothing until the first data collection; bars run from lowest to highest value.
    ''' </summary>
    Protected m_bars As List(Of GH_BarData)
    ''' <summary>
    ''' Index of the bar with the largest count, or -1 while no bars have been built.
    ''' </summary>
    Protected m_maxindex As Integer = -1
    ''' <summary>
    ''' Number of bins used only when the values span a real range; the empty and single-value cases
    ''' use one bar.
    ''' </summary>
    Protected m_barcount As Integer = 10
    Protected m_graphcolour As Color = Color.FromArgb(255, 0, 90)

#End Region

#Region " Public Data Storage "
    ''' <summary>
    ''' One bin: its value domain, how many samples fell in it, and its height as a fraction of the
    ''' tallest bar's count.
    ''' </summary>
    Public Class GH_BarData
      Public Sub New(ByVal min As Double, ByVal max As Double)
        m_min = min
        m_max = max
        m_count = 0
        m_percent = 0.0
      End Sub
      Public m_min As Double
      Public m_max As Double
      Public m_count As Integer
      Public m_percent As Double
    End Class

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Create a new GH_BarGraph object.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Bar Graph", "Bar Graph", "Bar graph representation of a set of numbers", "Params", "Special"))
    End Sub
#End Region

#Region " Properties "

    ''' <summary>
    ''' Creates the derived attributes.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_BarGraphAttributes(Me)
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
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BarGraph_24x24
      End Get
    End Property

#End Region

#Region " Custom Interface "

    Public ReadOnly Property Bars() As List(Of GH_BarData)
      Get
        Return m_bars
      End Get
    End Property

    Public ReadOnly Property MaxBarIndex() As Integer
      Get
        Return m_maxindex
      End Get
    End Property

    Public ReadOnly Property MaxBar() As GH_BarData
      Get
        ' Guards the -1 state, so callers get Nothing instead of an index error before any data is
        ' collected.
        If m_maxindex < 0 Then Return Nothing
        Return m_bars(m_maxindex)
      End Get
    End Property

    Public Property BarCount() As Integer
      Get
        Return m_barcount
      End Get
      Set(ByVal value As Integer)
        ' No range check is applied here; the menu spinner limits the value to 1 through 9999.
        m_barcount = value
      End Set
    End Property

    Protected Overrides Sub OnVolatileDataCollected()
      m_bars = Nothing
      m_maxindex = -1

      ' Min and max start at opposite extremes so the first accepted value sets both.
      Dim max As Double = Double.MinValue
      Dim min As Double = Double.MaxValue

      Dim data As New List(Of Double)(Me.VolatileDataCount)

      For Each branch As List(Of GH_Number) In Me.m_data.Branches
        For Each num As GH_Number In branch
          ' Null, invalid and infinite numbers are left out of both the samples and the min/max
          ' range.
          If num Is Nothing OrElse Not num.IsValid Then Continue For
          If Double.IsInfinity(num.Value) Then Continue For

          data.Add(num.Value) : min = Math.Min(min, num.Value) : max = Math.Max(max, num.Value)
        Next
      Next
      data.TrimExcess()

      If data.Count = 0 Then

        ' With no usable values, one unbounded bar with zero count and height is built, so MaxBar
        ' is not Nothing.
        Dim empty As New GH_BarData(Double.NegativeInfinity, Double.PositiveInfinity)
        empty.m_percent = 0.0
        empty.m_count = 0
        m_bars = New List(Of GH_BarData)(1)
        m_bars.Add(empty)
        m_maxindex = 0

      ElseIf Math.Abs(min - max) < (1.0E-06) Then

        ' When min and max are within 1e-6 the range is too small to subdivide, so a single
        ' full-height bar holds every sample.
        Dim empty As New GH_BarData(min, max)
        empty.m_percent = 1.0
        empty.m_count = data.Count
        m_bars = New List(Of GH_BarData)(1)
        m_bars.Add(empty)
        m_maxindex = 0

      Else

        m_bars = New List(Of GH_BarData)(m_barcount)
        ' Bar width; for example min 0, max 10 and 10 bars give domains 0 to 1, 1 to 2, and so on
        ' up to 9 to 10.
        Dim sdom As Double = (max - min) / m_barcount
        For i As Integer = 0 To m_barcount - 1
          Dim xmin As Double = min + i * sdom
          Dim xmax As Double = xmin + sdom
          Dim bar As New GH_BarData(xmin, xmax)
          m_bars.Add(bar)
        Next

        Dim ss As Double = 1.0 / (max - min)
        For Each sample As Double In data
          ' Bin index is floor(bars * (sample - min) / (max - min)); with min 0, max 10 and 10
          ' bars, 3.7 lands in bar 3, while the maximum 10 gives 10, which the next line clamps
          ' into the last bar.
          Dim index As Integer = Convert.ToInt32(Math.Floor(m_bars.Count * ss * (sample - min)))
          If (index >= m_barcount) Then index = m_barcount - 1
          Dim bar As GH_BarData = m_bars(index)
          bar.m_count += 1
        Next

        Dim maxcount As Integer = 0
        For i As Integer = 0 To m_bars.Count - 1
          ' Using >= sends ties to the later bar, so m_maxindex points at the highest-valued of
          ' the tallest bars.
          If m_bars(i).m_count >= maxcount Then
            maxcount = m_bars(i).m_count
            m_maxindex = i
          End If
        Next
        For Each bar As GH_BarData In m_bars
          If maxcount = 0 Then
            bar.m_percent = 0.0

          Else
            ' Heights are relative to the tallest bar, not to the sample total: counts 2, 5 and 3
            ' give 0.4, 1.0 and 0.6.
            bar.m_percent = CDbl(bar.m_count) / CDbl(maxcount)
          End If
        Next
      End If
    End Sub

    Public Property GraphColour() As Color
      Get
        Return m_graphcolour
      End Get
      Set(ByVal value As Color)
        m_graphcolour = value
      End Set
    End Property

#End Region

#Region " Menu Capabilities "

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      Menu_AppendSeparator(iMenu)

      Dim menu_bars As ToolStripMenuItem = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Bars", Nothing, Nothing, Nothing, True, False)

      ' Tag keeps the count as it was when the menu opened, so Escape can restore it later.
      Dim selector As New NumericUpDown()
      selector.Minimum = 1 : selector.Maximum = 9999 : selector.DecimalPlaces = 0 : selector.ThousandsSeparator = True
      selector.Value = CType(Me.BarCount, Decimal) : selector.Increment = 1 : selector.Tag = Me.BarCount
      AddHandler selector.ValueChanged, AddressOf Menu_BarCountChanged
      GH_DocumentObject.Menu_AppendGenericCustomItem(menu_bars.DropDown, selector, AddressOf Menu_BarCountKeyDown, True, 200, True)

      GH_DocumentObject.Menu_AppendGenericColourPicker(iMenu, "Colour", m_graphcolour, True, AddressOf ColourPicker_ColourChanged)
    End Sub


    Protected Sub Menu_BarCountChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim num As NumericUpDown = DirectCast(sender, NumericUpDown)
      ' Returning when unchanged avoids an undo record for a no-op; the undo event is recorded
      ' before the value changes so it captures the old count.
      If Me.BarCount = Convert.ToInt32(num.Value) Then Return
      Me.RecordUndoEvent("BarGraph Count")
      Me.BarCount = Convert.ToInt32(num.Value)
      ' Layout and solution are expired so the object is redrawn and recomputed with the new
      ' count.
      Me.Attributes.ExpireLayout()
      Me.ExpireSolution(True)
    End Sub
    Protected Sub Menu_BarCountKeyDown(ByVal sender As GH_MenuCustomControlCollection, ByVal e As KeyEventArgs)
      ' Return keeps the value already entered in the spinner.
      If e.KeyCode = Keys.Return OrElse _
          e.KeyCode = Keys.Return Then Exit Sub
      Select Case (e.KeyCode)
        Case Keys.Escape, Keys.Cancel
          ' Escape or Cancel restores the count saved in Tag; unlike a normal change, no undo
          ' record is made.
          Me.BarCount = Convert.ToInt32(CType(sender.Control, NumericUpDown).Tag)
          Me.Attributes.ExpireLayout()
          Me.ExpireSolution(True)
      End Select
    End Sub

    Private Sub ColourPicker_ColourChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
      ' Colour only affects drawing, so the layout is expired and the canvas redrawn without
      ' expiring the solution or recording undo.
      m_graphcolour = e.Colour
      Attributes.ExpireLayout()
      GH_InstanceServer.RegenCanvas()
    End Sub

#End Region

#Region " Description and more "

    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        ' The wording depends on the source count: a fixed text for none, singular for one, plural
        ' otherwise.
        Select Case SourceCount
          Case 0 : Return String.Format("Empty bar graph object")
          Case 1 : Return String.Format("{0} values inherited from 1 source…", VolatileDataCount) + Global_Proc.lf + VolatileDataDescription()
          Case Else : Return String.Format("{0} values inherited from {1} sources…", VolatileDataCount, SourceCount) + Global_Proc.lf + VolatileDataDescription()
        End Select
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim hf As New GH_HtmlFormatter(Me) With {.Title = "Bar Graph"}
      hf.Description = "The Bar " + "Graph component " + "displays the distribution " + "of a set of numbers. The " + "entire numbe range (as defined " + "by the difference between " + "the smallest and largest " + "numbers in the set) is " + "subdivided into a number of " + "equal-length domains. Then, the " + "amount of numbers contained within " + "each sub-domain determines the " + "height of that domain bar. " + "<BR><BR>" + "The horizontal percent lines indicate " + "what percentage of the entire set is " + "contained within a specific bar. " + "Under typical circumstances, " + "the sum of all bars equals 100%, however, " + "invalid numbers (#NaN) are skipped during " + "bar assignment but they still contribute to the " + "total count. Hence, if you feed #NaN values in the " + "Graph Bar component, the sum of " + "all bars will be less than 100%. " + "If this is the case, a warning will be " + "displayed. " + "<BR><BR>" + ""

      hf.ContactURI = "support@contact.example"
      hf.AddRemark("You " + "can alter the number of bars " + "through the component menu. " + "The default is 10.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      hf.AddRemark("You " + "can alter the colour of the bars " + "through the component menu.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      hf.AddRemark("If the " + "Graph area is small, the number " + "lines will not be drawn in order " + "to maximize bar display.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return hf.HtmlFormat()
    End Function

#End Region

#Region " ID "

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{E1905A16-DA43-4705-BD65-41D34328C4E6}")
      End Get
    End Property

#End Region


#Region " IO "

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("BarCount", m_barcount)
      writer.SetDrawingColor("BarColor", m_graphcolour)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set before reading, so a file without these entries leaves 10 bars and the
      ' standard colour rather than the previous settings.
      m_barcount = 10
      m_graphcolour = Color.FromArgb(255, 0, 90)

      reader.TryGetInt32("BarCount", m_barcount)
      reader.TryGetDrawingColor("BarColor", m_graphcolour)

      Return MyBase.Read(reader)
    End Function

#End Region


  End Class

End Namespace
