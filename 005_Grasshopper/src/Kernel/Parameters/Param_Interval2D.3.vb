' Defines a persistent parameter for two-dimensional intervals, each a pair of U and V domains.
' Values can be typed on the command line as four numbers per interval, repeated to build a list.
' They can also be set through an interval picker in the context menu. The plural prompt reuses
' the singular one, and the picker's change event replaces the persistent data and expires the
' solution.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters

Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input

Namespace Grasshopper.Kernel.Parameters
	''' <summary>
	''' Represents a Grasshopper parameter for two-dimensional interval domains.
	''' </summary>
	Public Class Param_Interval2D
		Inherits GH_PersistentParam(Of GH_Interval2D)

		''' <summary>
		''' Initializes a new instance of the <see cref="Param_Interval2D"/> class.
		''' </summary>
		Public Sub New()
			MyBase.New(New GH_InstanceDescription("二维区间", "Domain²", "包含一组二维数值区间", "参数", "初始"))
		End Sub

		Protected Overrides Function InstantiateT() As GH_Interval2D
			Return New GH_Interval2D
		End Function

		Protected Overrides Function PreferredCast(data As Object) As GH_Interval2D
			' Only a UVInterval is wrapped directly; anything else yields Nothing here.
			If TypeOf data Is UVInterval Then Return New GH_Interval2D(CType(data, UVInterval))
			Return Nothing
		End Function

#Region "Getters"

		Private Function Prompt_Number(prompt As String, ByRef value As Double) As Boolean
			' value is passed ByRef as the default shown to the user and is overwritten with the
			' entered number. Any result other than Success counts as failure.
			Return RhinoGet.GetNumber(prompt, False, value) = Result.Success
		End Function

		Protected Overrides Function Prompt_Singular(ByRef value As GH_Interval2D) As GH_GetterResult
			Dim u0, u1, v0, v1 As Double

			' An existing value seeds the four defaults; without one, both directions default to 0
			' to 1.
			If value IsNot Nothing Then
				u0 = value.Value.U.Min
				u1 = value.Value.U.Max
				v0 = value.Value.V.Min
				v1 = value.Value.V.Max
			Else
				u0 = 0.0
				u1 = 1.0
				v0 = 0.0
				v1 = 1.0
			End If

			' Any aborted prompt cancels the whole interval. value is assigned only after all four
			' numbers are given, so a partial entry never reaches the caller.
			If Not Prompt_Number("U 方向区间的起始值", u0) Then Return GH_GetterResult.cancel
			If Not Prompt_Number("U 方向区间的结束值", u1) Then Return GH_GetterResult.cancel
			If Not Prompt_Number("V 方向区间的起始值", v0) Then Return GH_GetterResult.cancel
			If Not Prompt_Number("V 方向区间的结束值", v1) Then Return GH_GetterResult.cancel

			' The numbers are used in the order entered, so a start of 5 and an end of 2 give a
			' decreasing U interval rather than being swapped.
			value = New GH_Interval2D(New UVInterval(New Interval(u0, u1), New Interval(v0, v1)))
			Return GH_GetterResult.success
		End Function

		Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Interval2D)) As GH_GetterResult
			value = New List(Of GH_Interval2D)()
			Do
				' Each round starts from Nothing, so every new interval is seeded with the 0 to 1
				' defaults instead of the previous entry.
				Dim interval2 As GH_Interval2D = Nothing
				Select Case Prompt_Singular(interval2)
					' Cancelling the next interval is how the user finishes the list; intervals
					' already added are kept.
					Case GH_GetterResult.cancel
						Exit Do
					Case GH_GetterResult.success
						value.Add(interval2)
					Case GH_GetterResult.accept
						Exit Do
				End Select
			Loop
			' Example: entering two intervals and then cancelling the third returns success with
			' two items, while cancelling at once returns cancel.
			If value.Count = 0 Then Return GH_GetterResult.cancel
			Return GH_GetterResult.success
		End Function

#End Region

#Region "User Interface"

		Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
			Dim item As New ToolStripMenuItem("设置一个 Domain")
			Dim picker As New GH_Interval2DPicker()
			' The picker shows the unit square unless exactly one non-null persistent value exists
			' to display instead.
			Dim uvi As New UVInterval(New Interval(0.0, 1.0), New Interval(0.0, 1.0))

			If PersistentDataCount = 1 Then
				Dim g As GH_Interval2D = PersistentData.FirstItem(False)
				If g IsNot Nothing Then
					uvi = g.Value
				End If
			End If

			picker.Interval = uvi
			picker.BackColor = SystemColors.Window
			AddHandler picker.IntervalChanged, AddressOf IntervalPicker_IntervalChanged
			Menu_AppendCustomItem(item.DropDown, picker, Nothing, True, 200, True)

			Return item
		End Function

		Private Sub IntervalPicker_IntervalChanged(sender As GH_Interval2DPicker, int As UVInterval)
			' Every change from the picker replaces all persistent data with the picked interval
			' and triggers a new solution.
			PersistentData.Clear()
			PersistentData.Append(New GH_Interval2D(int))
			Me.ExpireSolution(True)
		End Sub

#End Region

#Region "Menu, Icon and Guid"

		''' <summary>
		''' Gets the exposure of this parameter.
		''' </summary>
		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				' Combines two flags, placing the parameter in the secondary group and in a
				' dropdown.
				Return GH_Exposure.secondary Or GH_Exposure.dropdown
			End Get
		End Property

		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Res_ObjectIcons.Param_2DInterval_24x24
			End Get
		End Property

		Public Overrides ReadOnly Property TypeName As String
			Get
				Return "Domain²"
			End Get
		End Property

		Protected Friend Overrides Function HtmlHelp_Source() As String
			Dim html As New GH_HtmlFormatter(Me) With {
				.Title = "二维区间 参数",
				.Description = "包含一组二维区间。" & vbLf & _
									"二维区间通常用于表示曲面片段。一个二维区间由两个一维区间组成。",
				.ContactURI = "https://discourse.teltera.com/"
			}

			html.AddRemark("二维区间可由一维区间实例化：该一维区间将被同时复制为 U 分量和 V 分量。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
			html.AddRemark("二维区间可由任意类型的曲面生成，此时会直接复制该曲面的域值。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
			html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

			Return html.HtmlFormat
		End Function

		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{90744326-EB53-4a0e-B7EF-4B45F5473D6E}")
			End Get
		End Property

#End Region

	End Class
End Namespace
