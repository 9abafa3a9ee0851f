' Draws a panel object on the canvas as a coloured note box with an optional title bar, an
' optional index column and a scrollable list of text lines, and stores its colours in the file.
' CreateStack, called during rendering, lazily turns the panel's data into a stack of path and
' data items laid out against the entries region. ExpireLayout_Internal discards the stack and the
' box so both are rebuilt on the next render. RenderItems gathers brushes, fonts and formats in a
' RenderNoteItem, whose RenderItem the stack calls for each line at the owner's scroll ratio. The
' CustomColour setter derives the selected and text colours from one background colour, and Read
' and Write save and restore them.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.StringDisplay
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction

Namespace Grasshopper.Kernel.Special

	Partial Public Class EH_PanelAttributes
		Inherits EH_Attributes

		''' <summary>
		''' Default yellow background; the selected variant and the text colours are recomputed
		''' together whenever CustomColour is set.
		''' </summary>
		Protected m_backcolour As Color = Color.FromArgb(255, 250, 90)
		Protected m_backcolour_selected As Color = Color.FromArgb(170, 250, 65)
		Protected m_forecolour As Color = Color.Black
		Protected m_forecolour_selected As Color = Color.Black


		''' <summary>
		''' Layout regions; the drawing code treats a title region of zero height or an index region
		''' of zero width as absent.
		''' </summary>
		Protected reg_title As Rectangle
		Protected reg_content As Rectangle
		Protected reg_scroll As Rectangle
		Protected reg_grip As Rectangle
		Protected reg_numbers As Rectangle
		Protected reg_entries As Rectangle


		''' <summary>
		''' Shared by all panels and used only for the nickname in the title bar.
		''' </summary>
		Protected Shared s_title_font As Font = EH_FontServer.CreateFont("Times", 10, FontStyle.Bold Or FontStyle.Italic)

		Protected Shared m_scrollbar_width As Integer = 8
		''' <summary>
		''' Nothing until CreateStack runs, and again after the layout expires.
		''' </summary>
		Protected m_stack As EH_StringList(Of EH_NoteItem)
		Protected render_notesbox As EH_UI_Box


#Region " Constructor "

		Public Sub New(ByVal nOwner As EH_Panel)

			If nOwner Is Nothing Then
				ASSERT(New Guid("{E188F3BA-DC1F-480b-B291-2A7774E9C448}"), "Panel Attributes cannot be constructed with a null-reference")
			End If

			m_Owner = nOwner
			' New panels start at 160 by 100 units, with the content box covering the whole box.
			m_boundingbox = New Rectangle(0, 0, 160, 100)
			m_contentbox = m_boundingbox

		End Sub

#End Region

#Region " IEH_Attributes "

		Public Overrides Function Duplicate() As IEH_Attributes

			' The copy points at the same panel owner as this one.
			Dim _dup As New EH_PanelAttributes(m_Owner)
			_dup.CopyDefaultData(Me)

			Return _dup

		End Function

		Public Overrides Property Owner() As IEH_DefinitionObject
			Set(ByVal value As IEH_DefinitionObject)

				' Only an EH_Panel may own these attributes; anything else, including Nothing,
				' raises an assertion and leaves the owner unchanged.
				If value Is Nothing OrElse TypeOf value Is EH_Panel = False Then
					ASSERT(New Guid("{1DC76230-2395-4794-A151-3D6390CBB017}"), "Owner property of EH_PanelAttributes cannot be a non-EH_Panel object")
				Else
					m_Owner = CType(value, EH_Panel)
				End If

			End Set
			Get

				Return m_Owner

			End Get
		End Property

		Public Overrides ReadOnly Property PathName() As String
			Get
				Return "Panel"
			End Get
		End Property

		ReadOnly Property ScrollRegion() As RectangleF
			Get
				Return reg_scroll
			End Get
		End Property

		ReadOnly Property GripRegion() As RectangleF
			Get
				Return reg_grip
			End Get
		End Property

		ReadOnly Property MinimumWidth() As Integer
			Get
				Return 50
			End Get
		End Property

		ReadOnly Property MinimumHeight() As Integer
			Get
				Return 20
			End Get
		End Property

		Property CustomColour() As Color
			Get
				Return m_backcolour
			End Get
			Set(ByVal value As Color)
				m_backcolour = value
				' The selection tint blends the chosen colour halfway toward pure green.
				m_backcolour_selected = EH_GraphicsUtil.Colour_Blend(value, Color.FromArgb(0, 255, 0), 0.5)

				' Text colour follows background brightness: the default (255, 250, 90) has
				' brightness (255 + 90) / 2 / 255, about 0.68, so it gets black text, while a grey
				' of 60 gets white.
				If m_backcolour.GetBrightness > 0.3 Then
					m_forecolour = Color.FromArgb(0, 0, 0)
					m_forecolour_selected = Color.FromArgb(0, 50, 0)
				Else
					m_forecolour = Color.FromArgb(255, 255, 255)
					m_forecolour_selected = Color.FromArgb(140, 250, 120)
				End If
			End Set
		End Property

		Protected ReadOnly Property CurrentBackColour() As Color
			Get

				If Selected Then Return m_backcolour_selected
				Return m_backcolour

			End Get
		End Property

		Protected ReadOnly Property CurrentForeColour() As Color
			Get

				If Selected Then Return m_forecolour_selected
				Return m_forecolour

			End Get
		End Property

#End Region

#Region " Internal "

		Protected Overrides Sub ExpireLayout_Internal()

			' Dropping both caches makes Render_CreateUIObjects and CreateStack rebuild them from
			' the current bounds and data.
			render_notesbox = Nothing
			m_stack = Nothing

		End Sub

		Protected Sub CreateStack()

			' Built at most once per layout; an existing stack is reused until the layout expires.
			If Not m_stack Is Nothing Then Return
			m_stack = New EH_StringList(Of EH_NoteItem)(m_Owner.VolatileDataCount)

			' Three cases: a panel with no sources and multiline data shows its own user text as
			' one item, a panel with no data shows a placeholder, and otherwise every item of
			' every branch becomes a line.
			If m_Owner.SourceCount = 0 AndAlso m_Owner.MultilineData Then

				'No Sources but multiline data ; Create a DataItem from the UserText

				m_stack.AppendItem(New EH_NoteDataItem(m_Owner.UserText, -1))

			ElseIf m_Owner.VolatileData.IsEmpty Then

				m_stack.AppendItem(New EH_NoteDataItem("No data was collected…", -1))

			Else

				'Multiline/Singleline data with sources and data

				Dim _data As EH_Structure(Of EH_String) = m_Owner.VolatileData
				Dim _idx As Integer = -1

				For p As Integer = 0 To _data.PathCount - 1

					' With branch paths shown, each branch starts with a path line and numbering
					' restarts; without them numbering runs on, so branches of 2 and 3 items are
					' numbered 0, 1 then 0, 1, 2, or else 0 through 4.
					If m_Owner.DrawBranchPaths Then
						m_stack.AppendItem(New EH_NotePathItem(_data.Path(p).ToString))
						_idx = -1
					End If

					Dim _list As List(Of EH_String) = _data.Branches(p)
					' A missing branch adds no lines; when paths are hidden, numbering still
					' continues from the previous branch.
					If _list Is Nothing Then Continue For

					For i As Integer = 0 To _list.Count - 1
						_idx += 1

						' Null items still take a line and an index, so numbering matches
						' positions in the branch.
						Dim _text As String = "<null>"
						Dim _item As EH_String = _list.Item(i)

						If Not _item Is Nothing Then
							_text = _item.Value
						End If
						m_stack.AppendItem(New EH_NoteDataItem(_text, _idx))

					Next i
				Next p

			End If

			' Lines are measured against the current entries region and the owner's font right
			' after the stack is built.
			LayoutStack()

		End Sub

		Protected Sub LayoutStack()

			If m_stack Is Nothing Then Return
			m_stack.BuildCache(reg_entries, m_Owner.Font)

		End Sub

#End Region

#Region " Rendering "

		Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GUI.Canvas.EH_Canvas)

			If render_notesbox Is Nothing Then

				' The box is created once from the bounding box and kept until
				' ExpireLayout_Internal clears it; it carries one input grip and one output grip.
				render_notesbox = New EH_UI_Box(m_boundingbox, EH_Box_Palette.White, 20, 3)
				render_notesbox.AddInputGrip(InputGrip.Y)
				render_notesbox.AddOutputGrip(OutputGrip.Y)

			End If


		End Sub

		Protected Overrides Sub Render_Internal(ByVal iCanvas As GUI.Canvas.EH_Canvas, ByVal iChannel As GUI.Canvas.EH_CanvasChannel)

			If iChannel = EH_CanvasChannel.First Then

				' Source wires are drawn in the first channel, separately from the panel body
				' drawn in the Objects channel.
				RenderConnections(iCanvas.Painter, m_Owner.Sources)

			ElseIf iChannel = EH_CanvasChannel.Objects Then

				render_notesbox.Internal_RenderGrips_Alternative_01(iCanvas.Graphics)
				render_notesbox.Internal_RenderBackground_02(iCanvas.Graphics, CurrentBackColour, False)

				If reg_title.Height > 0 Then

					' Dark band behind the title, inset one unit and extended one unit downward
					' toward the divider line.
					Dim _brush As SolidBrush = New SolidBrush(Color.FromArgb(50, 50, 50))
					Dim _title_background As RectangleF = reg_title
					_title_background.Inflate(-1, -1)
					_title_background.Height += 1

					iCanvas.Graphics.FillRectangle(_brush, _title_background)

					_brush.Dispose()
					_brush = Nothing

				End If

				render_notesbox.Internal_RenderOutlines_03(iCanvas.Graphics)

				' ClearType is used only at a zoom of exactly 1; any other zoom uses plain
				' anti-aliasing.
				If iCanvas.Viewport.Zoom = 1.0F Then
					iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
				Else
					iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
				End If

				' The stack is built here on demand, before the scroll bar and the items are
				' drawn.
				CreateStack()

				RenderScrollBar(iCanvas)

				If reg_numbers.Width > 0 Then

					' Dashed divider, 3 on and 3 off, at the right edge of the index column in a
					' semi-transparent text colour.
					Dim divider_pen As Pen = New Pen(Color.FromArgb(150, CurrentForeColour))
					divider_pen.DashPattern = New Single() {3, 3}
					iCanvas.Graphics.DrawLine(divider_pen, reg_numbers.Right, reg_numbers.Y, reg_numbers.Right, reg_numbers.Bottom)
					divider_pen.Dispose()

				End If

				RenderItems(iCanvas)

				' The title is drawn after the items so it sits on top of them; long nicknames are
				' cut with an ellipsis on a single line.
				If reg_title.Height > 0 Then

					Dim _format As StringFormat = New StringFormat()
					_format.Alignment = StringAlignment.Center
					_format.LineAlignment = StringAlignment.Center
					_format.Trimming = StringTrimming.EllipsisCharacter
					_format.FormatFlags = StringFormatFlags.NoWrap
					iCanvas.Graphics.DrawString(m_Owner.NickName, s_title_font, Brushes.White, reg_title, _format)
					_format.Dispose()
					EH_GraphicsUtil.Horizontal_Shadow(iCanvas.Graphics, reg_title.Left, reg_title.Right, reg_title.Bottom, 15, True, 100)
					iCanvas.Graphics.DrawLine(Pens.Black, m_boundingbox.Left, CType(reg_title.Bottom, Integer), m_boundingbox.Right, CType(reg_title.Bottom, Integer))

				End If

			End If

		End Sub

		Protected Sub RenderItems(ByVal iCanvas As EH_Canvas)

			If m_stack Is Nothing Then Return

			Dim _fore_col As Color = CurrentForeColour
			Dim _alt_col As Color = EH_GraphicsUtil.Colour_AutoForeground(_fore_col, 30)
			Dim _rend As RenderNoteItem = New RenderNoteItem()
			_rend.m_graphics = iCanvas.Graphics
			_rend.m_content = reg_content
			_rend.m_index_brush = New SolidBrush(Color.FromArgb(150, _fore_col))
			_rend.m_item_brush = New SolidBrush(_fore_col)
			_rend.m_item_back_brush = New SolidBrush(Color.FromArgb(15, _alt_col))
			_rend.m_path_brush = New SolidBrush(_alt_col)
			_rend.m_index_font = EH_FontServer.CreateFont("Courier New", m_Owner.Font.Size, FontStyle.Regular)
			_rend.m_item_font = m_Owner.Font
			_rend.m_path_font = m_Owner.Font
			_rend.m_index_format = New StringFormat(StringFormatFlags.FitBlackBox)
			_rend.m_index_format.Trimming = StringTrimming.EllipsisCharacter
			_rend.m_index_format.Alignment = StringAlignment.Far
			' Path lines share the index format object, so it is disposed only once below.
			_rend.m_path_format = _rend.m_index_format
			_rend.m_item_format = New StringFormat(StringFormatFlags.FitBlackBox)
			_rend.m_item_format.Trimming = StringTrimming.EllipsisCharacter
			_rend.m_path_back_brush = New SolidBrush(Color.FromArgb(50, _alt_col))
			_rend.m_draw_indices = reg_numbers.Width > 0

			' Drawing is clipped one unit inside the content region so lines stay within the
			' border.
			iCanvas.Graphics.SetClip(Rectangle.Inflate(reg_content, -1, -1))

			' When sources are connected but no data was collected, an error icon is drawn at the
			' centre of the content box alongside the placeholder line.
			If m_Owner.SourceCount > 0 AndAlso m_Owner.VolatileData.IsEmpty Then

				Dim _middle_x As Integer = 0.5 * (Me.ContentBox.Left + Me.ContentBox.Right)
				Dim _middle_y As Integer = 0.5 * (Me.ContentBox.Top + Me.ContentBox.Bottom)

				EH_GraphicsUtil.RenderUnscaledIcon(iCanvas.Graphics, My.Resources.Error_40x40, _middle_x, _middle_y)

			End If


			' The stack calls RenderItem for each line it draws, passing the line and its target
			' rectangle.
			m_stack.RenderItems(reg_entries, m_Owner.ScrollRatio, AddressOf _rend.RenderItem)

			iCanvas.Graphics.ResetClip()

			' Only resources created in this method are disposed; the item and path fonts belong
			' to the owner and are left alone.
			_rend.m_index_brush.Dispose()
			_rend.m_item_brush.Dispose()
			_rend.m_item_back_brush.Dispose()
			_rend.m_path_brush.Dispose()
			_rend.m_path_back_brush.Dispose()
			_rend.m_index_font.Dispose()
			_rend.m_index_format.Dispose()
			_rend.m_item_format.Dispose()

		End Sub

		''' <summary>
		''' Base for the lines in a panel stack: either a data item with an index or a branch path
		''' header.
		''' </summary>
		Public MustInherit Class EH_NoteItem
			Inherits EH_StringListItem

			Protected Sub New(ByVal content As String)
				MyBase.New(content)
			End Sub

			Public MustOverride Property Index() As Integer
			Public MustOverride ReadOnly Property IsItem() As Boolean
			Public MustOverride ReadOnly Property IsPath() As Boolean

		End Class

		Public Class EH_NoteDataItem
			Inherits EH_NoteItem

			Private m_index As Integer

			''' <summary>
			''' An index of -1 marks text with no position in a branch, such as user text or the
			''' placeholder.
			''' </summary>
			Public Sub New(ByVal content As String, ByVal item_index As Integer)
				MyBase.New(content)
				m_index = item_index
			End Sub

			Public Overrides Property Index() As Integer
				Get
					Return m_index
				End Get
				Set(ByVal Value As Integer)
					m_index = Value
				End Set
			End Property

			Public Overrides ReadOnly Property IsItem() As Boolean
				Get
					Return True
				End Get
			End Property

			Public Overrides ReadOnly Property IsPath() As Boolean
				Get
					Return False
				End Get
			End Property

		End Class

		Public Class EH_NotePathItem
			Inherits EH_NoteItem

			Public Sub New(ByVal path As String)
				MyBase.New(path)
			End Sub

			Public Overrides Property Index() As Integer
				Get
					Return -1
				End Get
				Set(ByVal Value As Integer)
					' Path headers have no index; reading gives -1 and writing throws.
					Throw New System.Exception("Index cannot be set on EH_NotePathItem")
				End Set
			End Property

			Public Overrides ReadOnly Property IsItem() As Boolean
				Get
					Return False
				End Get
			End Property

			Public Overrides ReadOnly Property IsPath() As Boolean
				Get
					Return True
				End Get
			End Property

		End Class

		''' <summary>
		''' Carries the drawing resources for one RenderItems pass, so the stack's callback can draw
		''' each line without having them passed on every call.
		''' </summary>
		Private Class RenderNoteItem

			Public m_graphics As Graphics
			Public m_content As Rectangle
			Public m_draw_indices As Boolean

			Public m_item_brush As Brush
			Public m_path_brush As Brush
			Public m_index_brush As Brush
			Public m_path_back_brush As Brush
			Public m_item_back_brush As Brush
			Public m_item_font As Font
			Public m_path_font As Font
			Public m_index_font As Font
			Public m_item_format As StringFormat
			Public m_path_format As StringFormat
			Public m_index_format As StringFormat

			Public Sub RenderItem(ByVal item As EH_NoteItem, ByVal target As Rectangle)

				If item.IsPath Then
					m_graphics.FillRectangle(m_path_back_brush, m_content.X, target.Y, m_content.Width, target.Height)
				End If

				' Odd indices get a faint band for alternating rows; in Visual Basic, -1 Mod 2 is
				' -1, so unindexed items never get one.
				If item.IsItem AndAlso item.Index Mod 2 = 1 Then

					m_graphics.FillRectangle(m_item_back_brush, m_content.X, target.Y, m_content.Width, target.Height)

				End If

				If item.IsPath Then

					m_graphics.DrawString(item.Text, m_path_font, m_path_brush, target, m_path_format)

				ElseIf item.IsItem Then

					m_graphics.DrawString(item.Text, m_item_font, m_item_brush, target, m_item_format)

					If m_draw_indices Then

						Dim _index_rect As Rectangle = target
						_index_rect.X = m_content.X
						' The index column spans from the content's left edge to 4 units short of
						' the item text, and indices are right-aligned inside it.
						_index_rect.Width = target.X - m_content.X - 4
						m_graphics.DrawString(item.Index.ToString, m_index_font, m_index_brush, _index_rect, m_index_format)
					End If

				End If

			End Sub

		End Class

#End Region

#Region " Custom IO "

		Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

			' Only the main text and background colours are written; the selected variants are
			' recomputed from the background on read.
			writer.SetDrawingColor("CustomForeColour", m_forecolour)
			writer.SetDrawingColor("CustomBackColour", m_backcolour)
			Return MyBase.Write(writer)
		End Function

		Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean

			' Resetting to the default first means a file without colour entries loads the default
			' look.
			CustomColour = Color.FromArgb(255, 250, 90)

			If reader.ItemExists("CustomBackColour") Then CustomColour = reader.GetDrawingColor("CustomBackColour")
			' The text colour is read after the background, because setting CustomColour
			' overwrites m_forecolour; m_forecolour_selected keeps the value the setter computed.
			If reader.ItemExists("CustomForeColour") Then m_forecolour = reader.GetDrawingColor("CustomForeColour")

			Return MyBase.Read(reader)
		End Function

#End Region

	End Class

End Namespace
