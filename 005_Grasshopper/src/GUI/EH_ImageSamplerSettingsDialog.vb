' Edits an EH_ImageSampler in a Windows Forms dialog. Assigning Sampler copies the sampler's
' domain, tiling, filter, interpolation, auto-update and file path into the controls, and
' snapshots the sampler into a GH_Archive. Edits to the domain boxes and the path browser update
' the dialog's own fields and repaint the pnlImage preview. ApplySettings writes the controls back
' into the sampler and re-solves it; the Preview button calls it. ReventSettings restores the
' snapshot, but only after an apply has happened. The chosen filter is stored as a non-null Tag on
' one of the filter labels.
#Region " Imports "

#End Region

Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI
Public Class EH_ImageSamplerSettingsDialog

	#Region " Properties & Variables "

	Private m_sampler As EH_ImageSampler
	Private m_image As Bitmap
	' True when m_image was loaded by this dialog rather than taken from the sampler.
	Private m_image_owned As Boolean = False
	''' <summary>
	''' Parsed from the domain text boxes; Nothing while the text does not parse, which shows "?"
	''' tags in the preview and leaves the sampler's domain unchanged on apply.
	''' </summary>
	Private m_x_dom As EH_Interval
	Private m_y_dom As EH_Interval
	Private m_backup As GH_Archive
	' Cache my original sampler settings so I can restore them if necessary.

	' Keeps track of whether the ApplySettings method has been called.
	Private b_applied As Boolean = False

	#End Region

	#Region " Function Body "

	Public Sub New()
		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	Private Sub EH_ImageSamplerSettingsDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

		EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

		Me.brwPath.Filter = "All image formats|*.bmp;*.png;*.gif;*.jpg;*.jpeg" & _
			"|Windows Bitmap (*.bmp)|*.bmp" & _
			"|JPEG images (*.jpg; *.jpeg)|*.jpg;*.jpeg" & _
			"|Portable Network Graphics (*.png)|*.png" & _
			"|Graphics Interchange Format (*.gif)|*.gif"

	End Sub

	Public Property Sampler() As EH_ImageSampler
		Get
			Return m_sampler
		End Get
		Set(ByVal value As EH_ImageSampler)
			' A new sampler means any image held so far is not owned by the dialog. The previous
			' owned bitmap is not disposed here.
			m_sampler = value
			m_image_owned = False

			If (m_sampler Is Nothing) Then
				' Resets the controls to defaults. Assigning text to the domain boxes fires their
				' TextChanged handlers when the text differs, and those handlers re-parse the
				' domain fields.
				m_image = Nothing
				m_backup = Nothing
				m_x_dom = Nothing
				m_y_dom = Nothing
				txtXDomain.Text = "0.0 To 1.0"
				txtYDomain.Text = "0.0 To 1.0"
				cmbTiling.SelectedIndex = 0
				chkInterpolate.Checked = False
				chkAutoUpdate.Checked = True
				brwPath.Path = String.Empty
				SelectFilter(lblFilterCol)
			Else

				m_image = m_sampler.Image
				' m_y_dom is not set here; assigning txtYDomain.Text below fires
				' txtYDomain_TextChanged when the text differs, which parses it into m_y_dom.
				m_x_dom = New EH_Interval(m_sampler.Domain.U0, m_sampler.Domain.U1)
				' This snapshot is what ReventSettings extracts back into the sampler.
				m_backup = New GH_Archive()
				m_backup.AppendObject(m_sampler, "sampler")

				txtXDomain.Text = New EH_Interval(m_sampler.Domain.U0, m_sampler.Domain.U1).ToString()
				txtYDomain.Text = New EH_Interval(m_sampler.Domain.V0, m_sampler.Domain.V1).ToString()


				' Index 2 covers every wrap mode other than Clamp and Tile. ApplySettings maps
				' index 2 back to TileFlipXY.
				Select Case m_sampler.WrapMode
					Case WrapMode.Clamp
						cmbTiling.SelectedIndex = 0
					Case WrapMode.Tile
						cmbTiling.SelectedIndex = 1
					Case Else
						cmbTiling.SelectedIndex = 2
				End Select

				Select Case m_sampler.Filter
					Case EH_SamplingFilter.col
						SelectFilter(lblFilterCol)
					Case EH_SamplingFilter.R
						SelectFilter(lblFilterRed)
					Case EH_SamplingFilter.G
						SelectFilter(lblFilterGreen)
					Case EH_SamplingFilter.B
						SelectFilter(lblFilterBlue)
					Case EH_SamplingFilter.A
						SelectFilter(lblFilterAlpha)
					Case EH_SamplingFilter.hue
						SelectFilter(lblFilterHue)
					Case EH_SamplingFilter.sat
						SelectFilter(lblFilterSat)
					Case EH_SamplingFilter.val
						SelectFilter(lblFilterVal)
				End Select

				chkInterpolate.Checked = m_sampler.Interpolate
				chkAutoUpdate.Checked = m_sampler.AutoUpdate
				' If this raises PathChanged, brwPath_PathChanged loads the file into a
				' dialog-owned bitmap in place of the sampler's image.
				brwPath.Path = m_sampler.FileName

			End If
		End Set
	End Property

#End Region

#Region " Draw Functions "

	''' <summary>
	''' Paints in layers: checker background, then the stretched image with its grid, then the edge
	''' shadow and domain tags. The grid appears only when an image is present.
	''' </summary>
	Private Sub pnlImage_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlImage.Paint

		DrawBackGround(e)
		If (Not m_image Is Nothing) Then
			e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
			Dim clip_rec As Rectangle = e.ClipRectangle
			' Grows the target by one pixel on each side before the image is stretched into it.
			clip_rec.Inflate(1, 1)
			e.Graphics.DrawImage(m_image, clip_rec)
			DrawGrid(e)
		End If
		DrawShadowEdges(e)
		DrawDomainTags(e)

	End Sub

	Private Sub DrawBackGround(ByVal e As System.Windows.Forms.PaintEventArgs)

		' Tiled under the image so that transparent pixels show the background. The brush and the
		' image are both disposed after use.
		Dim AlphaImage As Image = My.Resources.Alpha_Background
		Dim AlphaBrush As New TextureBrush(AlphaImage, WrapMode.Tile)
		e.Graphics.FillRectangle(AlphaBrush, e.ClipRectangle)
		AlphaBrush.Dispose()
		AlphaImage.Dispose()

	End Sub

	Private Sub DrawGrid(ByVal e As System.Windows.Forms.PaintEventArgs)

		'Set up brush
		e.Graphics.SmoothingMode = SmoothingMode.None

		'Get a few dimensions and prepare a brush
		Dim div_pen As Pen
		Dim divX, divY As Integer
		Dim width As Integer = pnlImage.Width
		Dim height As Integer = pnlImage.Height

		' Draws nine lines in each direction at tenths of the panel. For a 200-pixel width, i = 3
		' gives frac 0.3 and divX 60. The i = 5 centre line uses alpha 150; the other lines use
		' alpha 60.
		For i As Integer = 1 To (10 - 1)

			If (i = 5) Then
				div_pen = New Pen(Color.FromArgb(150, Color.White))
			Else
				div_pen = New Pen(Color.FromArgb(60, Color.White))
			End If
			Dim frac As Double = CDbl(i) * 0.1
			divX = Convert.ToInt32(frac * width)
			divY = Convert.ToInt32(frac * height)
			e.Graphics.DrawLine(div_pen, divX, 0, divX, height)
			e.Graphics.DrawLine(div_pen, 0, divY, width, divY)

			div_pen.Dispose()

		Next

	End Sub

	Private Sub DrawShadowEdges(ByVal e As System.Windows.Forms.PaintEventArgs)

		EH_GraphicsUtil.RectangleShadow(e.Graphics, e.ClipRectangle, 15, 50)

	End Sub

	Private Sub DrawDomainTags(ByVal e As System.Windows.Forms.PaintEventArgs)

		If (m_image Is Nothing) Then Return

		' Create a clip rectangle.
		Dim clip_rec As Rectangle = e.ClipRectangle
		' Moves the left and top edges out by one pixel while keeping the right and bottom edges
		' in place.
		clip_rec.X -= 1
		clip_rec.Y -= 1
		clip_rec.Width += 1
		clip_rec.Height += 1

		' Create colors to paint with.
		Dim fore_color As Color = Color.White
		Dim back_color As Color = Color.Black

		e.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType

		If (m_x_dom Is Nothing) Then
			EH_GraphicsUtil.RenderTag(e.Graphics, "?", Me.Font, fore_color, back_color, clip_rec, StringAlignment.Near, StringAlignment.Center)
			EH_GraphicsUtil.RenderTag(e.Graphics, "?", Me.Font, fore_color, back_color, clip_rec, StringAlignment.Far, StringAlignment.Center)
		Else
			' X tags go at the left and right edges, centred vertically. The format "0.0###" turns
			' 1 into "1.0" and 0.123456 into "0.1235".
			EH_GraphicsUtil.RenderTag(e.Graphics, String.Format("{0:0.0###}", m_x_dom.Min()), Me.Font, fore_color, back_color, clip_rec, StringAlignment.Near, StringAlignment.Center)
			EH_GraphicsUtil.RenderTag(e.Graphics, String.Format("{0:0.0###}", m_x_dom.Max()), Me.Font, fore_color, back_color, clip_rec, StringAlignment.Far, StringAlignment.Center)
		End If

		If (m_y_dom Is Nothing) Then
			EH_GraphicsUtil.RenderTag(e.Graphics, "?", Me.Font, fore_color, back_color, clip_rec, StringAlignment.Center, StringAlignment.Far)
			EH_GraphicsUtil.RenderTag(e.Graphics, "?", Me.Font, fore_color, back_color, clip_rec, StringAlignment.Center, StringAlignment.Near)
		Else
			' For Y, the minimum goes at the bottom (Far) and the maximum at the top (Near).
			EH_GraphicsUtil.RenderTag(e.Graphics, String.Format("{0:0.0###}", m_y_dom.Min()), Me.Font, fore_color, back_color, clip_rec, StringAlignment.Center, StringAlignment.Far)
			EH_GraphicsUtil.RenderTag(e.Graphics, String.Format("{0:0.0###}", m_y_dom.Max()), Me.Font, fore_color, back_color, clip_rec, StringAlignment.Center, StringAlignment.Near)
		End If

	End Sub

#End Region

#Region " GUI "

	Private Sub txtXDomain_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtXDomain.TextChanged

		Dim tmp As EH_Interval = Nothing
		' EH_Conversion.Both is passed through to the parser. A failed parse turns the text red
		' and clears the field, so the preview shows "?".
		If (Not EH_Convert.ToEHInterval(txtXDomain.Text, EH_Conversion.Both, tmp)) Then
			txtXDomain.ForeColor = Color.Red
			m_x_dom = Nothing
		Else
			txtXDomain.ForeColor = Me.ForeColor
			m_x_dom = tmp
		End If
		pnlImage.Refresh()

	End Sub

	Private Sub txtYDomain_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtYDomain.TextChanged

		Dim tmp As EH_Interval = Nothing
		If (Not EH_Convert.ToEHInterval(txtYDomain.Text, EH_Conversion.Both, tmp)) Then
			txtYDomain.ForeColor = Color.Red
			m_y_dom = Nothing
		Else
			txtYDomain.ForeColor = Me.ForeColor
			m_y_dom = tmp
		End If
		pnlImage.Refresh()

	End Sub

	Private Sub brwPath_PathChanged(ByVal sender As EH_FolderPathBrowser, ByVal nPath As String) Handles brwPath.PathChanged

		' Only a bitmap that this dialog loaded is disposed; the sampler's own image is left
		' alone.
		If (m_image_owned AndAlso m_image IsNot Nothing) Then m_image.Dispose()
		m_image_owned = False
		m_image = Nothing
		' A missing file, or one that throws while loading, leaves m_image as Nothing, so the
		' preview shows only the background.
		If (System.IO.File.Exists(nPath) = True) Then
			Try
				m_image = New Bitmap(nPath)
				m_image_owned = True
			Catch ex As Exception
			End Try
		End If
		Me.pnlImage.Refresh()

	End Sub

#End Region

#Region " Dialog events "

	Public Sub ApplySettings()

		' Set after the null check, so ReventSettings restores only when a sampler was changed.
		If (m_sampler Is Nothing) Then Return

		b_applied = True

		' Apply general settings.
		m_sampler.Interpolate = chkInterpolate.Checked
		m_sampler.AutoUpdate = chkAutoUpdate.Checked

		' Apply domain.
		If Not (m_x_dom Is Nothing) Then
			' Min and Max are written, so a domain typed in reverse order still sets U0 below U1.
			m_sampler.Domain.U0 = m_x_dom.Min()
			m_sampler.Domain.U1 = m_x_dom.Max()
		End If
		If Not (m_y_dom Is Nothing) Then
			m_sampler.Domain.V0 = m_y_dom.Min()
			m_sampler.Domain.V1 = m_y_dom.Max()
		End If

		Select Case cmbTiling.SelectedIndex
			Case 0
				m_sampler.WrapMode = WrapMode.Clamp
			Case 1
				m_sampler.WrapMode = WrapMode.Tile
			Case Else
				m_sampler.WrapMode = WrapMode.TileFlipXY
		End Select

		' The labels are tested in order and a later match overwrites an earlier one. SelectFilter
		' keeps exactly one Tag set, so at most one branch fires.
		If Not (lblFilterCol.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.col
		End If
		If Not (lblFilterRed.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.R
		End If
		If Not (lblFilterGreen.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.G
		End If
		If Not (lblFilterBlue.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.B
		End If
		If Not (lblFilterAlpha.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.A
		End If
		If Not (lblFilterHue.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.hue
		End If
		If Not (lblFilterSat.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.sat
		End If
		If Not (lblFilterVal.Tag Is Nothing) Then
			m_sampler.Filter = EH_SamplingFilter.val
		End If

		' Apply the file path.
		If String.IsNullOrEmpty(m_sampler.FileName) Then
			m_sampler.FileName = Me.brwPath.Path
		ElseIf (Not m_sampler.FileName.Equals(Me.brwPath.Path, StringComparison.OrdinalIgnoreCase)) Then
			m_sampler.FileName = Me.brwPath.Path
		End If

		' Makes the sampler recompute with the new settings.
		m_sampler.ExpireSolution(True)

	End Sub

	Public Sub ReventSettings()

		' Clearing b_applied means a second call does nothing until ApplySettings runs again.
		If (Not b_applied) Then Return

		b_applied = False
		' Overwrites the sampler's state with the archive taken when Sampler was last assigned.
		Me.m_backup.ExtractObject(m_sampler, "sampler")
		Me.m_sampler.ExpireSolution(True)

	End Sub

	''' <summary>
	''' A single handler serves all eight filter labels; the clicked label becomes the selection.
	''' </summary>
	Private Sub lblFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFilterCol.Click, lblFilterGreen.Click, lblFilterRed.Click, lblFilterAlpha.Click, lblFilterBlue.Click, lblFilterVal.Click, lblFilterSat.Click, lblFilterHue.Click

		SelectFilter(CType(sender, Label))

	End Sub

	''' <summary>
	''' Clears every Tag, marks this label, then recolours the labels, so exactly one label carries
	''' a Tag afterwards.
	''' </summary>
	Private Sub SelectFilter(ByVal lblFilter As Label)

		WipeFilterList()
		lblFilter.Tag = True
		RefreshFilterList()

	End Sub

	Private Sub WipeFilterList()

		Me.lblFilterAlpha.Tag = Nothing
		Me.lblFilterBlue.Tag = Nothing
		Me.lblFilterCol.Tag = Nothing
		Me.lblFilterGreen.Tag = Nothing
		Me.lblFilterHue.Tag = Nothing
		Me.lblFilterRed.Tag = Nothing
		Me.lblFilterSat.Tag = Nothing
		Me.lblFilterVal.Tag = Nothing

	End Sub

	Private Sub RefreshFilterList()

		RefreshFilterItem(lblFilterAlpha)
		RefreshFilterItem(Me.lblFilterBlue)
		RefreshFilterItem(Me.lblFilterCol)
		RefreshFilterItem(Me.lblFilterGreen)
		RefreshFilterItem(Me.lblFilterHue)
		RefreshFilterItem(Me.lblFilterRed)
		RefreshFilterItem(Me.lblFilterSat)
		RefreshFilterItem(Me.lblFilterVal)

	End Sub

	''' <summary>
	''' A selected label is painted in the window colour; the others blend into the form background.
	''' </summary>
	Private Sub RefreshFilterItem(ByVal lbl As Label)

		If (lbl.Tag Is Nothing) Then
			lbl.BackColor = Me.BackColor
		Else
			lbl.BackColor = SystemColors.Window
		End If

	End Sub

	''' <summary>
	''' Applies the settings straight to the sampler so the result can be seen. ReventSettings can
	''' undo this.
	''' </summary>
	Private Sub btnPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreview.Click

		ApplySettings()

	End Sub

#End Region

End Class
End Namespace
