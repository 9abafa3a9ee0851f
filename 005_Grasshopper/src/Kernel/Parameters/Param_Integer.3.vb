' Provides the integer parameter: it casts incoming objects to GH_Integer, converts to and from
' GH_Variant for expressions, and prompts the user through GH_IntegerInputRecord. An optional list
' of named values, filled by AddNamedValue and emptied by ClearNamedValues, is copied into each
' prompt record. When that list is present, the menu entry for connecting a new integer source is
' not offered. PopulateValueList and PopulateNumberSlider read the collected volatile data and use
' it to seed a value list or a slider range.
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Describes a Param_Integer Parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Public Class Param_Integer
    Inherits GH_ExpressionParam(Of GH_Integer)

#Region "Custom UI"
    ''' <summary>
    ''' Pairs a display name with an integer. m_values keeps these pairs in the order they were
    ''' added, duplicates included.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(ByVal name As String, ByVal value As Integer)
        Me.Name = name
        Me.Value = value
      End Sub
      Public Name As String
      Public Value As Integer
    End Structure
    Private ReadOnly m_values As New List(Of NamedValue)

#End Region

#Region "Name and Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Integer", "Int", "Contains a collection of integer numbers", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_Integer
      Return New GH_Integer()
    End Function

    ''' <summary>
    ''' Always use an Integer as the preferred data type.
    ''' </summary>
    ''' <returns>An instance of <see cref="GH_Integer"/>.</returns>
    Protected Overrides Function PreferredCast(data As Object) As GH_Integer
      ' Gives Nothing for null input or input that cannot be cast. Any other object gives a new
      ' GH_Integer holding the value cast from data.
      If data Is Nothing Then Return Nothing
      Dim result As New GH_Integer
      If result.CastFrom(data) Then Return result
      Return Nothing
    End Function

    ''' <summary>
    ''' Pops up an input dialog that requests a variety of integer for the current parameter.
    ''' </summary>
    ''' <returns>Success.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Integer) As GH_GetterResult
      ' A null value is replaced first so that value.Value can serve as the starting value of the
      ' prompt.
      If value Is Nothing Then value = New GH_Integer()
      Dim rec As New GH_IntegerInputRecord
      ' Named values are copied into a fresh record on each call, so changes made between prompts
      ' show up the next time the prompt opens.
      If HasNamedValues Then
        For Each item In m_values
          rec.NamedValues.Add(item.Name, item.Value)
        Next
      End If
      Dim res As GH_GetterResult = GH_ParamUtil.PromptIntegral(Me, "Provide integer value",
                                                                    value.Value, rec)
      If res = GH_GetterResult.success Then
        ' The stored integer is rec.OptionIndex as filled in by PromptIntegral, written into the
        ' existing instance rather than a new one.
        value.Value = rec.OptionIndex

        ClearRuntimeMessages()
        ' Caches are cleared after the value changes, so no cached form of the old integer is left
        ' behind.
        value.ClearCaches()
      End If

      Return res
    End Function
    ''' <summary>
    ''' Runs a multiple selection dialog that requests integers for the current parameter.
    ''' </summary>
    ''' <returns>Success.</returns>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Integer)) As GH_GetterResult
      Dim rec As New GH_IntegerInputRecord
      If HasNamedValues Then
        For Each item In m_values
          rec.NamedValues.Add(item.Name, item.Value)
        Next
      End If
      ' This overload takes no starting value. On success the list is replaced by one GH_Integer
      ' built from rec.OptionIndex; on any other result it is left as it was.
      Dim res As GH_GetterResult = GH_ParamUtil.PromptIntegral(Me, "Provide integer value(s)", rec)
      If res = GH_GetterResult.success Then
        value.Clear()
        value.Add(New GH_Integer(rec.OptionIndex))
        ClearRuntimeMessages()
      End If

      Return res
    End Function

    Protected Overrides Function ConvertT2Var(T As GH_Integer) As GH_Variant
      ' These two conversions are the pair the expression base class uses. Going back, a
      ' non-integer variant is turned into a whole number in whatever way GH_Variant.ToInteger
      ' does.
      Return New GH_Variant(T.Value)
    End Function
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Integer
      Return New GH_Integer(var.ToInteger)
    End Function

#End Region


#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_integer
      End Get
    End Property
    ''' <summary>
    ''' Appends the menu items to the dropdown.
    ''' </summary>
    ''' <param name="menu">A dropdown menu.</param>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
    End Sub
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CustomSingleValueItem()
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CustomMultiValueItem()
    End Function
    Protected Overrides Function VolatileDataDescription() As String
      Return MyBase.VolatileDataDescription()
    End Function
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_Integer
    End Function
#End Region

#Region "Menu"

    ''' <summary>
    ''' Appends without checking for an existing name and does not expire the solution, unlike
    ''' ClearNamedValues.
    ''' </summary>
    Public Sub AddNamedValue(ByVal name As String, ByVal value As Integer)
      m_values.Add(New NamedValue(name, value))
    End Sub
    Public Sub ClearNamedValues()
      ' The guard keeps clearing an already empty list from starting a new solution.
      If HasNamedValues Then
        m_values.Clear()
        ExpireSolution(True)
      End If
    End Sub
    Public ReadOnly Property HasNamedValues As Boolean
      Get
        Return (m_values.Count > 0)
      End Get
    End Property

    Friend Sub PopulateValueList(ByVal list As GH_ValueList)
      list.ListItems.Clear()

      ' Scans about twenty branches per order of magnitude. With 45 paths, Ceiling(2.25) = 3,
      ' Floor(Log10 3) = 0 and 10^0 = 1, so every path is scanned. With 250 paths, Ceiling(12.5) =
      ' 13 and Floor(Log10 13) = 1, so the step is 10. With 0 paths, Log10(0) is negative
      ' infinity, Pow gives 0, and Math.Max raises the step to 1.
      Dim [step] As Integer = Math.Max(1, CInt(Math.Pow(10, Math.Floor(Math.Log10(Math.Ceiling(VolatileData.PathCount / 20))))))

      For i As Integer = 0 To VolatileData.PathCount - 1 Step [step]
        Dim prevData As List(Of GH_Integer) = VolatileData.Branches(i)

        If prevData.Count > 0 Then
          For j As Integer = 0 To prevData.Count - 1
            ' A null or invalid item ends the listing for this branch instead of being skipped, so
            ' the items after it are never added.
            If prevData(j) Is Nothing Then
              Exit For
            ElseIf Not prevData(j).IsValid Then
              Exit For
            End If
            Dim item As _
                New GH_ValueListItem(prevData(j).ToString(), prevData(j).ToString())
            list.ListItems.Add(item)
          Next
          ' Leaves the path loop after the first non-empty branch, even if that branch added no
          ' items because its first entry was null or invalid.
          Exit For
        End If
      Next

    End Sub
    ''' <summary>
    ''' Collects the distinct integer values from the volatile tree, takes their minimum and maximum
    ''' as bounds, and sets the slider up for whole numbers with its value at 0.
    ''' </summary>
    Friend Sub PopulateNumberSlider(ByVal slider As GH_NumberSlider)
      'Find relevant integer values.
      Dim distinctValues As New List(Of Integer)
      For Each goo As GH_Integer In VolatileData.AllData(True)
        If Not distinctValues.Contains(goo.Value) Then distinctValues.Add(goo.Value)
      Next
      Dim bounds As Rhino.Geometry.Interval = Rhino.Geometry.Interval.Unset
      If distinctValues.Count > 0 Then bounds = New Rhino.Geometry.Interval(distinctValues.Min(), distinctValues.Max())

      slider.IsInteger = True
      slider.Slider.DecimalPlaces = 0
      slider.Slider.Type = GH_SliderAccuracy.Integer

      slider.SetSliderValue(0)

      ' With exactly one distinct value the slider gets the fixed init code "0..0..1" and range 0
      ' to 1, whatever that value is. With two or more, the init code is the minimum and maximum
      ' joined by a space; values 3, 7 and 5 give "3 7". With none, the endpoints of
      ' Interval.Unset are written into the string as they stand.
      If distinctValues.Count = 1 Then
        slider.SetInitCode("0..0..1")
        slider.Slider.Minimum = 0
        slider.Slider.Maximum = 1
      Else
        slider.SetInitCode(bounds.T0 & " " & bounds.T1)

      End If

      ' Expires the slider's solution after its settings are applied, so its output reflects them.
      slider.ExpireSolution(True)

    End Sub
    ''' <summary>
    ''' Appends a number slider to the canvas.
    ''' </summary>
    ''' <param name="menu">Menu to append to.</param>
    Protected Friend Overrides Sub Menu_AppendConnectSources(ByVal menu As ToolStripDropDown)
      ' No source entry is offered when m_data is empty or when named values exist.
      If (m_data.IsEmpty OrElse HasNamedValues) Then Return

      Dim slider As Menu_IntegerSource = New Menu_IntegerSource(AddressOf CreateAttributes)
      slider.AppendAction(menu)

      ' A spacer is appended after the source action, setting it apart from the menu entries that
      ' follow.
      Dim spacer As GH_Component_Menu_Spacer = New GH_Component_Menu_Spacer()
      spacer.AppendToMenu(menu)

    End Sub
#End Region

    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")
      End Get
    End Property

  End Class

End Namespace
