' Canvas attributes for a timer object. They hold the owning EH_Timer, build and cache an
' arrow-shaped outline to the right of the content box, handle picking on the box and the arrow,
' and paint the timer. Render_CreateUIObjects builds r_objectbox and the three arrow paths lazily,
' and ExpireLayout_Internal disposes and clears them so the next render rebuilds them from the
' current boxes. Render_Internal draws the input wires plus dotted links from the output grip to
' each target on the First channel, and the arrow, interval label, box and icon on the Objects
' channel. RenderTimerConnection is Shared so other code can draw the same dotted link.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Linq

Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Plugin

Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Special
	''' <summary>
	''' Represents the attributes for a timer.
	''' </summary>
	Partial Public Class EH_TimerAttributes
		Inherits EH_Attributes

#Region " Constructors "
		Public Sub New(ByVal nOwner As EH_Timer)
			MyBase.New()
			If (nOwner Is Nothing) Then
				ASSERT(New Guid("{8333383D-2DFD-43e9-9218-FCB394ED98F0}"), "EH_TimerAttributes cannot be constructed with a null owner reference")
			End If

			m_Owner = nOwner
		End Sub

		Public Overrides Function Duplicate() As IEH_Attributes
			' The copy points at the same owner and takes its default data from this instance.
			Dim rc As New EH_TimerAttributes(m_Owner)
			rc.CopyDefaultData(Me)

			Return rc
		End Function
#End Region


		Public Overrides Property Owner() As IEH_DefinitionObject
			Get
				Return m_Owner
			End Get
			Set(ByVal value As IEH_DefinitionObject)
				If (value Is Nothing) Then
					ASSERT(New Guid("{69F56FF2-B8ED-421e-8CFC-BC85A5DC3E2D}"), "EH_TimerAttributes cannot be assigned to a null owner reference")
					Return
				End If
				' Rejects owners that are not timers, because the cast below and the rendering
				' code read timer members such as Interval, Target and DrawWires from m_Owner.
				If (TypeOf value Is EH_Timer) = False Then
					ASSERT(New Guid("{ADB0ECC9-34F0-4fa6-9BBF-2E7E042E8AEE}"), "EH_TimerAttributes cannot be assigned to a non-EH_Timer object")
					Return
				End If

				m_Owner = CType(value, EH_Timer)
			End Set
		End Property

#Region " General Component Functions "
		''' <summary>
		''' No output grip is reported; links to targets are drawn by Render_Internal as arcs that
		''' start at OutputGrip.
		''' </summary>
		Public Overrides ReadOnly Property HasOutputGrip() As Boolean
			Get
				Return False
			End Get
		End Property
		Public Overrides ReadOnly Property IsTopLevel() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property PathName() As String
			Get
				' For example, a nickname Timer with Interval 500 gives "Timer (timer: 500ms)".
				Return String.Format("{0} (timer: {1}ms)", m_Owner.NickName, m_Owner.Interval)
			End Get
		End Property

		''' <summary>
		''' Dropping the cached box and disposing the paths makes Render_CreateUIObjects rebuild
		''' them against the new layout.
		''' </summary>
		Protected Overrides Sub ExpireLayout_Internal()
			r_objectbox = Nothing
			If (Not (r_arrowshape Is Nothing)) Then r_arrowshape.Dispose()
			If (Not (r_arrowface1 Is Nothing)) Then r_arrowface1.Dispose()
			If (Not (r_arrowface2 Is Nothing)) Then r_arrowface2.Dispose()
			r_arrowshape = Nothing
			r_arrowface1 = Nothing
			r_arrowface2 = Nothing
		End Sub
#End Region

#Region " Pickbox Functions "
		''' <summary>
		''' A point hits if it falls in the content box or inside the filled arrow outline.
		''' </summary>
		Public Overrides Function IsPickPoint(ByVal pt As PointF) As Boolean
			If (m_contentbox.Contains(pt)) Then Return True
			If (Not (r_arrowshape Is Nothing)) AndAlso (r_arrowshape.IsVisible(pt)) Then Return True
			Return False
		End Function
		Public Overrides Function IsPickPoint(ByVal rec As RectangleF, ByVal method As EH_PickBox) As Boolean
			'
			' Windows are more restrictive than crossings.
			'
			Select Case method
				Case EH_PickBox.Window
					' A window pick needs the whole bounding box, arrow included, inside the
					' rectangle.
					Return (rec.Contains(m_boundingbox))

				Case EH_PickBox.Crossing
					' A crossing pick rejects rectangles that miss the bounding box, accepts any
					' touch on the content box, and otherwise tests the rectangle against the
					' arrow region.
					If (Not rec.IntersectsWith(Me.m_boundingbox)) Then Return False
					If (rec.IntersectsWith(m_contentbox)) Then Return True
					If (Not (r_arrowshape Is Nothing)) Then
						Dim bRegion As New Region(r_arrowshape)
						bRegion.Intersect(rec)
						' Region.IsEmpty needs a Graphics for its coordinate context, so the
						' active canvas supplies one; the region is disposed before returning.
						Dim bRet As Boolean = Not bRegion.IsEmpty(EH_InstanceServer.ActiveCanvas.Graphics)
						bRegion.Dispose()
						Return bRet
					End If
			End Select

			Return False
		End Function
		Public Function IsArrowPoint(ByVal pt As PointF) As Boolean
			If (r_arrowshape Is Nothing) Then Return False
			Return r_arrowshape.IsVisible(pt)
		End Function
#End Region

#Region " Render Functions "
		Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
			If (r_objectbox Is Nothing) Then
				' The box palette follows the owner's runtime message level: Blank, Error or
				' Warning.
				Select Case m_Owner.RuntimeMessageLevel
					Case EH_RuntimeMessageLevel.Blank
						r_objectbox = New EH_UI_Box(ContentBox, EH_Box_Palette.White, 8, 3)
					Case EH_RuntimeMessageLevel.Error
						r_objectbox = New EH_UI_Box(ContentBox, EH_Box_Palette.Error, 8, 3)
					Case EH_RuntimeMessageLevel.Warning
						r_objectbox = New EH_UI_Box(ContentBox, EH_Box_Palette.Warning, 8, 3)
				End Select
				' The input grip sits at InputGrip's Y so incoming wires meet the box there.
				r_objectbox.AddInputGrip(InputGrip.Y)
			End If

			If (r_arrowshape Is Nothing) Then
				' The X stops run left to right. aX is 5 inside the content box's right edge, so
				' the shaft overlaps the box. cX is half the bounding-box height from the right
				' edge, which gives a 45-degree tip. bX is 5 left of cX and dX is 5 left of the
				' tip. For example, Right 200 and Height 20 give cX 190, bX 185, dX 195 and eX
				' 200.
				Dim aX As Int32 = Convert.ToInt32(m_contentbox.Right - 5)
				Dim bX As Int32 = Convert.ToInt32(m_boundingbox.Right - 0.5F * m_boundingbox.Height - 5)
				Dim cX As Int32 = Convert.ToInt32(m_boundingbox.Right - 0.5F * m_boundingbox.Height)
				Dim dX As Int32 = Convert.ToInt32(m_boundingbox.Right - 5)
				Dim eX As Int32 = Convert.ToInt32(m_boundingbox.Right)

				' The Y stops cut the bounding-box height into quarters: the shaft runs between
				' the 1/4 and 3/4 lines and the head spans the full height. For example, Top 100
				' and Height 20 give 100, 105, 110, 115 and 120.
				Dim aY As Int32 = Convert.ToInt32(m_boundingbox.Top)
				Dim bY As Int32 = Convert.ToInt32(m_boundingbox.Top + 0.25F * m_boundingbox.Height)
				Dim cY As Int32 = Convert.ToInt32(m_boundingbox.Top + 0.5F * m_boundingbox.Height)
				Dim dY As Int32 = Convert.ToInt32(m_boundingbox.Top + 0.75F * m_boundingbox.Height)
				Dim eY As Int32 = Convert.ToInt32(m_boundingbox.Bottom)

				' The outline is traced from the shaft's upper-left corner along the shaft top, up
				' to the head, out to the tip, back to the head's bottom and along the shaft
				' bottom, then closed.
				r_arrowshape = New GraphicsPath()
				r_arrowshape.AddLine(aX, bY, bX, bY)
				r_arrowshape.AddLine(bX, bY, bX, aY)
				r_arrowshape.AddLine(bX, aY, cX, aY)
				r_arrowshape.AddLine(cX, aY, eX, cY)
				r_arrowshape.AddLine(eX, cY, cX, eY)
				r_arrowshape.AddLine(cX, eY, bX, eY)
				r_arrowshape.AddLine(bX, eY, bX, dY)
				r_arrowshape.AddLine(bX, dY, aX, dY)
				r_arrowshape.CloseAllFigures()


				' The two facet paths split the head along the horizontal line from dX to the tip.
				' Face1 is the upper part and face2 the lower, later filled lighter and darker
				' than the arrow body.
				r_arrowface1 = New GraphicsPath()
				r_arrowface1.AddLine(bX, aY, cX, aY)
				r_arrowface1.AddLine(cX, aY, eX, cY)
				r_arrowface1.AddLine(eX, cY, dX, cY)
				r_arrowface1.CloseAllFigures()

				r_arrowface2 = New GraphicsPath()
				r_arrowface2.AddLine(bX, eY, cX, eY)
				r_arrowface2.AddLine(cX, eY, eX, cY)
				r_arrowface2.AddLine(eX, cY, dX, cY)
				r_arrowface2.CloseAllFigures()
			End If
		End Sub
		Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
			Select Case iChannel
				Case EH_CanvasChannel.First
					' Ordinary input wires are drawn on the first channel so they sit beneath the
					' objects drawn later.
					RenderConnections(iCanvas.Painter, Me.m_Owner.Sources)

					'
					' Render a fictional link for the timer.
					'
					If (Me.m_Owner.DrawWires = True) Then
						' Enabled timers use opaque colours and disabled ones alpha 50; selection
						' switches black to dark green.
						Dim nColour As Color
						If (Me.m_Owner.Enabled = True) Then
							If (Selected = True) Then
								nColour = Color.FromArgb(0, 100, 0)
							Else
								nColour = Color.Black
							End If
						Else
							If (Selected = True) Then
								nColour = Color.FromArgb(50, 0, 100, 0)
							Else
								nColour = Color.FromArgb(50, Color.Black)
							End If
						End If

						For Index As Int32 = 0 To m_Owner.TargetCount - 1
							Dim iTarget As IEH_DefinitionObject = m_Owner.Target(Index)
							If (iTarget Is Nothing) Then Continue For

							' Each link ends at the point BoxClosestArcPoint returns for the
							' target's bounding box; null targets are skipped.
							Dim iRec As Rectangle = EH_Convert.ToRectangle(iTarget.Attributes.BoundingBox)
							Dim A As PointF = Me.OutputGrip
							Dim B As PointF = EH_GraphicsUtil.BoxClosestArcPoint(A, iRec)
							RenderTimerConnection(iCanvas.Graphics, A, B, nColour)
						Next
					End If

				Case EH_CanvasChannel.Objects
#Region " Timer Block "
					Dim timer_colour As Color
					' The body is red when enabled and GlobalAbort is not set, and light grey
					' otherwise. Selection shifts that colour, and the upper and lower facets get
					' lighter and darker offsets of it.
					If (Me.m_Owner.Enabled = True) AndAlso Not (EH_Timer.GlobalAbort) Then
						timer_colour = Color.FromArgb(240, 0, 45)
					Else
						timer_colour = Color.FromArgb(220, 220, 220)
					End If
					If (Selected = True) Then timer_colour = EH_GraphicsUtil.Colour_Offset(timer_colour, -60, 10, -100)
					Dim top_colour As Color = EH_GraphicsUtil.Colour_Offset(timer_colour, 60)
					Dim bottom_colour As Color = EH_GraphicsUtil.Colour_Offset(timer_colour, -60)

					Using timer_brush As New SolidBrush(timer_colour), top_brush As New SolidBrush(top_colour), bottom_brush As New SolidBrush(bottom_colour)
						iCanvas.Graphics.FillPath(timer_brush, r_arrowshape)
						iCanvas.Graphics.FillPath(top_brush, r_arrowface1)
						iCanvas.Graphics.FillPath(bottom_brush, r_arrowface2)
					End Using
					EH_GraphicsUtil.Vertical_Shadow(iCanvas.Graphics, r_arrowshape.PathPoints(0).X, r_arrowshape.PathPoints(0).Y, r_arrowshape.PathPoints(0).Y + 20F, 20, True, 120)

					Dim T As New Pen(Color.Black, 1)
					iCanvas.Graphics.DrawPath(T, r_arrowshape)
					T.Dispose()

					Dim nString As String = Nothing
					' The label format depends on size: 750 gives "750ms", 2500 gives "2.5s" and
					' 15000 gives "15s".
					If (Me.m_Owner.Interval < 1000) Then
						nString = String.Format("{0}ms", Me.m_Owner.Interval)
					ElseIf (Me.m_Owner.Interval < 10000) Then
						nString = String.Format("{0:0.0}s", 0.001 * Me.m_Owner.Interval)
					Else
						nString = String.Format("{0:0}s", 0.001 * Me.m_Owner.Interval)
					End If
					Dim nStringSize As SizeF = EH_FontServer.MeasureString(nString, EH_FontServer.Standard)
					' ClearType is used only at zoom 1 and anti-aliasing otherwise; the hint is
					' restored to ClearType after the label so later text is unaffected.
					If (iCanvas.Viewport.Zoom = CSng(1)) Then
						iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
					Else
						iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
					End If
					' The label sits 2 units right of the content box and is centred on it
					' vertically.
					iCanvas.Graphics.DrawString(nString, EH_FontServer.Standard, Brushes.Black, m_contentbox.Right + 2, m_contentbox.Top + 0.5F * m_contentbox.Height - 0.5F * nStringSize.Height)
					iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType

					'
					' Render the object onscreen.
					'
					r_objectbox.RenderToDevice(iCanvas.Graphics, Me.Selected, False)
					Dim obj_rect As Rectangle = r_objectbox.Box
					' Centres the 24x24 icon in the object box; when GlobalAbort is set, the error
					' image replaces the timer's icon.
					Dim img_x As Int32 = Convert.ToInt32(obj_rect.Left + 0.5 * obj_rect.Width) - 12
					Dim img_y As Int32 = Convert.ToInt32(obj_rect.Top + 0.5 * obj_rect.Height) - 12
					If (EH_Timer.GlobalAbort = True) Then
						iCanvas.Graphics.DrawImage(My.Resources.Error_24x24, img_x, img_y, 24, 24)
					Else
						iCanvas.Graphics.DrawImage(Me.m_Owner.Icon_24x24, img_x, img_y, 24, 24)
					End If
#End Region
			End Select
		End Sub 'Render_Internal()


		Public Shared Sub RenderTimerConnection(ByVal g As Graphics, ByVal pt_A As PointF, ByVal pt_B As PointF, ByVal col As Color)
			' Coincident endpoints draw nothing.
			If (pt_A = pt_B) Then Return

			Dim aPen As New Pen(col, 5)
			aPen.StartCap = LineCap.Round
			aPen.DashCap = DashCap.Round
			aPen.EndCap = LineCap.Round

			Dim mPen As Pen = aPen

			' GDI+ multiplies dash-pattern entries by the pen width, so dividing by the width
			' first gives a 0.01-unit dash and a 3-unit gap. With round dash caps, these dashes
			' show as dots.
			mPen.DashPattern = New Single() {0.01F / aPen.Width, 3.0F / aPen.Width}
			If Math.Abs(pt_B.Y - pt_A.Y) < 1 Then
				'
				' If the timer is exactly adjacent to the component,
				' simply draw a dotted line.
				'
				g.DrawLine(aPen, pt_A, pt_B)
			Else
				'
				' Render the wire.
				'
				Dim jPoint As PointF = pt_B

				' When the target lies left of the grip, the arc is made to end at the grip's X,
				' which turns it into a half circle, and a straight segment later runs left to the
				' target.
				If (pt_B.X < pt_A.X) Then jPoint.X = pt_A.X

				Dim mArc As New OnArc()
				' The arc leaves A heading in +X and ends at jPoint; its radius sizes the square
				' rectangle that AddArc needs, placed so the circle hangs below A.
				mArc.Create(New On3dPoint(pt_A.X, pt_A.Y, 0), New On3dVector(1, 0, 0), New On3dPoint(jPoint.X, jPoint.Y, 0))
				Dim bRect As New RectangleF(Convert.ToSingle(pt_A.X - mArc.radius), Convert.ToSingle(pt_A.Y), Convert.ToSingle(2 * mArc.radius), Convert.ToSingle(2 * mArc.radius))
				Dim bStart As Single = Convert.ToSingle(mArc.DomainDegrees().Min()) - 90
				Dim bSweep As Single = Convert.ToSingle(mArc.DomainDegrees().Length())
				' For a target above the grip, the rectangle moves above A, the start angle turns
				' by 180 and the sweep is reversed, which mirrors the arc upward.
				If (pt_B.Y < pt_A.Y) Then
					bRect.Y = pt_A.Y - Convert.ToSingle(2 * mArc.radius)
					bStart += 180
					bSweep *= -1
				End If

				Dim gPath As New GraphicsPath()
				gPath.AddArc(bRect, bStart, bSweep)

				' The straight tail is added only when the target lies left of the grip.
				If (pt_B.X < jPoint.X) Then gPath.AddLine(jPoint, pt_B)
				g.DrawPath(aPen, gPath)
				gPath.Dispose()
			End If
			aPen.Dispose()
		End Sub
#End Region


#Region " Local Variables "
		''' <summary>
		''' Cached layout objects, built lazily by Render_CreateUIObjects and released by
		''' ExpireLayout_Internal.
		''' </summary>
		Protected r_objectbox As EH_UI_Box
		Protected r_arrowshape As GraphicsPath
		Protected r_arrowface1 As GraphicsPath, r_arrowface2 As GraphicsPath

#End Region

	End Class
End Namespace
