' A number parameter that feeds a list of bars, one bar per data branch, and tracks the index of
' the tallest bar. m_bars and m_barCount are kept the same length: the BarCount setter grows or
' trims both, and Read rebuilds the list from the stored count. After data collection, each bar
' takes the first number of its branch, unused bars drop to zero, and the maximum index is
' recorded. MaxBar, GraphColour and the attributes' drawing all read that state.
Imports Grasshopper.Kernel
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_BarGraph
    Inherits Grasshopper.Kernel.GH_Param(Of Types.GH_Number)

#Region " Construction "

    Public Overrides Sub CreateAttributes()
      ' Drawing and resizing are handled by GH_BarGraphAttributes.
      m_attributes = New GH_BarGraphAttributes(Me)
    End Sub

#End Region

    Public Sub New()
      MyBase.New("Bar Graph", "Graph", "Represents a bar graph object.", "Params", "Special", Guid.Empty)

      ' Starting with 10 empty bars and max index 0 keeps MaxBar valid before any data arrives.
      m_barCount = 10
      m_bars = New List(Of GH_BarData)()
      m_maxBar_index = 0

      For i As Int32 = 0 To m_barCount - 1
        m_bars.Add(New GH_BarData())
      Next i

    End Sub

#Region " Properties "

    Public ReadOnly Property Bars() As List(Of GH_BarData)
      Get
        Return (m_bars)
      End Get
    End Property
    ''' <summary>
    ''' Index of the tallest bar in m_bars; the BarCount setter rescans it whenever trimming would
    ''' leave it out of range.
    ''' </summary>
    Private m_maxBar_index As Int32
    Public ReadOnly Property MaxBarIndex() As Int32
      Get
        Return (m_maxBar_index)
      End Get
    End Property
    Public ReadOnly Property MaxBar() As GH_BarData
      Get
        Return (m_bars(m_maxBar_index))
      End Get
    End Property

    Public Property BarCount() As Int32
      Get
        Return (m_barCount)
      End Get
      Set(ByVal count As Int32)
        ' Changing from 10 to 4 bars removes entries 9 down to 4 from the end. Growing only
        ' appends fresh bars and leaves the max index as it is.
        If Not (m_barCount = count) Then

          While m_barCount < count
            m_bars.Add(New GH_BarData())
            m_barCount += 1
          End While
          While m_barCount > count
            m_bars.RemoveAt(m_barCount - 1)
            m_barCount -= 1
          End While
          ' If the tallest bar was at index 7 and only 4 bars remain, the index is rescanned from
          ' 0. The strict > keeps the lowest index among equal values.
          If m_maxBar_index >= m_barCount Then
            m_maxBar_index = 0
            For i As Int32 = 1 To m_barCount - 1
              If m_bars(i).Value > m_bars(m_maxBar_index).Value Then m_maxBar_index = i
            Next i
          End If


          ' The preview is expired only when the count actually changed.
          ExpirePreview(True)
        End If
      End Set
    End Property

    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()

      ' With 3 branches and 10 bars, bars 0 to 2 get data and bars 3 to 9 are zeroed; branches
      ' beyond the bar count are ignored.
      Dim max As Int32 = Math.Min(m_data.PathCount, m_bars.Count)

      ' Starting at negative infinity lets the first bar win even when all values are negative. If
      ' no branch is read, the max index falls back to 0.
      Dim smax As Double = Double.NegativeInfinity
      Dim smi As Int32 = 0
      For i As Int32 = 0 To max - 1
        ' Only the first item of each branch is used, cast directly to GH_Number.
        m_bars(i).Value = DirectCast(m_data.Branches(i)(0), Types.GH_Number).Value
        If m_bars(i).Value > smax Then
          smi = i
          smax = m_bars(i).Value
        End If
      Next i
      For i As Int32 = max To m_bars.Count - 1
        m_bars(i).Value = 0.0

      Next i

      m_maxBar_index = smi
    End Sub
    ''' <summary>
    ''' The getter reports the colour of the tallest bar, while the setter paints every bar, so the
    ''' two agree only after a set.
    ''' </summary>
    Public Property GraphColour() As Color
      Get
        Return (MaxBar.GraphColour)
      End Get
      Set(ByVal colour As Color)

        For Each bar As GH_BarData In m_bars
          bar.GraphColour = colour
        Next bar


      End Set
    End Property

#End Region

#Region " Menu "
    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendItem(menu, "Number of bars")
      ' The control is seeded with the current bar count, and its change and key events are wired
      ' to the handlers below.
      Dim cst As GH_MenuCustomControl = New GH_MenuCustomControl(Nothing, m_barCount, 1, 10000, 1, 0)
      AddHandler cst.NumericChanged, AddressOf Menu_BarCountChanged
      AddHandler cst.KeyDown, AddressOf Menu_BarCountKeyDown
      menu.Items.Add(cst.DropDown)

    End Sub
    Protected Sub Menu_BarCountChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim cst As GH_MenuCustomControl = TryCast(sender, GH_MenuCustomControl)
      ' An undo entry is recorded only when the control value differs from the current count, and
      ' the new count drops any fraction.
      If cst IsNot Nothing AndAlso BarCount <> CInt(cst.Value) Then
        RecordUndoEvent("Set: Bar Count")
        BarCount = CInt(Math.Truncate(cst.Value))
      End If

    End Sub

    Protected Sub Menu_BarCountKeyDown(ByVal sender As GH_MenuCustomControl, ByVal e As KeyEventArgs)
      If (e.KeyCode = Keys.Enter) Then
        ' Enter closes the drop-down as if an item had been clicked.
        sender.Close(ToolStripDropDownCloseReason.ItemClicked)
      End If
    End Sub

#End Region

#Region " IO "
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        ' Reports "Graph" with no data; otherwise it gives the item count, for example "12
        ' elements".
        If Me.m_data Is Nothing OrElse m_data.IsEmpty Then Return "Graph"
        Return m_data.DataCount.ToString() & " elements"
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>Bar graphs are useful for displaying and comparing categorical or nominal data.</p>" + "<p>Using this object you can quickly view relative changes in scalar " + "data or display infographic elements.</p>"
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("8fe244d2-3d40-4371-892f-472c535ca2ab")
      End Get
    End Property
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim rc As Boolean

      rc = MyBase.Write(writer)
      ' The count is written after the base data, under the key that Read looks for.
      writer.SetInt32("BarCount", m_barCount)

      Return rc
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The count is restored first and the list is rebuilt with fresh bars before the base read.
      ' Bar values and colours are not read here.
      m_barCount = reader.GetInt32("BarCount")

      Me.m_bars.Clear()
      For i As Int32 = 0 To m_barCount - 1
        Me.m_bars.Add(New GH_BarData())
      Next i

      Return MyBase.Read(reader)
    End Function

#End Region

  End Class
End Namespace
