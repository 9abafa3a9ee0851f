Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports My.Resources

Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Param_Interval defines a persistent parameter type for bounded 
  ''' intervals.
  ''' </summary>
  Public Class Param_Interval
    Inherits GH_PersistentParam(Of GH_Interval)

    ''' <summary>
    ''' Create a new instance of the Interval parameter object.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("区间", "Domain", "包含一组数字区间", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Create a new instance of the appropriate goo class
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Interval
      Return New GH_Interval()
    End Function

    ''' <summary>
    ''' Cast input data to a GH_Interval wrapper
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Interval
      If TypeOf data Is Interval Then
        Return New GH_Interval(CType(data, Interval))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Launch a Get-Number prompt to the user in Rhino's command line.
    ''' </summary>
    Protected Function Prompt_Number(prompt As String, ByRef value As Double, Optional [default] As Double = [Double].NaN) As GH_GetterResult
      Dim gn = New Rhino.Input.Custom.GetNumber
      gn.SetCommandPrompt(prompt)
      ' A default is offered only when it is a valid number. Without one, Enter gives accept.
      gn.AcceptNothing(True)
      If RhinoMath.IsValidDouble([default]) Then
        gn.SetDefaultNumber([default])
      End If
      Dim rc = gn.Get()
      ' Enter on a prompt that offers a default answers that default as a number. Enter on one
      ' without a default returns accept, distinct from success, and puts NaN into value.
      If rc = Rhino.Input.GetResult.[Nothing] Then
        value = [default]
        Return GH_GetterResult.accept
      End If
      If rc = Rhino.Input.GetResult.Number Then
        value = gn.Number()
        Return GH_GetterResult.success
      End If
      ' Escape and any other result return cancel without touching value.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Launch the appropriate Singular Prompt in Grasshopper
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult
      Dim t0 As Double
      Dim t1 As Double

      If value IsNot Nothing Then
        t0 = value.Value.T0
        t1 = value.Value.T1
      Else
        ' NaN means no default is offered for the start, so the user must type a number.
        t0 = [Double].NaN
        t1 = [Double].NaN
      End If

      ' accept on the start prompt passes straight through to the caller, and value stays
      ' unchanged. Prompt_Plural uses accept to end its list.
      Select Case Prompt_Number("数字区间的起首", t0, t0)
        Case GH_GetterResult.accept
          Return GH_GetterResult.accept
        Case GH_GetterResult.success
          ' If the end is unknown, its default is one past the start. For example, a start of 3
          ' offers an end of 4.
          If [Double].IsNaN(t1) Then
            t1 = t0 + 1.0
          End If
          ' Only cancel aborts here. accept keeps the default end, and the interval is still
          ' built.
          Select Case Prompt_Number("数字区间的末尾", t1, t1)
            Case GH_GetterResult.cancel
              ' Fail silently if input failed.
              Return GH_GetterResult.cancel
          End Select

          ' The bounds are not sorted, so an end smaller than the start yields a decreasing
          ' interval.
          value = New GH_Interval(New Interval(t0, t1))
          Return GH_GetterResult.success
        Case Else
          ' Fail silently if input failed.
          Return GH_GetterResult.cancel
      End Select
    End Function

    ''' <summary>
    ''' Launch the appropriate Plural Prompt in Grasshopper
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
      ' Unlike the two-dimensional parameter, cancelling any prompt here discards every interval
      ' collected so far.
      Dim rc = GH_GetterResult.cancel
      Dim res = New List(Of GH_Interval)()

      While True
        ' Get single result
        Dim [single] As GH_Interval = Nothing
        Dim rc2 = Prompt_Singular([single])

        Select Case rc2
          Case GH_GetterResult.accept
            Exit While
          Case GH_GetterResult.cancel
            ' value is not modified on cancel.
            Return rc2
          Case GH_GetterResult.success
            ' Store single result
            res.Add([single])
            Exit Select
        End Select
      End While

      ' Pressing Enter before any interval was entered counts as cancel.
      If res.Count = 0 Then
        rc = GH_GetterResult.cancel
      Else
        ' The results are appended to the caller's list, not substituted for it, so value must
        ' already hold a list.
        value.AddRange(res)
        rc = GH_GetterResult.success
      End If

      Return rc
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the 
    ''' User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_Interval_24x24
      End Get
    End Property

#Region "IO"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html = New GH_HtmlFormatter(Me) With
      {.Title = "区间(Domain)参数",
      .Description = "表示一组一维区间。区间通常用于表示曲线片段和连续数字范围。<BR> <BR>区间由两个数字组成，表示区间的限制，这些数字之间的全部内容都是区间的一部分.",
      .ContactURI = "https://forum.example/"}

      html.AddRemark("区间可以从数字数据实例化。若输入是一个浮点数或整数，即使其为零或负数，也会创建一个零到此值的新区间。请注意，这可能下降(从大到小)的区间.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("区间可以从全部曲线类型实例化。在此情况下，曲线区间被复制.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("区间可以从二维区间实例化。在此情况下，二维域的U分量被复制.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

#Region "User Interface"
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim opt As String = ""
      Dim current As GH_Interval

      ' The text box is prefilled only when exactly one persistent value exists. Otherwise it
      ' starts empty.
      If PersistentDataCount = 1 Then
        current = PersistentData.FirstItem(False)
        If current IsNot Nothing Then
          opt = current.ToString()
        End If
      End If

      Dim menuItem As New ToolStripMenuItem(String.Format("设置{0}(&S)", TypeName))
      Menu_AppendTextItem(menuItem.DropDown, opt, AddressOf Menu_SingleIntervalValueKeyDown, AddressOf Menu_SingleIntervalValueTextChanged, True, 200, True)
      Return menuItem
    End Function

    Protected Sub Menu_SingleIntervalValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Empty text is shown as valid because pressing Enter with it simply clears the data.
      If text.Length = 0 Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      ' A throwaway proxy is used only to test whether the text parses. Nothing is stored while
      ' typing.
      Dim proxy = New GH_Interval(New Interval()).EmitProxy()
      If proxy.FromString(text) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = System.Drawing.Color.Red
      End If
    End Sub

    Protected Sub Menu_SingleIntervalValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.[Return]
          e.Handled = True
          ' The data is cleared before parsing. Empty or unparsable text therefore leaves the
          ' parameter with no persistent value.
          PersistentData.Clear()

          Dim txt As String = sender.Text
          If txt.Length > 0 Then
            Dim proxy = New GH_Interval(New Interval()).EmitProxy()
            If proxy.FromString(txt) Then
              ' The parsed value is copied out of the proxy's owner into a new wrapper.
              PersistentData.Append(New GH_Interval(DirectCast(proxy.ProxyOwner, GH_Interval).Value))
            End If
          End If

          OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' Plain Enter keeps the menu open for further edits. Shift alone or Ctrl alone closes
          ' it, but pressing both together does not, because each is compared for equality.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If

          ExpireSolution(True)
          Exit Select
        Case Keys.Escape
          ' Escape closes the menu without changing any data.
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

    ''' <summary>
    ''' Each component must have a unique Guid to identify it. 
    ''' It is vital this Guid doesn't change otherwise old ghx files 
    ''' that use the old ID will partially fail during loading.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("15b7afe5-d0d0-43e1-b894-34fcfe3be384")
      End Get
    End Property
  End Class
End Namespace
