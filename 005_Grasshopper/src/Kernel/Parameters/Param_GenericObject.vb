' Defines a parameter that accepts any kind of data, holding each item as IGH_Goo. Incoming values
' from all sources are gathered into one tree, then a cleanup pass unwraps or converts
' GH_ObjectWrapper items, and a repair pass loads referenced geometry from the active Rhino
' document. Values typed by the user enter through two context-menu editors: a single-line box and
' a multi-line tree editor. Both parse text into goo, replace the persistent data, and expire the
' solution. Optional angle handling adds a Degrees toggle that is saved only for angle parameters.
' The parameter also draws a viewport preview and can bake its collected data.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Not4
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Drawing.Drawing2D
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
Public Class Param_GenericObject
	Inherits GH_PersistentParam(Of IGH_Goo)
	Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

#Region "Constructors"

	Public Sub New()
		MyBase.New(New GH_InstanceDescription("Data", "Data", "Contains a collection of generic data", "Params", "Primitive"))
		m_hidden = False
	End Sub

#End Region

#Region "Basics"

	Protected Overrides Function InstantiateT() As IGH_Goo
		Return New GH_ObjectWrapper()
	End Function

	''' <summary>
	''' The value is first passed through the RhinoCommon safety conversion, so ToGoo sees the
	''' converted object; a null return tells the caller the cast failed.
	''' </summary>
	Protected Overrides Function PreferredCast(ByVal data As Object) As IGH_Goo
		data = GH_Convert.ToSafeRhinoCommonObject(data)

		Dim goo0 As IGH_Goo = GH_Convert.ToGoo(data)
		If (goo0 IsNot Nothing) Then
			Return goo0
		End If

		Return Nothing
	End Function

#End Region

#Region "Collect Data"

	''' <summary>
	''' Merges the volatile data of every source that reaches the Collected or Computed phase, in
	''' source order, keeping each path; sources in any other phase contribute nothing.
	''' </summary>
	Protected Overrides Sub CollectVolatileData_FromSources()

		Me.VolatileData.Clear()

		If (Me.SourceCount <> 0) Then
			For Each source As IGH_Param In Me.Sources
				source.CollectData()
				If (source.Phase = GH_SolutionPhase.Collected OrElse source.Phase = GH_SolutionPhase.Computed) Then

					'GH_Structure - IGH_Goo
					If (source.GetType().IsAssignableFrom(GetType(Param_GenericObject))) Then
						m_data.MergeStructure(CType(source.VolatileData, GH_Structure(Of IGH_Goo)))
						Continue For
					End If

					For pathIndex = 0 To source.VolatileData.PathCount - 1
						Dim path = source.VolatileData.Paths(pathIndex)

						Dim list = source.VolatileData.Branch(pathIndex)
						' An empty branch still creates its path, so the branch layout of the
						' source survives even when it holds no items.
						If (list.Count = 0) Then
							m_data.EnsurePath(path)
						Else
							Dim gooList As New List(Of IGH_Goo)(list.Count)
							For Each item In list
								gooList.Add(CType(item, IGH_Goo))
							Next
							m_data.AppendRange(gooList, path)
						End If
					Next
				End If
			Next
			' Runs only once all sources have been appended.
			m_data.TrimExcess()
		End If
	End Sub

	''' <summary>
	''' Cleanup must run before repair: a wrapper around referenced geometry only becomes an
	''' IGH_GeometricGoo after it is unwrapped, and the repair pass would skip it otherwise.
	''' </summary>
	Protected Overrides Sub OnVolatileDataCollected()
		Param_GenericObject.GenericDataCleanup(m_data)
		Param_GenericObject.RepairReferencedData(m_data)
	End Sub

	''' <summary>
	''' Replaces each GH_ObjectWrapper in place. A wrapper with no value becomes a null item. A
	''' wrapper holding goo becomes that goo. Any other value goes through ToGoo, and if that
	''' returns null the wrapper is left as it is. Null items and items that are not wrappers are
	''' never touched.
	''' </summary>
	Public Shared Sub GenericDataCleanup(ByVal data As GH_Structure(Of IGH_Goo))

		'Test incoming data, and convert where needed
		If (data Is Nothing) Then Return

		'Perform normal data type test
		For p = 0 To data.PathCount - 1
			For i = 0 To data.Branches(p).Count - 1
				Dim item = data.Branches(p)(i)
				If (item Is Nothing) Then Continue For

				If (TypeOf (item) Is GH_ObjectWrapper) Then
					Dim wrapper = CType(item, GH_ObjectWrapper)
					If (wrapper.Value Is Nothing) Then
						data.Branches(p)(i) = Nothing
					ElseIf (TypeOf (wrapper.Value) Is IGH_Goo) Then
						data.Branches(p)(i) = CType(wrapper.Value, IGH_Goo)
					Else
						Dim goo As IGH_Goo = GH_Convert.ToGoo(wrapper.Value)
						If (goo IsNot Nothing) Then
							data.Branches(p)(i) = goo
						End If
					End If
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Does nothing when there is no active Rhino document; otherwise it loads each referenced
	''' geometry item that is not yet loaded, so later previews and bakes have real geometry.
	''' </summary>
	Private Shared Sub RepairReferencedData(ByVal data As GH_Structure(Of IGH_Goo))
		If (data Is Nothing) Then Return
		Dim doc = Rhino.RhinoDoc.ActiveDoc
		If (doc Is Nothing) Then Return

		For p = 0 To data.PathCount - 1
			For i = 0 To data.Branches(p).Count - 1
				Dim item = data.Branches(p)(i)
				If (item Is Nothing) Then Continue For

				Dim geom = TryCast(item, IGH_GeometricGoo)
				If (geom IsNot Nothing AndAlso geom.IsReferencedGeometry AndAlso Not geom.IsGeometryLoaded) Then
					geom.LoadGeometry(doc)
				End If
			Next
		Next
	End Sub

	Public Overrides ReadOnly Property TypeName() As String
		Get
			Return "Generic Data"
		End Get
	End Property

#End Region

#Region "UI Methods"

	Public Overrides ReadOnly Property Exposure() As GH_Exposure
		Get
			' The two exposure flags are combined with a bitwise Or, so both apply at once.
			Return GH_Exposure.dropdown Or GH_Exposure.tertiary
		End Get
	End Property

	Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
		Get
			Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
		End Get
	End Property

#End Region

#Region "HtmlHelp"

	Protected Friend Overrides Function HtmlHelp_Source() As String

		Dim html As New GH_HtmlFormatter(Me) With {
			   .Title = "Object parameter",
			   .Description = "Represents a collection of... well, anything really. This parameter type will happily eat whatever you decide to feed it. As a result, the preview of this parameter may be incomplete as it might fail to recognize some data types that could -under ideal circumstances- have been displayed in the viewport.",
			   .ContactURI = "https://discourse.teltera.com/"
		   }

		html.AddRemark("This is the only parameter type that does not duplicate its input data. If the data is a primitive type such as Double, Integer, String or any other Structure or MarshalByRef type, a copy will be made automatically, but all class instances will simply be referenced. Only after the data has been converted back into specific types can copies once more be made. <BR>" + Environment.NewLine + "This is only really a problem with components that operate on the actual data of Object parameters. The standard library that ships with this plugin has no such components.", GH_HtmlFormatterPalette.Red, GH_HtmlFormatterPalette.White)

		Return html.HtmlFormat()
	End Function

#End Region

#Region "Degree Menu"

	Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
		MyBase.AppendAdditionalMenuItems(menu)

		If Me.AngleParameter = True Then
			' The Degrees item appears only for angle parameters, shows a check mark matching
			' UseDegrees, and is moved next to the Simplify, Graft, Flatten and Reverse items.
			Menu_MoveItem(Menu_AppendItem(menu, "Degrees", New EventHandler(AddressOf Menu_DegreesClicked), My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees), "Simplify", "Graft", "Flatten", "Reverse")
		End If
	End Sub

	''' <summary>
	''' The undo event is recorded before the flag flips so undo restores the earlier unit. The
	''' description edit only swaps the exact lowercase words "degrees" and "radians".
	''' ExpireSolution(True) then recomputes downstream objects with the new unit.
	''' </summary>
	Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)
		If (Me.UseDegrees) Then
			Me.RecordUndoEvent("Use Radians")
			Description = Description.Replace("degrees", "radians")
		Else
			Me.RecordUndoEvent("Use Degrees")
			Description = Description.Replace("radians", "degrees")
		End If

		Me.UseDegrees = Not Me.UseDegrees

		ExpireSolution(True)
	End Sub

	Public Property AngleParameter As Boolean = False

	Public Property UseDegrees() As Boolean = False

	Public Overrides ReadOnly Property StateTags As GH_StateTagList
		Get
			Dim tags = MyBase.StateTags
			' The degrees state tag is shown only when both flags are set; a UseDegrees value left
			' over on a non-angle parameter shows no tag.
			If (Me.AngleParameter AndAlso Me.UseDegrees) Then
				Dim tag As New GH_StateTag_Degrees
				tags.Add(tag)
			End If

			Return tags
		End Get
	End Property

#End Region

#Region "Custom value prompt"

	''' <summary>
	''' Both prompts cancel at once, so values can only be set through the custom menu items below.
	''' </summary>
	Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_Goo)) As GH_GetterResult
		Return GH_GetterResult.cancel
	End Function

	Protected Overrides Function Prompt_Singular(ByRef value As IGH_Goo) As GH_GetterResult
		Return GH_GetterResult.cancel
	End Function

	Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
		Dim selected As IGH_Goo = Nothing
		Dim value As String = String.Empty

		' The text box is prefilled only when there is exactly one persistent item; with zero or
		' several items it starts empty.
		If (Me.PersistentDataCount = 1) Then
			selected = PersistentData.FirstItem(False)
			If (selected IsNot Nothing) Then
				value = selected.ToString()
			End If
		End If

		Dim TextItem = New ToolStripMenuItem("Set Data Item")
		Menu_AppendTextItem(TextItem.DropDown, value, AddressOf Menu_SingleGenericValueKeyDown,
			AddressOf Menu_SingleGenericValueTextChanged,
			True, 200, True)
		Return TextItem
	End Function

	''' <summary>
	''' Gives live feedback only: red text when the expression cannot be parsed or parses to type 0,
	''' normal text when it parses or the box is empty. Nothing is stored here.
	''' </summary>
	Protected Sub Menu_SingleGenericValueTextChanged(sender As GH_MenuTextBox, iText As String)

		If (iText.Length = 0) Then
			DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
			Return
		End If

		Dim exp = GH_Convert.ParseExpression(iText, False)
		If (exp Is Nothing OrElse exp.Type = 0) Then
			DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
		Else
			DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
		End If
	End Sub

	Protected Sub Menu_SingleGenericValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
		Select Case (e.KeyCode)
			Case Keys.Enter
				e.Handled = True

				' Persistent data is cleared before parsing, so empty or unparsable text leaves
				' the parameter with no persistent values.
				PersistentData.Clear()

				Dim text = sender.Text
				If (text.Length > 0) Then
					Dim value = GH_Convert.ParseExpression(text, False)
					If (value IsNot Nothing AndAlso value.Type <> 0) Then

						Dim result = value.ToGoo()
						Me.PersistentData.Append(result)
					End If
				End If

				OnObjectChanged(GH_ObjectEventType.PersistentData)
				' Holding Shift or Ctrl while pressing Enter closes the whole menu; a plain Enter
				' keeps it open for more edits.
				If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
					sender.CloseEntireMenuStructure()
				End If

				ExpireSolution(True)
				Exit Select

			Case Keys.Escape
				sender.CloseEntireMenuStructure()
				Return
		End Select
	End Sub

	''' <summary>
	''' Shows the persistent tree as text in a multi-line editor. Strings are wrapped in double
	''' quotes, for example abc appears as "abc". Other items use their proxy's formatted text when
	''' the proxy can parse. Null items, and items with no parsable proxy, appear empty, and on
	''' Enter they come back as null items.
	''' </summary>
	Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
		Dim text_box As New GH_MultilineGooEditor()
		Dim str_data As New GH_Structure(Of GH_String)()

		For p = 0 To Me.PersistentData.PathCount - 1
			Dim current_path = PersistentData.Paths(p)
			Dim current_branch = PersistentData.Branches(p)
			' The path is created before the branch is checked, so empty or missing branches keep
			' their place in the tree.
			str_data.EnsurePath(current_path)

			If (current_branch Is Nothing) Then Continue For

			For i = 0 To current_branch.Count - 1
				Dim item = current_branch(i)

				If (item Is Nothing) Then
					str_data.Append(Nothing, current_path)
				ElseIf (TypeOf (item) Is GH_String) Then
					str_data.Append(New GH_String(String.Format("""{0}""", DirectCast(item, GH_String).Value)), current_path)
				Else
					Dim proxy = item.EmitProxy()
					If (proxy Is Nothing OrElse Not proxy.IsParsable) Then
						'We can't expose this data as an expression, should it be string value
						str_data.Append(Nothing, current_path)
					Else
						Dim formatted = proxy.FormatInstance()
						str_data.Append(New GH_String(formatted), current_path)
					End If
				End If
			Next i
		Next p

		text_box.SetDataTree(str_data)

		Dim menuItem = New ToolStripMenuItem("Set Multiple Data Items")
		Menu_AppendCustomItem(menuItem.DropDown, text_box, AddressOf Menu_MultiValueKeyDown)
		Return menuItem
	End Function

	''' <summary>
	''' Records the undo event before anything changes. Each line of the tree is then converted:
	''' empty text becomes a null item, text that fails to parse (or parses to type 0) is kept as a
	''' GH_String, and anything else becomes the parsed goo. The result replaces all persistent
	''' data.
	''' </summary>
	Protected Sub Menu_MultiValueKeyDown(sender As GH_MenuCustomControl, e As KeyEventArgs)
		Select Case e.KeyCode
			Case Keys.Enter
				Dim multiline = TryCast(sender.Control, GH_MultilineGooEditor)
				If (multiline Is Nothing) Then Return

				Me.RecordPersistentDataEvent("Set Multiple Data Items")

				Dim temp = multiline.GetDataTree(Of GH_String)()
				Dim data As New GH_Structure(Of IGH_Goo)()

				For p = 0 To temp.PathCount - 1
					Dim path = temp.Paths(p)
					Dim branch = temp.Branches(p)
					data.EnsurePath(path)

					For i = 0 To branch.Count - 1
						If (branch(i) Is Nothing) Then
							data.Append(Nothing, path)
						Else
							Dim content = branch(i).Value
							If (content Is Nothing OrElse content.Length = 0) Then
								data.Append(Nothing, path)
								Continue For
							End If

							Dim exp = GH_Convert.ParseExpression(content, False)
							If (exp Is Nothing OrElse exp.Type = 0) Then
								data.Append(New GH_String(content), path)
							Else
								data.Append(exp.ToGoo(), path)
							End If
						End If
					Next
				Next p

				Me.PersistentData.Clear()
				Me.PersistentData.MergeStructure(data)
				OnObjectChanged(GH_ObjectEventType.PersistentData)

				If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
					sender.CloseEntireMenuStructure()
				End If

				ExpireSolution(True)
				Exit Select

			Case Keys.Escape
				sender.CloseEntireMenuStructure()
				Return
		End Select
	End Sub

#End Region

#Region "Preview"

	Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
		Get
			Return m_hidden
		End Get
		Set(ByVal Value As Boolean)
			m_hidden = Value
		End Set
	End Property
	''' <summary>
	''' Set to False in the constructor, so previews show by default.
	''' </summary>
	Private m_hidden As Boolean

	Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Recomputed on every read from the current preview data.
	''' </summary>
	Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
		Get
			Return Preview_ComputeClippingBox()
		End Get
	End Property

	Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
		Me.Preview_DrawMeshes(args)
	End Sub

	Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
		Me.Preview_DrawWires(args)
	End Sub

	<Obsolete>
	<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Sub AppendRenderGeometry(ByVal args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
	End Sub

#End Region

#Region "Baking"

	Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
		Get
			' Depends only on the collected data, not on whether any item can actually produce
			' bakeable geometry.
			Return m_data.IsEmpty = False
		End Get
	End Property

	''' <summary>
	''' Passes no attributes, leaving any attribute defaults to the bake utility.
	''' </summary>
	Public Overloads Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
		BakeGeometry(doc, Nothing, obj_ids)
	End Sub

	''' <summary>
	''' The utility is built with this parameter's owning document. The new ids are appended to the
	''' caller's list, and ids already in it are kept.
	''' </summary>
	Public Overloads Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
		Dim baker As New GH_BakeUtility(Me.OnPingDocument)
		baker.BakeObjects(m_data, att, doc)
		obj_ids.AddRange(baker.BakedIds)
	End Sub

#End Region

#Region "GUID binding"
	Public Overrides ReadOnly Property ComponentGuid() As System.Guid
		Get
			Return New Guid("{8EC86459-BF01-4409-BAEE-174D0D2B13D0}")
		End Get
	End Property
#End Region

#Region "Serialization"
	Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
		' UseDegrees is written only for angle parameters. Read falls back to False when the key
		' is absent, so a missing entry means radians.
		If (Me.AngleParameter) Then
			writer.SetBoolean("UseDegrees", Me.UseDegrees)
		End If

		Return MyBase.Write(writer)
	End Function

	Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
		If (reader.ItemExists("UseDegrees")) Then
			Me.UseDegrees = reader.GetBoolean("UseDegrees")
		Else
			Me.UseDegrees = False
		End If

		Dim success = MyBase.Read(reader)

		'Test incoming data, and convert where needed
		For p = 0 To Me.PersistentData.PathCount - 1
			Dim path = Me.PersistentData.Paths(p)
			Dim branch = Me.PersistentData.Branches(p)

			For i = 0 To branch.Count - 1
				If (branch(i) Is Nothing) Then Continue For

				Dim wrapper As GH_ObjectWrapper = TryCast(branch(i), GH_ObjectWrapper)
				If (wrapper IsNot Nothing) Then
					If (wrapper.Value Is Nothing) Then
						branch(i) = Nothing
						Continue For
					End If

					Dim goo = TryCast(wrapper.Value, IGH_Goo)
					If (goo IsNot Nothing) Then
						branch(i) = goo
					End If
				End If
			Next
		Next

		' Returns the base class result whatever the conversion pass did.
		Return success
	End Function

#End Region

End Class
End Namespace
