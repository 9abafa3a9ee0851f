' Defines a persistent arc parameter that wraps RhinoCommon Arc values in GH_Arc, fills its
' persistent data from command-line getters, and takes part in viewport preview and baking. The
' collected data in m_data is the one source used for baking, for the preview bounding box and for
' wire drawing. Each of these therefore reflects whatever the last solution stored.
Imports System.Collections.Generic
Imports System.Linq
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Rhino
Imports Rhino.Runtime
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters

	''' <summary>
	''' Represents a Grasshopper parameter for arcs.
	''' </summary>
	Public Class Param_Arc
		Inherits GH_PersistentParam(Of GH_Arc)
		Implements IGH_PreviewObject, IGH_BakeAwareObject

		''' <summary>
		''' Initializes a new instance of the <see cref="Param_Arc"/> class.
		''' </summary>
		Public Sub New()
			MyBase.New(New GH_InstanceDescription("圆弧", "Arc", "包含一组圆弧", "参数", "几何"))
		End Sub

		Protected Overrides Function InstantiateT() As GH_Arc
			Return New GH_Arc()
		End Function

		''' <summary>
		''' Only a raw Rhino Arc structure is wrapped here; any other input yields Nothing from this
		''' method.
		''' </summary>
		Protected Overrides Function PreferredCast(data As Object) As GH_Arc
			If TypeOf data Is Arc Then Return New GH_Arc(CType(data, Arc))
			Return Nothing
		End Function

		''' <summary>
		''' Gets the ID of this object.
		''' </summary>
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{04D3EACE-DEAA-475e-9E69-8F804D687998}")
			End Get
		End Property

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.secondary
			End Get
		End Property

		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
			End Get
		End Property

		''' <summary>
		''' The getter returns Nothing when the user aborts, and that is reported as cancel.
		''' </summary>
		Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
			value = GH_ArcGetter.GetArc
			If value Is Nothing Then Return GH_GetterResult.cancel
			Return GH_GetterResult.success
		End Function

		Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Arc)) As GH_GetterResult
			values = GH_ArcGetter.GetArcs()
			' A Nothing list and an empty list both count as cancellation, so success always
			' carries at least one arc.
			If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
			Return GH_GetterResult.success
		End Function

		Protected Friend Overrides Function HtmlHelp_Source() As String
			' Builds the help page from a title, a description and two remarks, then renders it
			' with HtmlFormat.
			Dim html As New GH_HtmlFormatter(Me) With {
				.Title = "圆弧 参数",
				.Description = "表示圆形圆弧图元的集合。圆弧在内部以参数化（非 NURBS）曲线的形式存储，因此无法链接到 Rhino 模型中的类圆弧曲线对象，因为 Rhino 中的圆弧无法保证始终保持为圆弧；线性变换和变形操作都可能将其转换为椭圆弧或 NURBS 曲线。<BR> <BR> " & Environment.NewLine & "圆弧参数 能够存储持久数据。您可以通过参数右键菜单设置持久记录（内化数据）",
				.ContactURI = "https://discourse.teltera.com/"
			}

			html.AddRemark("圆弧可以从其他参数化圆、圆弧以及类圆弧曲线中实例化自身。尽管圆弧参数不接受Rhino对象引用，但当提供类圆弧NURBS曲线作为输入时，它们能够识别这些曲线。这意味着，有时你可以将圆弧和圆通过那些接收并输出曲线几何的组件，而在另一端仍然得到有效的圆弧。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
			html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

			Return html.HtmlFormat()
		End Function

#Region "Preview"
		''' <summary>
		''' Backs the Hidden property and starts False, meaning a new arc parameter is not hidden.
		''' </summary>
		Private m_hidden As Boolean = False

		Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
			Get
				' Baking is offered only while the parameter holds collected data; an empty tree
				' disables it.
				Return Not m_data.IsEmpty
			End Get
		End Property

		Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
			' Delegates to the full overload with Nothing attributes, leaving the attribute choice
			' to the bake utility.
			BakeGeometry(doc, Nothing, obj_ids)
		End Sub

		Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
			' The utility is bound to the owning Grasshopper document. The ids it creates are
			' appended to the caller's list, so entries already in obj_ids are kept.
			Dim bake As New GH_BakeUtility(OnPingDocument())
			bake.BakeObjects(m_data, att, doc)
			obj_ids.AddRange(bake.BakedIds)
		End Sub

		Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
			Get
				Return m_hidden
			End Get
			Set(value As Boolean)
				m_hidden = value
			End Set
		End Property

		Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
			Get
				Return True
			End Get
		End Property

		Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
			Get
				' Starts from BoundingBox.Empty; if there is no data or no valid arc, the empty
				' box is returned unchanged. NonNulls skips null items and IsValid skips broken
				' arcs, so neither can widen the box.
				Dim bbox As BoundingBox = BoundingBox.Empty
				If m_data.IsEmpty Then Return bbox
				For Each arcItem As GH_Arc In m_data.NonNulls
					If arcItem.IsValid Then bbox.Union(arcItem.Boundingbox)
				Next
				Return bbox
			End Get
		End Property

		''' <summary>
		''' Arcs are curves with no mesh to shade, so this pass draws nothing; they are drawn only
		''' in DrawViewportWires.
		''' </summary>
		Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
		End Sub

		Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
			Preview_DrawWires(args)
		End Sub

#End Region

	End Class
End Namespace
