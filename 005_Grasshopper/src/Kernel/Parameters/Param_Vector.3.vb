' Defines an expression-capable parameter for 3D vectors that wraps RhinoCommon Vector3d values in
' GH_Vector. Command-line getters supply persistent values, and the two conversion methods move
' vectors to and from GH_Variant. An optional unitize flag, toggled from the context menu, scales
' every non-null collected vector to unit length after the base post-processing. The flag also
' adds a state tag, is cleared by RemoveEffects and is stored under the Unitize key.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters

	''' <summary>
	''' Represents a Read-Write parameter for a set of 3d vectors.
	''' </summary>
	Public Class Param_Vector
		Inherits GH_ExpressionParam(Of GH_Vector)

		''' <summary>
		''' Initializes a new instance of the <see cref="Param_Vector"/> class.
		''' </summary>
		Public Sub New()
			MyBase.New("向量", "Vec", "包含一组三维向量", "参数", "几何")
		End Sub

		Protected Overrides Function InstantiateT() As GH_Vector
			Return New GH_Vector()
		End Function

		Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Vector
			' Only a Vector3d is wrapped directly; other data returns Nothing here.
			If TypeOf data Is Vector3d Then Return New GH_Vector(CType(data, Vector3d))
			Return Nothing
		End Function

		Protected Overrides Function Prompt_Singular(ByRef value As GH_Vector) As GH_GetterResult
			' A Nothing result from the getter means the user aborted, and it is reported as
			' cancel.
			value = GH_VectorGetter.GetVector
			If value Is Nothing Then Return GH_GetterResult.cancel
			Return GH_GetterResult.success
		End Function

		Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Vector)) As GH_GetterResult
			value = GH_VectorGetter.GetVectors
			' Nothing and an empty list both count as cancel, so success carries at least one
			' vector.
			If value Is Nothing OrElse value.Count = 0 Then Return GH_GetterResult.cancel
			Return GH_GetterResult.success
		End Function

		Protected Overrides Function ConvertT2Var(T As GH_Vector) As GH_Variant
			' A null item becomes an empty variant rather than Nothing.
			If T Is Nothing Then Return New GH_Variant
			Return New GH_Variant(T.Value)
		End Function

		Protected Overrides Function ConvertVar2T([var] As GH_Variant) As GH_Vector
			If [var] Is Nothing Then Return Nothing
			' Only variants of the point type are accepted, and their _Vector member is wrapped;
			' any other variant type gives Nothing.
			If Not [var].Type = GH_VariantType.point Then Return Nothing
			Return New GH_Vector([var]._Vector)
		End Function

#Region "User Interface"

		''' <summary>
		''' Declared Friend, so other code in the assembly can read or set it without going through
		''' Unitize.
		''' </summary>
		Friend m_unitize As Boolean = False
		Public Property Unitize() As Boolean
			Get
				Return m_unitize
			End Get
			Set(value As Boolean)
				m_unitize = value
			End Set
		End Property

		Protected Overrides Sub OnVolatileDataCollected()
			' The base handling runs first, so unitizing applies to the data it leaves behind.
			MyBase.OnVolatileDataCollected()
			If m_unitize Then
				For Each subList In m_data.Branches
					For i As Integer = 0 To subList.Count - 1
						If subList(i) IsNot Nothing Then
							' Vector3d is a structure, so vec is a copy; Unitize changes that copy
							' and a new GH_Vector is stored in place of the old item. Example: (3,
							' 0, 4) becomes (0.6, 0, 0.8). Null items are skipped and keep their
							' position.
							Dim vec = subList(i).Value
							vec.Unitize()
							subList(i) = New GH_Vector(vec)
						End If
					Next
				Next
			End If
		End Sub

		Public Overrides ReadOnly Property StateTags() As GH_StateTagList
			Get
				Dim tags As GH_StateTagList = MyBase.StateTags
				If Unitize Then tags.Add(New GH_StateTag_Unitize())
				Return tags
			End Get
		End Property

		Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
			MyBase.AppendAdditionalMenuItems(menu)

			Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "归一化", AddressOf Menu_UnitizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, Unitize)
			item.ToolTipText = "归一化该参数中的所有向量"

			Menu_MoveItem(item, "简化", "嫁接", "拍平", "反转")
		End Sub

		Private Sub Menu_UnitizeClicked(sender As Object, e As EventArgs)
			' Undo is recorded before the flag flips. For an output parameter the owning component
			' is expired too, before this parameter's solution is expired.
			RecordUndoEvent("Unitize")
			Unitize = Not Unitize
			If Kind = GH_ParamKind.output Then ExpireOwner()
			Me.ExpireSolution(True)
		End Sub


		Public Overrides Sub RemoveEffects()
			MyBase.RemoveEffects()
			' Clears unitizing after the base effects are removed.
			m_unitize = False
		End Sub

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

		Public Overrides ReadOnly Property TypeName As String
			Get
				Return "Vector"
			End Get
		End Property

		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Res_ObjectIcons.Param_Vector_24x24
			End Get
		End Property

		Protected Friend Overrides Function HtmlHelp_Source() As String
			Dim html As New GH_HtmlFormatter(Me) With {
				.Title = "向量 参数",
				.Description = "表示一组三维向量。向量与点可互换，但为清晰起见，它们都设有独立参数类型。 <BR> <BR> " & Environment.NewLine & _
					"向量参数 可以存储持久数据，您可以通过参数菜单设置持久记录（内化数据）。",
				.ContactURI = "https://discourse.teltera.com/"
			}

			html.AddRemark("通过该参数的向量值可在参数菜单中设置自定义表达式进行后处理。请注意，表达式可能返回无效向量（例如返回数值数据）。 <BR> " & Environment.NewLine & _
				"若表达式结果不是有效向量，对应数据项将被设为 Null，但不会从数据集中移除，以避免后续列表长度不匹配。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
			html.AddRemark("由于向量表示相对坐标（而点表示绝对坐标），因此无法在视口中预览。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
			html.AddRemark("向量可由多种数据类型实例化：点、向量、颜色与平面皆可互换使用。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
			html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

			Return html.HtmlFormat
		End Function

		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{16EF3E75-E315-4899-B531-D3166B42DAC9}")
			End Get
		End Property

#End Region

#Region "I/O"

		Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
			' The key is written only when unitizing is on, and it is written ahead of the base
			' data.
			If Unitize Then writer.SetBoolean("Unitize", True)
			Return MyBase.Write(writer)
		End Function

		Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
			' Reset first so that a stream without the key leaves unitizing off. The flag is read
			' before the base data is read.
			Unitize = False
			reader.TryGetBoolean("Unitize", m_unitize)
			Return MyBase.Read(reader)
		End Function

#End Region

	End Class
End Namespace
