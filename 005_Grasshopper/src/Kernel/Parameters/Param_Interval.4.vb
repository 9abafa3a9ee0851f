' Defines the parameter that holds one-dimensional numeric intervals as GH_Interval values. It
' wraps raw Interval structs on input. A user can enter intervals at the command line, one at a
' time or as a list. Prompt_Plural calls Prompt_Singular repeatedly, and that in turn calls
' Prompt_Number twice, once for the start and once for the end. The context menu offers a text box
' that parses a single interval through a GH_Interval proxy. On commit, the text replaces the
' persistent data, fires a change event and expires the solution.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Provides a base class for interval parameters.
    ''' Derived classes store the data in Grasshopper.Kernel.Types.GH_Interval.
    ''' </summary>
    Public Class Param_Interval
        Inherits GH_PersistentParam(Of GH_Interval)

        ''' <summary>
        ''' Initializes a new instance of the Param_Interval class.
        ''' </summary>
        Public Sub New()
            ' Passes the base class its display name, nickname, description, category and
            ' subcategory.
            MyBase.New(New GH_InstanceDescription("一维区间", "Domain", "包含一组数值区间", "参数", "初始"))
        End Sub

        ''' <summary>
        ''' This region overrides the typical component interface.
        ''' </summary>

        Protected Overrides Function InstantiateT() As GH_Interval
            ' Blank GH_Interval handed to the base class whenever it needs a fresh instance of the
            ' stored type.
            Return New GH_Interval()
        End Function

        ''' <summary>
        ''' Only a raw Rhino Interval struct is wrapped here. Every other input type gets Nothing
        ''' from this method.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Interval
            If TypeOf data Is Interval Then
                Return New GH_Interval(CType(data, Interval))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns accept when Enter is pressed, with value set to the default (NaN when none is
        ''' offered). Returns success when a number is typed. Any other result from the getter counts
        ''' as cancel. A NaN default means no default is offered.
        ''' </summary>
        Protected Function Prompt_Number(prompt As String, ByRef value As Double, Optional [default] As Double = Double.NaN) As GH_GetterResult
            ' Gets its result from a Rhino GetNumber prompt and maps the outcome onto the three
            ' GH_GetterResult values.
            Dim gn As New GetNumber()
            gn.SetCommandPrompt(prompt)
            ' Allowing an empty input makes Enter come back as GetResult.Nothing, which is the
            ' path that yields accept below.
            gn.AcceptNothing(True)

            ' IsValidDouble rejects NaN, so a default is only offered when a real one exists.
            If RhinoMath.IsValidDouble([default]) Then
                gn.SetDefaultNumber([default])
            End If

            Dim rc As GetResult = gn.[Get]()
            If rc = GetResult.Cancel Then
                Return GH_GetterResult.cancel
            ElseIf rc = GetResult.[Nothing] Then
                ' When no default was offered, this writes NaN into value, so a caller that uses
                ' value after accept must expect NaN.
                value = [default]
                Return GH_GetterResult.accept
            ElseIf rc <> GetResult.Number Then
                Return GH_GetterResult.cancel
            End If

            value = gn.Number()
            Return GH_GetterResult.success
        End Function

        ''' <summary>
        ''' Seeds the start and end with the existing interval so that the user sees them as
        ''' defaults and Enter keeps them.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval) As GH_GetterResult
            Dim T0 As Double
            Dim t1 As Double

            If value IsNot Nothing Then
                T0 = value.Value.T0
                t1 = value.Value.T1
            Else
                ' NaN makes Prompt_Number offer no default for either endpoint.
                T0 = Double.NaN
                t1 = Double.NaN
            End If

            ' Enter at the start prompt returns accept and leaves value untouched. Prompt_Plural
            ' relies on this to detect the end of its list.
            Select Case Prompt_Number("区间的开始值", T0, T0)
                Case GH_GetterResult.accept
                    Return GH_GetterResult.accept

                Case GH_GetterResult.success
                    ' With no existing end, the end default is one past the typed start: a start
                    ' of 3 offers 4.
                    If Double.IsNaN(t1) Then
                        t1 = T0 + 1
                    End If

                    Select Case Prompt_Number("区间的结束值", t1, t1)
                        ' At the end prompt, Enter counts like a typed number and takes the
                        ' offered default t1.
                        Case GH_GetterResult.success, GH_GetterResult.accept
                            ' The interval is built exactly as entered, so an end below the start
                            ' gives a decreasing interval. For example, 5 then 2 gives 5 to 2.
                            value = New GH_Interval(New Interval(T0, t1))
                            Return GH_GetterResult.success

                        Case Else
                            Return GH_GetterResult.cancel
                    End Select

                Case Else
                    Return GH_GetterResult.cancel
            End Select
        End Function

        ''' <summary>
        ''' Intervals are collected until a start prompt comes back as accept. A cancel at any point
        ''' discards everything collected so far. The collected intervals replace the list passed in.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval)) As GH_GetterResult
            ' Starts a fresh list, so the list passed in is replaced on success and left as is on
            ' cancel.
            Dim values As New List(Of GH_Interval)
            While True
                ' Each item starts as Nothing, so no default is offered at the start prompt. Enter
                ' there therefore always means "finished".
                Dim item As GH_Interval = Nothing
                Select Case Prompt_Singular(item)
                    Case GH_GetterResult.cancel
                        Return GH_GetterResult.cancel

                    Case GH_GetterResult.accept
                        ' Finishing before any interval was entered is reported as cancel, so an
                        ' empty list is never returned.
                        If values.Count = 0 Then
                            Return GH_GetterResult.cancel
                        End If
                        value = values
                        Return GH_GetterResult.success
                    Case GH_GetterResult.success
                    ' A success falls through to the Add below. Any unexpected result skips the
                    ' add and prompts again.
                    Case Else
                        Continue While
                End Select
                values.Add(item)
            End While
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Shown in the secondary group of the toolbar panel and collapsed into a dropdown.
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Interval_24x24
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' Builds the help page: a title, a description and a contact address, followed by
            ' remarks on conversions.
            Dim html As New GH_HtmlFormatter(Me) With {.Title = "一维区间 参数", .Description = "表示一组一维区间。区间通常用于描述曲线片段或连续数值范围。" & vbLf & _
                                                    "一个区间由两个数字组成，分别表示区间的下限和上限；介于这两个数字之间的所有值均属于该区间。", .ContactURI = "https://discourse.teltera.com/"
            }

            html.AddRemark("一维区间可根据数值数据自动创建。若输入值 v 为浮点数或整数，将生成一个从 0 到 v 的新区间；即使 v 为 0 或负数亦如此。请注意，这可能导致区间方向为降序（反向）。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("一维区间可由任意类型的曲线生成，此时会直接复制该曲线的域值。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("一维区间可由二维区间实例化，此时将复制二维区间的 U 分量。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

#Region "UI methods"

        ''' <summary>
        ''' Pre-fills the text box with the current value only when exactly one persistent item
        ''' exists. Otherwise the box starts empty.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim value As String = ""
            If PersistentDataCount = 1 Then
                Dim iv As GH_Interval = PersistentData.FirstItem(False)
                If iv IsNot Nothing Then value = iv.ToString()
            End If
            Dim item As New ToolStripMenuItem

            item.Text = String.Format("设置一个 {0}", TypeName)
            GH_DocumentObject.Menu_AppendTextItem(item.DropDown, value, AddressOf Menu_SingleIntervalValueKeyDown, AddressOf Menu_SingleIntervalValueTextChanged, True, 200, True)

            Return item
        End Function

        ''' <summary>
        ''' Live feedback while typing. Text that the interval proxy can parse keeps the normal
        ''' colour, and anything else turns red. An empty box counts as neutral.
        ''' </summary>
        Protected Sub Menu_SingleIntervalValueTextChanged(sender As GH_MenuTextBox, text As String)
            If text.Length = 0 Then
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
                Return
            End If
            ' A throwaway GH_Interval is used only to get a proxy whose FromString tests the text.
            Dim proxy As IGH_GooProxy = New GH_Interval(New Interval()).EmitProxy()
            If proxy.[FromString](text) Then
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
            Else
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
            End If
        End Sub

        Protected Sub Menu_SingleIntervalValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.[Return]
                    e.Handled = True
                    ' Persistent data is cleared before parsing. Empty or unparseable text
                    ' therefore leaves the parameter with no persistent data at all.
                    PersistentData.Clear()
                    Dim text As String = sender.Text
                    If text.Length > 0 Then
                        Dim proxy As IGH_GooProxy = New GH_Interval(New Interval()).EmitProxy()
                        If proxy.[FromString](text) Then
                            ' Copies the parsed interval out of the proxy's owner into a new
                            ' GH_Interval rather than storing the owner itself.
                            PersistentData.Append(New GH_Interval(CType(proxy.ProxyOwner, GH_Interval).Value))
                        End If
                    End If
                    ' The change is announced before the solution is expired. Holding Shift or
                    ' Control while pressing Enter also closes the whole menu.
                    OnObjectChanged(GH_ObjectEventType.PersistentData)
                    If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
                        sender.CloseEntireMenuStructure()
                    End If
                    ExpireSolution(True)
                    Exit Select
                ' Escape closes the menu and leaves the persistent data unchanged.
                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
                    Exit Select
            End Select
        End Sub

        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            ' Multiple values are edited through the shared multiline text editor of the base
            ' class.
            Return Menu_CreateMultilineTextEditItem()
        End Function

#End Region

        ''' <summary>
        ''' Gets the GUID of this object.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Fixed identity of this parameter type. It must not change, or existing
                ' definitions that refer to it by GUID will no longer resolve.
                Return New Guid("{15B7AFE5-D0D0-43e1-B894-34FCFE3BE384}")
            End Get
        End Property
    End Class
End Namespace
