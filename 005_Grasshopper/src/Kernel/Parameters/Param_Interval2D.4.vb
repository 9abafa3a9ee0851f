Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports My.Resources
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Param_Interval2D defines a persistent parameter type for bounded 
  ''' intervals.
  ''' </summary>
  Public Class Param_Interval2D
    Inherits GH_PersistentParam(Of GH_Interval2D)

    ''' <summary>
    ''' Create a new instance of the 2D Interval parameter object.
    ''' </summary>
    Public Sub New()
      ' The parameter's display name, nickname and description are in Chinese, while TypeName
      ' below returns the English "Domain²".
      MyBase.New(New GH_InstanceDescription("区间²", "Domain²", "包含一组二维数值区间", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the 
    ''' User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_2DInterval_24x24
      End Get
    End Property

    ''' <summary>
    ''' Each component must have a unique Guid to identify it. 
    ''' It is vital this Guid doesn't change otherwise old ghx files 
    ''' that use the old ID will partially fail during loading.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{90744326-EB53-4a0e-B7EF-4B45F5473D6E}")
      End Get
    End Property

#Region "Custom UI"
    ''' <summary>
    ''' Exposure override. Shows the parameter in the secondary drop-down section.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Create a new instance of the appropriate goo class
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Interval2D
      Return New GH_Interval2D()
    End Function

    ''' <summary>
    ''' Cast input data to a GH_Interval2D wrapper
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Interval2D
      ' Only a UVInterval is wrapped here. Any other input type gives Nothing from this method.
      If TypeOf data Is UVInterval Then
        Return New GH_Interval2D(CType(data, UVInterval))
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Launch a 'prompt for number' to the user.
    ''' </summary>
    Private Function Prompt_Number(prompt As String, ByRef value As Double) As Boolean
      ' value goes in as the number shown to the user and comes out as the number entered. Any
      ' result other than Success, such as Escape, gives False.
      Return Rhino.Input.RhinoGet.GetNumber(prompt, False, value) = Rhino.Commands.Result.Success
    End Function

    ''' <summary>
    ''' Launch the appropriate Singular Prompt in Grasshopper
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval2D) As GH_GetterResult
      Dim U0, U1, V0, V1 As Double

      ' With no current value, the prompts start from the unit square, U 0 to 1 and V 0 to 1.
      If value Is Nothing Then
        U0 = 0.0
        U1 = 1.0
        V0 = 0.0
        V1 = 1.0
      Else
        ' Min and Max are used, not T0 and T1, so a decreasing interval is offered in increasing
        ' order. For example, a stored U of (5, 2) gives the defaults U0 = 2 and U1 = 5.
        U0 = value.Value.U.Min
        U1 = value.Value.U.Max
        V0 = value.Value.V.Min
        V1 = value.Value.V.Max
      End If

      ' Cancelling any of the four prompts aborts the whole entry, and value is left as it was
      ' passed in.
      If (Not Prompt_Number("U向数字区间的起首", U0)) Then Return GH_GetterResult.cancel
      If (Not Prompt_Number("U向数字区间的末尾", U1)) Then Return GH_GetterResult.cancel
      If (Not Prompt_Number("V向数字区间的起首", V0)) Then Return GH_GetterResult.cancel
      If (Not Prompt_Number("V向数字区间的末尾", V1)) Then Return GH_GetterResult.cancel

      ' The bounds are used exactly as entered, with no sorting. Entering U0 = 3 and U1 = 1 gives
      ' a decreasing U interval.
      value = New GH_Interval2D(New UVInterval(New Interval(U0, U1), New Interval(V0, V1)))
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Launch the appropriate Plural Prompt in Grasshopper
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval2D)) As GH_GetterResult
      ' Whatever list the caller passed in is replaced rather than appended to.
      value = New List(Of GH_Interval2D)
      Do
        Dim res As GH_Interval2D = Nothing
        ' res starts as Nothing on every pass, so each interval's prompts start from the unit
        ' square and not from the previous entry.
        Dim rc As GH_GetterResult = Prompt_Singular(res)
        ' Prompt_Singular in this class returns only cancel or success, so Escape ends the list.
        ' Intervals entered before the Escape are kept.
        If rc = GH_GetterResult.cancel Then Exit Do
        If rc = GH_GetterResult.accept Then Exit Do
        If rc = GH_GetterResult.success Then value.Add(res)
      Loop

      ' If the very first prompt is cancelled, no intervals were collected and the whole getter
      ' reports cancel.
      If value.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#Region "User Interface"
    ''' <summary>
    ''' Allow IntervalPicker drop-down menu.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item = New ToolStripMenuItem("区间(&D)")
      Dim picker = New GH_Interval2DPicker()
      Dim current = New UVInterval(New Interval(0.0, 1.0), New Interval(0.0, 1.0))

      ' The picker is seeded from persistent data only when exactly one value is stored. Otherwise
      ' it shows the unit square.
      If (PersistentDataCount = 1) Then
        Dim first = PersistentData.FirstItem(False)
        If (Not first Is Nothing) Then current = first.Value
      End If

      picker.Interval = current
      picker.BackColor = SystemColors.Window

      AddHandler picker.IntervalChanged, AddressOf IntervalPicker_IntervalChanged
      Menu_AppendCustomItem(item.DropDown, picker, Nothing, True, 200, True)

      Return item
    End Function

    ''' <summary>
    ''' Respond to changed events originating from the IntervalPicker.
    ''' </summary>
    Private Sub IntervalPicker_IntervalChanged(sender As GH_Interval2DPicker, int As UVInterval)
      ' Every change from the picker replaces all persistent data with one interval, then
      ' recomputes the solution.
      PersistentData.Clear()
      PersistentData.Append(New GH_Interval2D(int))
      ExpireSolution(True)
    End Sub
#End Region

#End Region

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Domain²"
      End Get
    End Property

#Region "IO"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html = New GH_HtmlFormatter(Me) With
          {
            .Title = "Domain² parameter",
          .Description = "表示一组二维区间。二维区间通常用于表示曲面片段。二维区间由两个一维区间组成.",
            .ContactURI = "https://forum.example/"
          }

      html.AddRemark("二维区间可以从一维区间实例化。一维区间被复制到U和V分量中.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("二维区间可以从全部曲面类型中实例化。在此情况下，曲面区间被复制", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

  End Class
End Namespace
