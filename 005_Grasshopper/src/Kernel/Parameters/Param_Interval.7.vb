' Holds one-dimensional number ranges as GH_Interval items, entered either through Rhino
' command-line prompts or through a menu text box. Prompt_Singular asks for the start and then the
' end through Prompt_Number, using the current bounds as defaults. Prompt_Plural calls
' Prompt_Singular repeatedly until it stops returning success. The menu text box checks each
' keystroke and parses on Enter with the same GH_Interval proxy FromString call. Several values at
' once go through the shared multiline editor.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports GH_IO
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq

Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Interval
    Inherits GH_PersistentParam(Of GH_Interval)

    '''<summary>
    ''' Initializes a new instance of the Param_Interval class.
    '''</summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("区间", "Domain", "包含一组数字区间", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Interval_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Function InstantiateT() As GH_Interval
      Return New GH_Interval()
    End Function

    ''' <summary>
    ''' Only a Rhino Interval struct is wrapped directly; everything else returns Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Interval
      If TypeOf data Is Interval Then
        Return New GH_Interval(DirectCast(data, Interval))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Wraps Rhino's GetNumber. A default is offered only when it is a valid double; in that case
    ''' an empty Enter returns accept and sets value to the default. Without a default an empty
    ''' Enter does not return Nothing, so it ends up as cancel, as do Escape and every other result.
    ''' </summary>
    Protected Function Prompt_Number(ByVal prompt As String, ByRef value As Double, Optional ByVal [default] As Double = Double.NaN) As GH_GetterResult
      Dim gn As New GetNumber()
      gn.SetCommandPrompt(prompt)

      If (RhinoMath.IsValidDouble([default])) Then
        gn.AcceptNothing(True)
        gn.SetDefaultNumber([default])
      End If

      Select Case gn.Get()

        Case GetResult.Number
          value = gn.Number()
          Return GH_GetterResult.success

        Case GetResult.Nothing
          value = [default]
          Return GH_GetterResult.accept

        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    ''' <summary>
    ''' With no existing value, both bounds start as NaN, so the start prompt offers no default.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult

      Dim t0 As Double
      Dim t1 As Double

      If (value IsNot Nothing) Then
        t0 = value.Value.T0
        t1 = value.Value.T1
      Else
        t0 = Double.NaN
        t1 = Double.NaN
      End If

      ' The empty success case simply continues to the end prompt. Accepting the default start
      ' returns accept before any new interval is built, so an existing [2,5] stays [2,5].
      Select Case Prompt_Number("数字区间的起首", t0, t0)

        Case GH_GetterResult.success
        Case GH_GetterResult.accept
          Return GH_GetterResult.accept

        Case Else
          Return GH_GetterResult.cancel
      End Select

      ' With no prior end, the suggested end is one past the start: a start of 3 proposes 4.
      If (Double.IsNaN(t1)) Then
        t1 = t0 + 1.0
      End If

      ' Here accept, unlike at the start prompt, keeps the default end and goes on to build the
      ' interval.
      Select Case Prompt_Number("数字区间的末尾", t1, t1)

        Case GH_GetterResult.success
        Case GH_GetterResult.accept

        Case Else
          Return GH_GetterResult.cancel
      End Select

      ' The bounds are not sorted, so a start of 5 and an end of 1 gives a decreasing interval.
      value = New GH_Interval(New Rhino.Geometry.Interval(t0, t1))
      Return GH_GetterResult.success

    End Function

    ''' <summary>
    ''' Appends to the caller's list, so value must not be Nothing. Nothing is appended when no
    ''' interval was collected.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult

      Dim list As New List(Of GH_Interval)

      ' Accept or cancel ends the loop with the collected intervals, since an empty Enter at a
      ' start prompt without a default comes back as cancel.
      Do
        Dim item As GH_Interval = Nothing
        Select Case Prompt_Singular(item)

          Case GH_GetterResult.success
            list.Add(item)

          Case GH_GetterResult.accept
            Exit Do
          Case GH_GetterResult.cancel
            Exit Do

        End Select
      Loop

      If list.Count = 0 Then Return GH_GetterResult.cancel
      value.AddRange(list)
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' 帮助页面内容
    ''' </summary>
    ''' <returns></returns>
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      html.Title = "区间（Domain）参数"
      html.Description = "表示一组一维区间。区间通常用于表示曲线片段和连续数字范围。<BR> <BR>区间由两个数字组成，表示区间的限制，这些数字之间的全部内容都是区间的一部分。"
      html.ContactURI = "developer@vendor.example"
      html.AddRemark("区间可以从数字数据实例化。若输入是一个浮点数或整数，即使其为零或负数，也会创建一个零到此值的新区间。请注意，这可能下降（从大到小）的区间。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("区间可以从全部曲线类型实例化。在此情况下，曲线区间被复制。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("区间可以从二维区间实例化。在此情况下，二维域的U分量被复制。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()

    End Function

    ''' <summary>
    ''' Pre-fills the box with the single persistent interval's text; it starts empty otherwise.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim text As String = ""
      If Me.PersistentDataCount = 1 Then
        Dim iv As GH_Interval = Me.PersistentData.FirstItem(False)
        If iv IsNot Nothing Then text = iv.ToString
      End If
      Dim item As New ToolStripMenuItem(String.Format("设置{0}(&S)", TypeName))
      Dim box As ToolStripTextBox = Menu_AppendTextItem(item.DropDown, text, AddressOf Menu_SingleIntervalValueKeyDown, AddressOf Menu_SingleIntervalValueTextChanged, True, 200, True)
      Return item
    End Function

    ''' <summary>
    ''' Parses into a throwaway proxy only to colour the box; the parameter's data is untouched.
    ''' </summary>
    Protected Sub Menu_SingleIntervalValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim proxy As IGH_GooProxy = (New GH_Interval(New Interval())).EmitProxy
        If proxy.FromString(text) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub

    ''' <summary>
    ''' Persistent data is cleared first, so empty or unparseable text leaves the parameter empty.
    ''' The parsed value is copied out of the proxy's owner into a new item, and the solution
    ''' expires afterwards. Shift or Control closes the whole menu; Escape closes it without
    ''' changing the data.
    ''' </summary>
    Protected Sub Menu_SingleIntervalValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True
          Me.PersistentData.Clear()
          Dim str As String = sender.Text
          If str.Length > 0 Then
            Dim proxy As IGH_GooProxy = (New GH_Interval(New Interval())).EmitProxy
            If proxy.FromString(str) Then
              Me.PersistentData.Append(New GH_Interval(DirectCast(proxy.ProxyOwner, GH_Interval).Value))
            End If
          End If
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          If (System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Shift) OrElse _
             (System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Fixed identifier returned by every instance of this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{15B7AFE5-D0D0-43e1-B894-34FCFE3BE384}")
      End Get
    End Property

  End Class

End Namespace
