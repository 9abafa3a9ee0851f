Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.RemotePanel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Partial Public Class GH_NumberSlider

    ''' <summary>
    ''' Kinds of numbers a slider gives.
    ''' </summary>
    Public Enum GH_NumberSliderType
      ''' <summary>
      ''' SliderType maps these values one to one onto GH_SliderAccuracy. Write stores the
      ''' GH_SliderAccuracy value, not this enum.
      ''' </summary>
      FloatingPoint = 0
      Integers = 1
      EvenNumbers = 2
      OddNumbers = 3
    End Enum

    ''' <summary>
    ''' Created once in the constructor and never replaced, so the ValueChanged handler stays
    ''' attached for the life of the slider.
    ''' </summary>
    Private ReadOnly m_slider As GH_SliderBase
    ''' <summary>
    ''' Nothing when there is no expression, because the Expression setter turns blank text into
    ''' Nothing.
    ''' </summary>
    Private m_expression As String

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Number Slider", "Slider", "Numeric slider for single values", "Params", "Input"))
      m_slider = New GH_SliderBase()
      ' A new slider runs from 0 to 1 with 3 decimals and starts at 0.25.
      m_slider.Minimum = 0D
      m_slider.Maximum = 1D
      m_slider.DecimalPlaces = 3
      m_slider.Value = 0.25D
      ' Every ValueChanged raised by the slider expires the solution. SetSliderValue and Read turn
      ' RaiseEvents off so their assignments skip this handler.
      AddHandler m_slider.ValueChanged, AddressOf SliderValueChanged
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_NumberSliderAttributes(Me)
    End Sub

    Private Sub SliderValueChanged(sender As Object, e As GH_SliderEventArgs)
      ExpireSolution(True)
    End Sub

#Region "value"
    ''' <summary>
    ''' Gets the slider that holds the domain, accuracy and value.
    ''' </summary>
    Public ReadOnly Property Slider As GH_SliderBase
      Get
        Return m_slider
      End Get
    End Property

    ''' <summary>
    ''' Gets the current value of the slider, before any expression.
    ''' </summary>
    Public ReadOnly Property CurrentValue As Decimal
      Get
        Return m_slider.Value
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the kind of numbers the slider gives.
    ''' </summary>
    Public Property SliderType As GH_NumberSliderType
      Get
        ' Any accuracy other than Integer, Even or Odd reads back as FloatingPoint.
        Select Case m_slider.Type
          Case GH_SliderAccuracy.Integer : Return GH_NumberSliderType.Integers
          Case GH_SliderAccuracy.Even : Return GH_NumberSliderType.EvenNumbers
          Case GH_SliderAccuracy.Odd : Return GH_NumberSliderType.OddNumbers
          Case Else : Return GH_NumberSliderType.FloatingPoint
        End Select
      End Get
      Set(value As GH_NumberSliderType)
        ' Any value outside the three named kinds sets Float accuracy.
        Select Case value
          Case GH_NumberSliderType.Integers : m_slider.Type = GH_SliderAccuracy.Integer
          Case GH_NumberSliderType.EvenNumbers : m_slider.Type = GH_SliderAccuracy.Even
          Case GH_NumberSliderType.OddNumbers : m_slider.Type = GH_SliderAccuracy.Odd
          Case Else : m_slider.Type = GH_SliderAccuracy.Float
        End Select
      End Set
    End Property

    ''' <summary>
    ''' Sets the slider value without raising slider events. The value is limited to the domain
    ''' and rounded to the accuracy of the slider.
    ''' </summary>
    ''' <returns>True if the value changed.</returns>
    Public Function SetSliderValue(value As Decimal) As Boolean
      ' The old value is kept so the result can report whether the fixed value differs from it.
      Dim old As Decimal = m_slider.Value
      ' Events are off around the assignment, so callers decide when to expire. The mouse handlers
      ' and LoadState expire only when this returns True.
      m_slider.RaiseEvents = False
      m_slider.Value = value
      m_slider.FixValue()
      m_slider.RaiseEvents = True
      ' The comparison happens after FixValue. For example, with 3 decimals and a current value of
      ' 0.250, asking for 0.2504 rounds back to 0.250 and returns False.
      Return old <> m_slider.Value
    End Function

    ''' <summary>
    ''' Gets the number of steps in the slider domain at its accuracy: the range times 10 to the
    ''' decimal places for floating point sliders, the range for integers, half of it for even or
    ''' odd numbers. For example, 0 to 10 with 2 decimals gives 1000.
    ''' </summary>
    Public ReadOnly Property TickCount As Integer
      Get
        ' A reversed domain, where Minimum is above Maximum, gives a negative range and so a
        ' negative count. An equal Minimum and Maximum gives 0.
        Dim range As Decimal = m_slider.Maximum - m_slider.Minimum
        Select Case m_slider.Type
          Case GH_SliderAccuracy.Float : range *= CDec(Math.Pow(10.0, m_slider.DecimalPlaces))
          ' With even or odd numbers only every second integer is a step. For example, 0 to 9
          ' gives 4.5, which is floored to 4.
          Case GH_SliderAccuracy.Even, GH_SliderAccuracy.Odd : range /= 2D
        End Select
        ' Floor drops a partial last step. The Min keeps CInt from overflowing: 0 to 1000000000
        ' with 3 decimals gives 10^12 steps, which is capped at Integer.MaxValue.
        Return CInt(Math.Min(Decimal.Floor(range), Integer.MaxValue))
      End Get
    End Property
    ''' <summary>
    ''' Gets or sets the slider value as a step from the minimum, 0 to TickCount.
    ''' </summary>
    Public Property TickValue As Integer
      Get
        Dim count As Integer = TickCount
        ' A count of 0 or less returns 0. This also avoids dividing by a zero span when Minimum
        ' equals Maximum.
        If count <= 0 Then Return 0
        ' For example, 0 to 10 with 2 decimals gives 1000 steps. A value of 2.5 gives 2.5 / 10 *
        ' 1000 = 250.
        Return CInt(Decimal.Round((m_slider.Value - m_slider.Minimum) / (m_slider.Maximum - m_slider.Minimum) * count))
      End Get
      Set(value As Integer)
        Dim count As Integer = TickCount
        ' When the domain has no steps the setter does nothing.
        If count <= 0 Then Return
        ' This is the inverse of the getter: tick 250 on 0 to 10 with 1000 steps gives 0 + 10 *
        ' 250 / 1000 = 2.5. Unlike SetSliderValue, this assignment keeps events on, so
        ' ValueChanged can expire the solution.
        m_slider.Value = m_slider.Minimum + (m_slider.Maximum - m_slider.Minimum) * value / count
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets an expression applied to the slider value (variable x) before it is given
    ''' out. Nothing or empty means no expression.
    ''' </summary>
    Public Property Expression As String
      Get
        Return m_expression
      End Get
      Set(value As String)
        ' Blank text is stored as Nothing, so CollectVolatileData_Custom and Write both treat it
        ' as no expression.
        m_expression = If(String.IsNullOrWhiteSpace(value), Nothing, value)
      End Set
    End Property

    ''' <summary>
    ''' Sets the slider from an init code: a value, or min&lt;value&lt;max.
    ''' </summary>
    Public Sub SetInitCode(code As String) Implements IGH_InitCodeAware.SetInitCode
      If String.IsNullOrWhiteSpace(code) Then Return
      ' For example, "0<5<10" splits into three numbers and "5" into one. A code with two parts
      ' parses but matches neither case, so it changes nothing.
      Dim parts As String() = code.Split("<"c)
      Dim numbers As New List(Of Decimal)
      For Each part As String In parts
        Dim number As Decimal
        ' The invariant culture always uses "." as the decimal separator, and NumberStyles.Float
        ' accepts a sign and an exponent. Any part that fails to parse leaves the slider
        ' unchanged.
        If Not Decimal.TryParse(part.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return
        numbers.Add(number)
      Next
      If numbers.Count = 3 Then
        ' The domain is set before the value, so SetSliderValue limits the value to the new
        ' bounds. For example, "0<12<10" ends with the value at 10.
        m_slider.Minimum = numbers(0)
        m_slider.Maximum = numbers(2)
        SetSliderValue(numbers(1))
      ElseIf numbers.Count = 1 Then
        ' A single number widens the domain just enough to hold it. For example, 5 on the default
        ' 0 to 1 slider gives a maximum of 5 and a value of 5.
        If numbers(0) > m_slider.Maximum Then m_slider.Maximum = numbers(0)
        If numbers(0) < m_slider.Minimum Then m_slider.Minimum = numbers(0)
        SetSliderValue(numbers(0))
      End If
    End Sub
#End Region

#Region "solution"
    Protected Overrides Sub CollectVolatileData_Custom()
      ' The output is rebuilt on every solution, and holds at most one item at path {0}.
      m_data.Clear()
      Dim value As Double = Convert.ToDouble(m_slider.Value)
      If Not String.IsNullOrEmpty(m_expression) Then
        Try
          Dim parser As New GH_ExpressionParser(True)
          ' The slider value is visible to the expression as the variable x.
          parser.AddVariable("x", value)
          Dim result As GH_Variant = parser.Evaluate(GH_ExpressionSyntaxWriter.RewriteForEvaluator(m_expression))
          Dim number As Double
          ' When the result is missing or not a number, the error is reported and m_data stays
          ' empty, so the slider gives no value.
          If result Is Nothing OrElse Not GH_Convert.ToDouble(result.ToGoo(), number, GH_Conversion.Both) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Expression did not return a number")
            Return
          End If
          value = number
        Catch ex As Exception
          ' Any exception from parsing or evaluating the expression also leaves the output empty.
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Expression generated an error: {0}", ex.Message))
          Return
        End Try
      End If
      m_data.Append(New GH_Number(value), New GH_Path(0))
    End Sub

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    Public Overloads Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property
#End Region

#Region "state and publishing"
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' The state is the raw slider value in the invariant culture, before any expression, which
      ' is the form LoadState parses.
      Return m_slider.Value.ToString(CultureInfo.InvariantCulture)
    End Function
    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      Dim value As Decimal
      If Decimal.TryParse(state, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
        ' The solution is expired only when the loaded value actually changed the slider.
        If SetSliderValue(value) Then ExpireSolution(False)
      End If
    End Sub
    Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_NumberSliderPublishProxy(Me)
    End Function
#End Region

#Region "properties"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return SliderGuid
      End Get
    End Property
    ''' <summary>The component id of every number slider.</summary>
    Public Shared ReadOnly Property SliderGuid As Guid
      Get
        Return New Guid("{57da07bd-ecab-415d-9d86-af36d7073abc}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_NumberSlider_24x24
      End Get
    End Property
#End Region

#Region "serialization"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' All slider settings go in one "Slider" chunk. Expression is written only when set, so a
      ' slider without one has no Expression key.
      Dim chunk As GH_IWriter = writer.CreateChunk("Slider")
      chunk.SetDecimal("Min", m_slider.Minimum)
      chunk.SetDecimal("Max", m_slider.Maximum)
      chunk.SetDecimal("Value", m_slider.Value)
      chunk.SetInt32("Digits", m_slider.DecimalPlaces)
      chunk.SetInt32("Type", CInt(m_slider.Type))
      chunk.SetInt32("GripDisplay", CInt(m_slider.GripDisplay))
      If Not String.IsNullOrEmpty(m_expression) Then chunk.SetString("Expression", m_expression)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim chunk As GH_IReader = reader.FindChunk("Slider")
      ' Without a Slider chunk the slider keeps its current settings and only the base data is
      ' read.
      If chunk IsNot Nothing Then
        ' Events are off while loading, so the assignments below do not expire the solution one by
        ' one.
        m_slider.RaiseEvents = False
        ' Type, Digits, Min, Max and Value use Get rather than TryGet, so the chunk must contain
        ' all of them. GripDisplay is optional and keeps its current value when missing.
        m_slider.Type = CType(chunk.GetInt32("Type"), GH_SliderAccuracy)
        m_slider.DecimalPlaces = chunk.GetInt32("Digits")
        m_slider.Minimum = chunk.GetDecimal("Min")
        m_slider.Maximum = chunk.GetDecimal("Max")
        m_slider.Value = chunk.GetDecimal("Value")
        Dim grip As Integer = CInt(m_slider.GripDisplay)
        chunk.TryGetInt32("GripDisplay", grip)
        m_slider.GripDisplay = CType(grip, GH_SliderGripDisplay)
        m_slider.RaiseEvents = True
        Dim expression As String = Nothing
        ' The old expression is cleared first, so a file without an Expression key removes it.
        ' Assigning through the property turns blank text into Nothing.
        m_expression = Nothing
        If chunk.TryGetString("Expression", expression) Then Me.Expression = expression
      End If
      Return MyBase.Read(reader)
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Canvas attributes of a number slider: the nickname and a rail with the value grip.
  ''' Dragging on the rail changes the value.
  ''' </summary>
  Public Class GH_NumberSliderAttributes
    Inherits GH_Attributes(Of GH_NumberSlider)

    ''' <summary>
    ''' Layout sets the name and rail boxes. m_dragging is True from a left press on the rail until
    ''' the next mouse up.
    ''' </summary>
    Private m_name As RectangleF
    Private m_rail As RectangleF
    Private m_dragging As Boolean

    Public Sub New(owner As GH_NumberSlider)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Layout()
      ' The pivot is snapped to whole units before the boxes are derived from it.
      Pivot = GH_Convert.ToPoint(Pivot)
      ' The name box is the nickname width plus 16 units of padding, and 20 units high.
      Dim nameWidth As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted) + 16
      m_name = New RectangleF(Pivot, New SizeF(nameWidth, 20))
      ' The rail is 160 units wide and sits right of the name box at the same top and height.
      m_rail = New RectangleF(m_name.Right, m_name.Top, 160, m_name.Height)
      Bounds = RectangleF.Union(m_name, m_rail)
      ' The rail box is passed on to the slider, so its Bounds match what is drawn here.
      Owner.Slider.Bounds = GH_Convert.ToRectangle(m_rail)
    End Sub

    Private Function ValueAt(x As Single) As Decimal
      ' The x position becomes a fraction of the rail, clamped to 0..1. The Max of 1 stops a zero
      ' width from dividing by zero. For example, a rail at left 100 with width 160 and x 140
      ' gives t = 0.25, which is 0.25 on a 0 to 1 slider.
      Dim t As Double = Math.Max(0.0, Math.Min(1.0, (x - m_rail.Left) / Math.Max(1.0F, m_rail.Width)))
      Dim slider As GH_SliderBase = Owner.Slider
      Return slider.Minimum + CDec(t) * (slider.Maximum - slider.Minimum)
    End Function

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = MouseButtons.Left AndAlso m_rail.Contains(e.CanvasLocation) Then
        ' The undo record is taken before the first value change of the drag.
        Owner.RecordUndoEvent("Slider change")
        m_dragging = True
        ' The value jumps to the pressed point at once. Capture routes the following moves and the
        ' release to these attributes.
        If Owner.SetSliderValue(ValueAt(e.CanvasX)) Then Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Capture
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If m_dragging Then
        ' The solution is expired only when the fixed value changed, so moves within one accuracy
        ' step do not trigger a new solution.
        If Owner.SetSliderValue(ValueAt(e.CanvasX)) Then Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If m_dragging Then
        m_dragging = False
        ' Release ends the capture that mouse down started.
        Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = MouseButtons.Left Then
        Dim popup As New GH_NumberSliderPopup()
        popup.Setup(Owner)
        GH_WindowsFormUtil.CenterFormOnCursor(popup, True)
        ' The popup is modal, and the solution is expired only when it closes with OK.
        If popup.ShowDialog(Instances.DocumentEditor) = DialogResult.OK Then Owner.ExpireSolution(True)
        popup.Dispose()
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      If channel <> GH_CanvasChannel.Objects Then Return
      ' Nothing is drawn when the bounds, grown by a 10 unit margin, are outside the view.
      If Not canvas.Viewport.IsVisible(Bounds, 10.0F) Then Return

      ' The implied style gives the text colour that matches the capsule state.
      Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)
      Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
      capsule.AddOutputGrip(OutputGrip.Y)
      capsule.Render(graphics, Selected, Owner.Locked, True)
      capsule.Dispose()

      Using brush As New SolidBrush(style.Text)
        graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, brush, m_name, GH_TextRenderingConstants.CenterCenter)
        Dim slider As GH_SliderBase = Owner.Slider
        Dim span As Decimal = slider.Maximum - slider.Minimum
        ' t is where the value lies in the domain, and is 0 when the span is zero to avoid
        ' dividing by zero. For example, 0.25 on 0 to 1 gives t = 0.25.
        Dim t As Single = If(span = 0D, 0.0F, CSng((slider.Value - slider.Minimum) / span))
        Dim rail As RectangleF = m_rail
        ' The track is 4 units shorter at each end and 8 units thinner on each side, which leaves
        ' a thin bar.
        rail.Inflate(-4, -8)
        graphics.FillRectangle(Brushes.DimGray, rail)
        ' The 6 unit grip is centred on t along the inner track but nearly spans the full rail
        ' height.
        Dim grip As New RectangleF(rail.Left + t * rail.Width - 3, m_rail.Top + 2, 6, m_rail.Height - 4)
        graphics.FillRectangle(Brushes.White, grip)
        graphics.DrawRectangle(Pens.Black, grip.X, grip.Y, grip.Width, grip.Height)
        ' GripText is drawn at the far end of the rail.
        graphics.DrawString(slider.GripText, GH_FontServer.StandardAdjusted, brush, m_rail, GH_TextRenderingConstants.FarCenter)
      End Using
    End Sub
  End Class
End Namespace
