Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a univariate curve domain.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{D1A28E95-CF96-4936-BF34-8BF142D731BF}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{825EA536-AEBB-41e9-AF32-8BAEB2ECB590}")>
  Public Class Param_Interval
    Inherits GH_PersistentParam(Of GH_Interval)

#Region "Name And Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Domain", "Dom", "Contains a collection of numeric domains", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_Interval
      Return New GH_Interval()
    End Function

    ''' <summary>
    ''' Always uses an Interval as the preferred data type.
    ''' </summary>
    ''' <returns>An instance of <see cref="GH_Interval"/>.</returns>
    Protected Overrides Function PreferredCast(data As Object) As GH_Interval
      If data Is Nothing Then Return Nothing
      Dim interval As New GH_Interval
      If interval.CastFrom(data) Then Return interval
      Return Nothing
    End Function

    ''' <summary>
    ''' Pops up an input dialog that requests a single number for the current parameter.
    ''' </summary>
    ''' <returns>Success.</returns>
    Protected Overloads Function Prompt_Number(ByVal prompt As String, ByRef value As Double,
                                               Optional ByVal [default] As Double = Double.NaN) As GH_GetterResult
      ' NaN as the default is passed through to PromptNumber unchanged.
      Return GH_ParamUtil.PromptNumber(Me, prompt, value, [default])
    End Function
    ''' <summary>
    ''' Pops up an input dialog that requests a single curve domain for the current parameter.
    ''' </summary>
    ''' <returns>Success.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult

      ' A null value starts both prompts at 0; otherwise the current bounds are the defaults.
      Dim pt0 As Double = If(value Is Nothing, 0.0, value.Value.T0)
      Dim pt1 As Double = If(value Is Nothing, 0.0, value.Value.T1)

      ' The bounds are asked for in order. Cancelling the start skips the end prompt and leaves
      ' value unchanged.
      Dim rc As GH_GetterResult = Prompt_Number("Start of domain", pt0, pt0)
      If rc <> GH_GetterResult.success Then Return rc

      rc = Prompt_Number("End of domain", pt1, pt1)
      If rc <> GH_GetterResult.success Then Return rc

      ' The bounds are stored as entered without reordering; 5 then 2 gives a decreasing domain.
      value = New GH_Interval(pt0, pt1)

      ClearRuntimeMessages()
      value.ClearCaches()

      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Runs a multiple curve domain selection dialog that requests curve domains for the current parameter.
    ''' </summary>
    ''' <returns>Success.</returns>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
      Dim d As New GH_IntervalInputRecord
      Dim rc As GH_GetterResult = GH_ParamUtil.PromptInterval(Me, "Provide interval", d)
      If rc <> GH_GetterResult.success Then Return rc

      ' The list is replaced by the single new domain only after a successful prompt.
      value.Clear()
      value.Add(New GH_Interval(d.FirstValue, d.SecondValue))

      ClearRuntimeMessages()

      Return GH_GetterResult.success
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
        Return My.Resources.param_interval
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_Interval
    End Function

    ''' <summary>
    ''' Creates each one of the UI sections for each input.
    ''' </summary>
    Protected Overloads Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' The menu text box edits m_data directly through the two handlers below.
      Dim item As Menu_IntervalItem = New Menu_IntervalItem(m_data, AddressOf Menu_SingleIntervalValueTextChanged, AddressOf Menu_SingleIntervalValueKeyDown)
      Return item
    End Function
    Protected Sub Menu_SingleIntervalValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Runs on every text change. The solution expires only when the text parses, so partial
      ' input triggers no recompute.
      UpgradePersistentData()
      ClearRuntimeMessages()

      If ParseIntervalText(text, m_data) Then
        ExpireSolution(True)
      End If
    End Sub
    Protected Sub Menu_SingleIntervalValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      ' Enter is consumed here so it is not passed on as a keystroke.
      If e.KeyCode = Keys.Enter Then
        e.SuppressKeyPress = True
        e.Handled = True
      End If
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CustomMultiValueItem()
    End Function

#End Region

    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{D1A28E95-CF96-4936-BF34-8BF142D731BF}")
      End Get
    End Property
  End Class
End Namespace
