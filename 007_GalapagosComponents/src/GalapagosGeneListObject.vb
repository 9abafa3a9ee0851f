' Holds a fixed-length list of decimal genes bounded by Minimum and Maximum and outputs them as
' Grasshopper numbers. Raw values live in m_values. FixValueList pads, trims and clamps that list
' to Count and the limits on each indexed access, so it can be out of step between accesses. The
' default indexer works in normalised 0–1 space, Value works in real units rounded to Decimals,
' and TickValue works in integer steps. Randomize, RemapToNewLimits and the editor all go through
' the normalised indexer, and Write/Read and SaveState/LoadState persist the fields.
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.GUI

Public Class GalapagosGeneListObject
    Inherits GH_Param(Of Grasshopper.Kernel.Types.GH_Number)
    Implements IGH_StateAwareObject
    Implements IGH_InitCodeAware

#Region "Constructor"
    Public Sub New()
    MyBase.New(New Grasshopper.Kernel.GH_InstanceDescription("Gene Pool", "Genes", _
                                                             "Represents a collection of genes (i.e. variables)", _
                                                             "Params", "Util"))
  End Sub

#Region "Instantiation"
  Public Overrides Sub CreateAttributes()
    m_attributes = New GalapagosGeneListObjectAttributes(Me)
  End Sub
#End Region


#End Region

#Region "Init Code"
    ''' <summary>
    ''' Accepts an integer gene count typed as init code. Counts above 1000 are ignored, and
    ''' negative counts end up as zero through the Count setter.
    ''' </summary>
    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
        Try
            Dim n As Integer
            If GH_Convert.ToInt32(code, n, GH_Conversion.Both) Then
                If n > 1000 Then Exit Sub
                Me.Count = n
            End If
        Catch ex As Exception
            'Anything could go wrong, but no error messages should appear. Someone is trying his luck. 
        End Try
    End Sub
#End Region

#Region "Properties"
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.GeneList_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return Grasshopper.Kernel.GH_Exposure.hidden
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{21553C44-EA62-475e-A8BB-62B2A3EE5CA5}")
    End Get
  End Property
#End Region

#Region "Data Access"
    Private m_min As Decimal = 0.0
    ''' <summary>
    ''' Lower bound in real units. Setting it alone does not rescale stored values; they are only
    ''' clamped on the next indexed access.
    ''' </summary>
    Public Property Minimum() As Decimal
        Get
            Return m_min
        End Get
        Set(ByVal value As Decimal)
            m_min = value
        End Set
    End Property

    Private m_max As Decimal = 100.0
    Public Property Maximum() As Decimal
        Get
            Return m_max
        End Get
        Set(ByVal value As Decimal)
            m_max = value
        End Set
    End Property

    Private m_count As Integer = 10
    ''' <summary>
    ''' Negative counts become zero. Changing the count leaves m_values untouched until FixValueList
    ''' next runs.
    ''' </summary>
    Public Property Count() As Integer
        Get
            Return m_count
        End Get
        Set(ByVal value As Integer)
            m_count = Math.Max(value, 0)
        End Set
    End Property

    Private m_decimals As Integer = 2
    Public Property Decimals() As Integer
        Get
            Return m_decimals
        End Get
        Set(ByVal value As Integer)
            ' The clamp to 0–12 also bounds the digit count that Value passes to Math.Round.
            value = Math.Max(value, 0)
            value = Math.Min(value, 12)
            m_decimals = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps every gene at the same relative position in the new range. Normalised values are read
    ''' under the old limits, the limits are replaced, then the same fractions are written back. For
    ''' example, 5 in 0–10 reads as 0.5 and becomes 30 in 20–40.
    ''' </summary>
    Public Sub RemapToNewLimits(ByVal min As Decimal, ByVal max As Decimal)
        ' Forces a span of at least 0.001 so the range never collapses or inverts; min 5 with max
        ' 3 gives max 5.001.
        max = Math.Max(max, min + 0.001D)
        Dim tmp As New List(Of Decimal)
        For i As Integer = 0 To Count - 1
            tmp.Add(Me(i))
        Next
        Minimum = min
        Maximum = max
        For i As Integer = 0 To Count - 1
            Me(i) = tmp(i)
        Next
    End Sub

  Private m_values As New List(Of Decimal)
  ''' <summary>
  ''' Trims m_values down to m_count or pads it with the midpoint of the range, then clamps every
  ''' value into Minimum..Maximum. With limits 0–100 and a count of 3, an empty list becomes 50, 50,
  ''' 50.
  ''' </summary>
  Private Sub FixValueList()
    ' Make sure to add values as necessary
    If (m_values.Count > m_count) Then
      m_values.RemoveRange(m_count, m_values.Count - m_count)
    ElseIf (m_values.Count < Count) Then
      While (m_values.Count <> m_count)
        m_values.Add(0.5D * (Minimum + Maximum))
      End While
    End If

    ' Trim values when necessary
    For i As Integer = 0 To m_values.Count - 1
      m_values(i) = Math.Min(m_values(i), Maximum)
      m_values(i) = Math.Max(m_values(i), Minimum)
    Next
  End Sub

  ''' <summary>
  ''' Default indexer in 0–1 space, where 0 maps to Minimum and 1 to Maximum. With limits 10–30, a
  ''' stored 25 reads as 0.75 and writing 0.25 stores 15. The setter does not clamp; FixValueList
  ''' pulls values back into range on the next access.
  ''' </summary>
  Public Default Property NormalisedValue(ByVal index As Integer) As Decimal
    Get
      If (index < 0) Then Throw New System.IndexOutOfRangeException("index must be larger than or equal to zero")
      If (index >= Count) Then Throw New System.IndexOutOfRangeException("index must be smaller than the size of the collection")
      FixValueList()
      Return ((m_values(index) - Minimum)) / (Maximum - Minimum)
    End Get
    Set(ByVal value As Decimal)
      If (index < 0) Then Throw New System.IndexOutOfRangeException("index must be larger than or equal to zero")
      If (index >= Count) Then Throw New System.IndexOutOfRangeException("index must be smaller than the size of the collection")
      FixValueList()
      m_values(index) = Minimum + (value * (Maximum - Minimum))
    End Set
  End Property
  ''' <summary>
  ''' Reads round to Decimals with Math.Round's default to-even rounding, so 12.345 at two decimals
  ''' reads as 12.34. Writes store the value unrounded.
  ''' </summary>
  Public Property Value(ByVal index As Integer) As Decimal
    Get
      If (index < 0) Then Throw New System.IndexOutOfRangeException("index must be larger than or equal to zero")
      If (index >= Count) Then Throw New System.IndexOutOfRangeException("index must be smaller than the size of the collection")
      FixValueList()
      Return Math.Round(m_values(index), Decimals)
    End Get
    Set(ByVal value As Decimal)
      If (index < 0) Then Throw New System.IndexOutOfRangeException("index must be larger than or equal to zero")
      If (index >= Count) Then Throw New System.IndexOutOfRangeException("index must be smaller than the size of the collection")
      FixValueList()
      m_values(index) = value
    End Set
  End Property

  ''' <summary>
  ''' Number of integer steps across the range: the span times ten to the power of Decimals (at most
  ''' five), capped at one billion. Limits 0–100 with two decimals give 10000 ticks; with zero
  ''' decimals the count is the span rounded to an integer.
  ''' </summary>
  Public ReadOnly Property TickCount() As Integer
    Get
      Dim exp As Integer = 1000000000
      Dim delta As Decimal = (Maximum - Minimum)
      Dim tmp As Decimal = Nothing

      If (Decimals > 0) Then
        tmp = Convert.ToDecimal(Convert.ToDouble(delta) * Math.Pow(10.0, Math.Min(Decimals, 5)))
      Else
        tmp = Convert.ToDecimal(delta)
      End If

      If (tmp >= exp) Then Return exp
      Return Convert.ToInt32(tmp)
    End Get
  End Property
  ''' <summary>
  ''' Maps the normalised value onto 0..TickCount and back. With 10000 ticks, a normalised 0.25
  ''' reads as 2500, and writing 2500 stores 0.25.
  ''' </summary>
  Public Property TickValue(ByVal index As Integer) As Integer
    Get
      If (index < 0) Then Throw New System.ArgumentOutOfRangeException("index must be larger than or equal to zero")
      If (index >= Count) Then Throw New System.ArgumentOutOfRangeException("index must be smaller than the size of the collection")
      Dim tmp As Double = Convert.ToDouble(Me(index))
      Dim max As Integer = Me.TickCount
      Dim val As Integer = Convert.ToInt32(tmp * max)
      val = Math.Max(val, 0)
      val = Math.Min(val, max)
      Return val
    End Get
    Set(ByVal value As Integer)
      If (index < 0) Then Throw New System.ArgumentOutOfRangeException("index must be larger than or equal to zero")
      If (index >= Count) Then Throw New System.ArgumentOutOfRangeException("index must be smaller than the size of the collection")
      Dim max As Integer = Me.TickCount
      ' VB's / operator divides as Double, so the tick fraction is not truncated to zero.
      Dim tmp As Decimal = Convert.ToDecimal(value / max)
      Me(index) = tmp
    End Set
  End Property
#End Region

#Region "Component Interface"
  Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    MyBase.Menu_AppendReverseParameter(menu)
    MyBase.Menu_AppendGraftParameter(menu)
    GH_DocumentObject.Menu_AppendSeparator(menu)
    ' The Edit item is made bold and opens the modal editor.
    Dim editor As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Edit...", New EventHandler(AddressOf Menu_ShowEditorClicked))
    Dim font As Drawing.Font = GH_FontServer.NewFont(editor.Font, Drawing.FontStyle.Bold)
    editor.Font = font
    GH_DocumentObject.Menu_AppendItem(menu, "Randomize 1%", New EventHandler(AddressOf Menu_RandomizeOnePercent))
    GH_DocumentObject.Menu_AppendItem(menu, "Randomize 10%", New EventHandler(AddressOf Menu_RandomizeTenPercent))
    GH_DocumentObject.Menu_AppendItem(menu, "Randomize 100%", New EventHandler(AddressOf Menu_RandomizeHundredPercent))
  End Sub

  Private Sub Menu_ShowEditorClicked(ByVal sender As Object, ByVal e As System.EventArgs)
    Me.ShowEditor()
  End Sub
  Private Sub Menu_RandomizeOnePercent(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Undo is recorded before Randomize changes the values, so the previous genes can be restored.
    Me.RecordUndoEvent("Randomize Gene List")
    Me.Randomize(0.01)
  End Sub
  Private Sub Menu_RandomizeTenPercent(ByVal sender As Object, ByVal e As System.EventArgs)
    Me.RecordUndoEvent("Randomize Gene List")
    Me.Randomize(0.1)
  End Sub
  Private Sub Menu_RandomizeHundredPercent(ByVal sender As Object, ByVal e As System.EventArgs)
    Me.RecordUndoEvent("Randomize Gene List")
    Me.Randomize(1.0)
  End Sub

  ''' <summary>
  ''' Redraws each gene uniformly within plus or minus amount of its normalised value, clipped to
  ''' 0–1. A gene at 0.95 with amount 0.1 is redrawn between 0.85 and 1. Amounts above 1 act as 1,
  ''' zero or negative amounts change nothing, and the solution is expired afterwards.
  ''' </summary>
  Public Sub Randomize(ByVal amount As Double)
    amount = Math.Min(amount, 1.0)
    If (amount <= 0.0) Then Exit Sub
    Dim damount As Decimal = Convert.ToDecimal(amount)

    Dim rng As New Random
    For i As Integer = 0 To Me.Count - 1
      Dim old As Decimal = Me(i)
      Dim low As Decimal = old - Convert.ToDecimal(amount)
      Dim high As Decimal = old + Convert.ToDecimal(amount)
      low = Math.Max(low, 0D)
      high = Math.Min(high, 1D)

      Dim fraction As Decimal = Convert.ToDecimal(rng.NextDouble())
      Me(i) = low + (fraction * (high - low))
    Next
    Me.ExpireSolution(True)
  End Sub

  ''' <summary>
  ''' Opens a modal editor filled with the current settings. Cancelling, or confirming with nothing
  ''' changed, leaves both the object and the undo stack alone.
  ''' </summary>
  Public Sub ShowEditor()
    Using editor = New GalapagosGeneListEditor()
    Grasshopper.GUI.GH_WindowsFormUtil.CenterFormOnCursor(editor, True)

    editor.CountScroller.Value = m_count
    editor.DecimalSlider.Value = m_decimals
    editor.MinimumScroller.Value = m_min
    editor.MaximumScroller.Value = m_max

    Select Case editor.ShowDialog(Instances.DocumentEditor)

      Case Windows.Forms.DialogResult.OK

        If (m_count = editor.CountScroller.Value AndAlso _
            m_decimals = editor.DecimalSlider.Value AndAlso _
            m_min = editor.MinimumScroller.Value AndAlso _
            m_max = editor.MaximumScroller.Value) Then
          Exit Select
        End If

        Me.RecordUndoEvent("GeneList edit")
        ' Count is set before the remap so the remap covers the new number of genes, which are
        ' padded with the old midpoint or trimmed first.
        Me.Count = Convert.ToInt32(editor.CountScroller.Value)
        Me.Decimals = Convert.ToInt32(editor.DecimalSlider.Value)
        Me.RemapToNewLimits(editor.MinimumScroller.Value, editor.MaximumScroller.Value)
        Me.ExpireSolution(True)

    End Select
    End Using
  End Sub

  ''' <summary>
  ''' Emits one GH_Number per gene from the rounded Value and replaces any previously collected
  ''' data.
  ''' </summary>
  Protected Overrides Sub CollectVolatileData_Custom()
    Dim branch As New List(Of Grasshopper.Kernel.Types.GH_Number)
    For i As Integer = 0 To Me.Count - 1
      Dim tmp As Decimal = Value(i)
      Dim number As New Grasshopper.Kernel.Types.GH_Number(Convert.ToDouble(tmp))
      branch.Add(number)
    Next
    Me.m_data.Clear()
    Me.m_data.AppendRange(branch)
  End Sub
#End Region

#Region "Serialisation"
  ''' <summary>
  ''' Writes the raw, unrounded values. Genes that FixValueList has not yet padded are written as
  ''' the midpoint of the range.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    Dim chunk = writer.CreateChunk("GeneData")
    chunk.SetDecimal("Minimum", Minimum)
    chunk.SetDecimal("Maximum", Maximum)
    chunk.SetInt32("Count", Me.Count)
    chunk.SetInt32("Decimals", Decimals)

    For i As Integer = 0 To Count - 1
      Dim dflt As Decimal = 0.5D * (Minimum + Maximum)
      If (i < m_values.Count) Then dflt = m_values(i)
      chunk.SetDecimal("Value", i, dflt)
    Next

    Return MyBase.Write(writer)
  End Function

  ''' <summary>
  ''' A file without the GeneData chunk falls back to 0–100, ten genes and three decimals. Otherwise
  ''' each missing value defaults to the midpoint of the loaded range.
  ''' </summary>
  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    m_values.Clear()

    Dim chunk = reader.FindChunk("GeneData")
    If (chunk Is Nothing) Then
      Minimum = 0
      Maximum = 100
      Count = 10
      Decimals = 3
    Else
      Minimum = chunk.GetDecimal("Minimum")
      Maximum = chunk.GetDecimal("Maximum")
      Count = chunk.GetInt32("Count")
      Decimals = chunk.GetInt32("Decimals")

      For i As Integer = 0 To Count - 1
        Dim dflt As Decimal = 0.5D * (Minimum + Maximum)
        chunk.TryGetDecimal("Value", i, dflt)
        m_values.Add(dflt)
      Next
    End If

    Return MyBase.Read(reader)
  End Function
#End Region

#Region "State Awareness"
  ''' <summary>
  ''' Stores the limits, the count, the decimals and each gene's rounded Value as XML, so restoring
  ''' a state drops precision beyond Decimals.
  ''' </summary>
  Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
    Dim chunk = New GH_IO.Serialization.GH_LooseChunk("GeneList")
    chunk.SetDecimal("Minimum", Minimum)
    chunk.SetDecimal("Maximum", Maximum)
    chunk.SetInt32("Count", Count)
    chunk.SetInt32("Decimals", Decimals)

    For i As Integer = 0 To Count - 1
      chunk.SetDecimal("Item", i, Value(i))
    Next

    Return chunk.Serialize_Xml()
  End Function
  ''' <summary>
  ''' Overwrites only the items present in the state. Any failure is swallowed, leaving whatever was
  ''' set before it, and the solution is still expired in the Finally block.
  ''' </summary>
  Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
    Try
      Dim chunk = New GH_IO.Serialization.GH_LooseChunk("GeneList")
      chunk.Deserialize_Xml(state)

      Me.Minimum = chunk.GetDecimal("Minimum")
      Me.Maximum = chunk.GetDecimal("Maximum")
      Me.Count = chunk.GetInt32("Count")
      Me.Decimals = chunk.GetInt32("Decimals")

      For i As Integer = 0 To Count - 1
        If Not chunk.ItemExists("Item", i) Then Continue For
        Value(i) = chunk.GetDecimal("Item", i)
      Next
    Catch ex As Exception

    Finally
      Me.ExpireSolution(False)
    End Try
  End Sub
#End Region

End Class
