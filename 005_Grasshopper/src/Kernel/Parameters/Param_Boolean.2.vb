' Defines a persistent boolean parameter whose values can be entered one by one on the command
' line, set from a single-value context menu, or typed as multiline text. An optional invert flag
' flips every non-null value after data is collected and is shown as a state tag. RemoveEffects
' clears the flag, and it is saved only when set. The menu handlers record undo first, then change
' the flag or the persistent data, then expire the solution so the new values flow downstream.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports Rhino.Runtime

Namespace Grasshopper.Kernel.Parameters

	''' <summary>
	''' Represents a Read-Write parameter for a set of boolean values.
	''' </summary>
	Public Class Param_Boolean
		Inherits GH_PersistentParam(Of GH_Boolean)

		''' <summary>
		''' Initializes a new instance of the <see cref="Param_Boolean"/> class.
		''' </summary>
		Public Sub New()
			MyBase.New(New GH_InstanceDescription("布尔值", "Bool", "包含一组布尔值", "参数", "初始"))
		End Sub

		Protected Overrides Function InstantiateT() As GH_Boolean
			Return New GH_Boolean()
		End Function

		Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Boolean
			' Only an actual Boolean is wrapped directly; other types return Nothing here.
			If TypeOf data Is Boolean Then Return New GH_Boolean(CBool(data))
			Return Nothing
		End Function

#Region "Getters"

		Protected Overrides Function Prompt_Singular(ByRef value As GH_Boolean) As GH_GetterResult
			' A single boolean cannot be entered on the command line, so the singular prompt
			' always cancels.
			Return GH_GetterResult.cancel
		End Function

		Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Boolean)) As GH_GetterResult
			value = New List(Of GH_Boolean)()
			' counter counts prompts shown, not values stored. It is incremented before each
			' prompt, so it stays 1 only if the very first prompt ends the loop.
			Dim counter As Integer = 0
			While True
				' A new GetOption each round means every prompt starts with just the two options
				' added below.
				Dim go As New GetOption()
				' Accepting nothing lets the user press Enter to finish the list instead of
				' choosing an option.
				go.AcceptNothing(True)
				counter += 1
				If counter = 1 Then
					go.SetCommandPrompt("请指定第一个布尔值。")
				ElseIf counter = 2 Then
					go.SetCommandPrompt("请指定第二个布尔值，或直接按 Enter 确认。")
				ElseIf counter = 3 Then
					go.SetCommandPrompt("请指定第三个布尔值，或直接按 Enter 确认。")
				ElseIf counter = 4 Then
					go.SetCommandPrompt("请指定第四个布……算了，你应该已经明白了。")
				Else
					go.SetCommandPrompt($"请指定第 {counter} 个布尔值，或直接按 Enter 确认。")
				End If
				go.AddOption("True")
				go.AddOption("False")
				Dim rc As GetResult = go.Get()
				' Enter ends input and keeps the values gathered so far. Any other non-option
				' result, such as Escape, cancels the whole entry even when values were already
				' added.
				If rc = GetResult.[Nothing] Then
					Exit While
				ElseIf rc = GetResult.[Option] Then
					' The choice is matched on the option's English name, which is the text passed
					' to AddOption above.
					Select Case go.[Option]().EnglishName
						Case "True"
							value.Add(New GH_Boolean(True))
						Case "False"
							value.Add(New GH_Boolean(False))
					End Select
				Else
					Return GH_GetterResult.cancel
				End If
			End While
			' Example: choosing True, then False, then pressing Enter leaves counter at 3 and
			' returns success with two values. Pressing Enter at the first prompt leaves counter
			' at 1 and cancels with an empty list.
			If counter = 1 Then
				Return GH_GetterResult.cancel
			Else
				Return GH_GetterResult.success
			End If
		End Function

#End Region

#Region "Geometric properties"

		''' <summary>
		''' When True, collected values are negated in OnVolatileDataCollected.
		''' </summary>
		Private m_invert As Boolean = False
		Public Property Invert() As Boolean
			Get
				Return m_invert
			End Get
			Set(value As Boolean)
				m_invert = value
			End Set
		End Property

#End Region

#Region "User Interface"

		Public Overrides ReadOnly Property StateTags() As GH_StateTagList
			Get
				' The invert tag is appended to whatever tags the base class reports.
				Dim tags As GH_StateTagList = MyBase.StateTags
				If m_invert Then tags.Add(New GH_StateTag_Invert())
				Return tags
			End Get
		End Property

#End Region

#Region "Menu, Icon and Guid"

		''' <summary>
		''' Gets the exposure of this parameter.
		''' </summary>
		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.primary
			End Get
		End Property

		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
			End Get
		End Property

		Protected Friend Overrides Function HtmlHelp_Source() As String
			Dim html As New GH_HtmlFormatter(Me) With {
				.Title = "布尔值 参数",
				.Description = "代表一组布尔值（真/假）。布尔值参数 可以存储持久数据，您可以通过参数菜单设置持久记录（内化数据）。",
				.ContactURI = "https://discourse.teltera.com/"
			}

			html.AddRemark("通过该参数的布尔值可以通过勾选右键参数菜单中的““取反””选项进行实时取反。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
			html.AddRemark("布尔值参数 接受多种格式的数据。遇到数值数据（整数和浮点数）时，零值转换为 False，非零值转换为 True；其他数据类型则先转换为文本表示，再通过系统标准布尔解析器处理。<BR> " & Environment.NewLine & _
				"如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

			Return html.HtmlFormat()
		End Function

		Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
			MyBase.AppendAdditionalMenuItems(menu)
			' The invert item is offered only on parameters that are not outputs.
			If Kind <> GH_ParamKind.output Then
				Menu_MoveItem(Menu_AppendItem(menu, "取反", AddressOf Menu_InvertClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Invert), "简化", "嫁接", "拍平", "反转")
			End If
		End Sub

		Protected Sub Menu_InvertClick(sender As Object, e As EventArgs)
			' The undo record is taken before the toggle, so undoing restores the previous flag.
			RecordUndoEvent("Invert")
			Me.Invert = Not Me.Invert
			' For an output parameter the owning component is expired as well, before this
			' parameter's solution is expired.
			If Kind = GH_ParamKind.output Then ExpireOwner()
			Me.ExpireSolution(True)
		End Sub

		''' <summary>
		''' Appends a new menu item to the given menu.
		''' </summary>
		Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
			Dim item As New ToolStripMenuItem($"设置一个 {TypeName}")
			' With exactly one persistent value, the item matching it is shown checked; with none
			' or several, neither item is checked.
			If PersistentDataCount = 1 Then
				Menu_AppendItem(item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, Not PersistentData.DataItem(0).Value)
				Menu_AppendItem(item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, PersistentData.DataItem(0).Value)
			Else
				Menu_AppendItem(item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
				Menu_AppendItem(item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
			End If
			Return item
		End Function

		Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As Object, ByVal e As EventArgs)
			Dim clickedItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
			' Undo is recorded before the persistent data is replaced.
			Me.RecordPersistentDataEvent("设置一个 Boolean")
			' The branch is chosen by the clicked item's text, which must match the "False" and
			' "True" captions made in Menu_CustomSingleValueItem. Each case replaces all
			' persistent data with one value and raises a persistent-data change event.
			Select Case clickedItem.Text
				Case "False"
					PersistentData.Clear()
					PersistentData.Append(New GH_Boolean(False))
					Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
					Exit Select
				Case "True"
					PersistentData.Clear()
					PersistentData.Append(New GH_Boolean(True))
					Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
					Exit Select

				Case Else
					Exit Select
			End Select
			' The solution is expired for any clicked item, including one that matched neither
			' caption.
			ExpireSolution(True)
		End Sub

		''' <summary>
		''' Create the menu for multiple values.
		''' </summary>
		Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
			Return Menu_CreateMultilineTextEditItem()
		End Function

		Protected Overrides Sub OnVolatileDataCollected()
			' Null items stay Null; every other item is replaced by a new GH_Boolean holding the
			' negated value rather than being changed in place. Example: a branch {True, Null,
			' False} becomes {False, Null, True}.
			If m_invert Then
				For Each subList In m_data.Branches
					For i As Integer = 0 To subList.Count - 1
						Dim boo = subList(i)
						If boo IsNot Nothing Then subList(i) = New GH_Boolean(Not boo.Value)
					Next
				Next
			End If
		End Sub

		''' <summary>
		''' Removes any effects (including negation).
		''' </summary>
		Public Overrides Sub RemoveEffects()
			MyBase.RemoveEffects()
			' Clears the invert flag after the base effects are removed.
			m_invert = False
		End Sub

		''' <summary>
		''' Gets the ID of this object.
		''' </summary>
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
			End Get
		End Property
#End Region

#Region "IO"

		''' <summary>
		''' Writes the component to a data stream.
		''' Does not store volatile data.
		''' </summary>
		Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
			Dim gol As Boolean = MyBase.Write(writer)
			' The key is written only when inversion is on; an absent key reads back as False.
			If m_invert Then
				writer.SetBoolean("InvertBooleans", Me.m_invert)
			End If
			Return gol
		End Function

		''' <summary>
		''' Reads the data stream and applies it to the existing component.
		''' Does not change volatile data.
		''' </summary>
		Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
			Dim gol As Boolean = MyBase.Read(reader)
			' Reset first so that a stream with neither key leaves inversion off. Both keys are
			' tried, and when both are present InvertBooleans is read last and wins.
			Me.m_invert = False
			reader.TryGetBoolean("NegateStream", Me.m_invert)
			reader.TryGetBoolean("InvertBooleans", Me.m_invert)
			Return gol
		End Function

#End Region

	End Class

End Namespace
