' Provides the floating-point number parameter: it casts data to GH_Number, converts to and from
' GH_Variant for expressions, and prompts through GH_NumberInputRecord. Each record carries the
' AngleParameter and UseDegrees flags and any named values. Typed menu text is parsed by
' ParseDoubleText with UseDegrees, and the solution expires when parsing succeeds.
' PopulateValueList and PopulateNumberSlider turn the collected volatile numbers into value-list
' items or a slider range.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Class that describes a Param_Number Parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Partial Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

#Region "Custom UI"
    Private Structure NamedValue
      Public Sub New(ByVal name As String, ByVal value As Double)
        Me.Name = name
        Me.Value = value
      End Sub
      ''' <summary>
      ''' Keys the pair by Name. Its value pairs the text from GH_ValueDictionary.TranslatedAngle
      ''' for the given flags with the raw number.
      ''' </summary>
      Public Function ToKeyValuePair(ByVal angle As Boolean, ByVal degrees As Boolean) As KeyValuePair(Of String, (String, Double))
        Return New KeyValuePair(Of String, (String, Double))(Name, (GH_ValueDictionary.TranslatedAngle(angle, degrees, Value), Value))
      End Function
      Public Name As String
      Public Value As Double
    End Structure
    ''' <summary>
    ''' Keeps named values in insertion order; duplicates are allowed.
    ''' </summary>
    Private ReadOnly _values As New List(Of NamedValue)

#End Region

#Region "Name and Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number
    End Function

    ''' <summary>
    ''' Always use a Number as the preferred data type.
    ''' </summary>
    ''' <returns>An instance of <see cref="GH_Number"/></returns>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      If (data Is Nothing) Then
        Return Nothing
      End If
      Dim num As New GH_Number
      If num.CastFrom(data) Then Return num
      Return Nothing
    End Function
    ''' <summary>
    ''' Captures input from the user for the current parameter.
    ''' </summary>
    ''' <returns>Success</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      ' A null value is replaced first, so its Value can be the starting value of the prompt.
      If value Is Nothing Then value = New GH_Number()
      Dim rec As New GH_NumberInputRecord With {
        .Angle = AngleParameter,
        .UseDegrees = UseDegrees
      }
      ' Named values are copied into a fresh record on every call, so changes between prompts show
      ' up the next time.
      If HasNamedValues Then
        For Each item As NamedValue In _values
          rec.NamedValues.Add(item.Name, item.Value)
        Next
      End If
      Dim res As GH_GetterResult = GH_ParamUtil.PromptNumber(Me, "Specify a number", value.Value, rec)
      If res = GH_GetterResult.success Then
        ' rec.Value is written into the existing instance, so any holder of that GH_Number sees
        ' the change in place.
        value.Value = rec.Value

        ClearRuntimeMessages()
        value.ClearCaches()
      End If

      Return res
    End Function
    ''' <summary>
    ''' Captures input from the user for the current parameter
    ''' </summary>
    ''' <returns>Success</returns>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Dim rec As New GH_NumberInputRecord With {
        .Angle = AngleParameter,
        .UseDegrees = UseDegrees
      }
      If HasNamedValues Then
        For Each item As NamedValue In _values
          rec.NamedValues.Add(item.Name, item.Value)
        Next
      End If
      ' On success the list is replaced by one GH_Number built from rec.Value; any other result
      ' leaves it untouched.
      Dim res As GH_GetterResult = GH_ParamUtil.PromptNumber(Me, "Specify numbers", rec)
      If res = GH_GetterResult.success Then
        value.Clear()
        value.Add(New GH_Number(rec.Value))
        ClearRuntimeMessages()
      End If

      Return res
    End Function

    Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
      Return New GH_Variant(T.Value)
    End Function
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Number
      Return New GH_Number(var.ToDouble)
    End Function

    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
    End Sub

    Friend Property Validate As Validator
    Friend Property Minimum As Double
    Friend Property Maximum As Double

    Public Property AngleParameter As Boolean
    Public Property UseDegrees As Boolean

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Return MyBase.StateTags
      End Get
    End Property
#End Region

#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_number
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Return New Menu_NumberItem(m_data, AddressOf Menu_SingleDoubleValueTextChanged, AddressOf Menu_SingleDoubleValueKeyDown)
    End Function
    Protected Sub Menu_SingleDoubleValueTextChanged(sender As GH_MenuTextBox, text As String)
      UpgradePersistentData()
      ClearRuntimeMessages()

      ' UseDegrees is passed to the parser, and the solution expires only when the parse reports
      ' success.
      If ParseDoubleText(text, m_data, UseDegrees) Then
        ExpireSolution(True)
      End If
    End Sub
    Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      ' Enter is marked handled and its key press suppressed; the value is committed by the
      ' text-changed handler.
      If e.KeyCode = Keys.Enter Then
        e.SuppressKeyPress = True
        e.Handled = True
      End If
    End Sub
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CustomMultiValueItem()
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_Number
    End Function

#End Region

#Region "Menu"

    ''' <summary>
    ''' Appends without a duplicate check and without expiring the solution, unlike
    ''' ClearNamedValues.
    ''' </summary>
    Public Sub AddNamedValue(ByVal name As String, ByVal value As Double)
      _values.Add(New NamedValue(name, value))
    End Sub
    Public Sub ClearNamedValues()
      ' The guard keeps clearing an empty list from starting a new solution.
      If HasNamedValues Then
        _values.Clear()
        ExpireSolution(True)
      End If
    End Sub
    Public ReadOnly Property HasNamedValues As Boolean
      Get
        Return (_values.Count > 0)
      End Get
    End Property

    Friend Sub PopulateValueList(ByVal list As GH_ValueList)
      list.ListItems.Clear()

      ' Each valid item in the tree becomes one list item, in tree order, with its ToString text
      ' passed as both constructor arguments. Invalid items are skipped and duplicates are kept.
      For Each goo As GH_Number In VolatileData.AllData(True)
        If Not goo.IsValid Then Continue For
        list.ListItems.Add(New GH_ValueListItem(goo.ToString(), goo.ToString()))
      Next
    End Sub
    ''' <summary>
    ''' Finds the lowest and highest collected values and makes them the slider's range, with the
    ''' slider's value at the lowest. For values 2.5, -1 and 4, the range is -1 to 4 and the value
    ''' is -1.
    ''' </summary>
    Friend Sub PopulateNumberSlider(ByVal slider As GH_NumberSlider)
      'Find the range of the collected values.
      Dim lowest As Double = Double.MaxValue
      Dim highest As Double = Double.MinValue
      For Each goo As GH_Number In VolatileData.AllData(True)
        lowest = Math.Min(lowest, goo.Value)
        highest = Math.Max(highest, goo.Value)
      Next
      ' lowest starts at Double.MaxValue and highest at Double.MinValue, so an empty tree leaves
      ' lowest above highest and the slider is not touched.
      If lowest > highest Then Return

      slider.Slider.Minimum = CDec(lowest)
      slider.Slider.Maximum = CDec(highest)
      slider.SetSliderValue(CDec(lowest))

      ' Expires the slider's solution after its range and value are applied, so its output
      ' reflects them.
      slider.ExpireSolution(True)
    End Sub
    Protected Friend Overrides Sub Menu_AppendConnectSources(ByVal menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)
    End Sub

#End Region

#Region "General"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{5B9D6E2A-7C41-4F83-9A0E-2D6C1B8F4E37}")
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
