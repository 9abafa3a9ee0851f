' Implements a Grasshopper parameter that loads an image file and turns incoming points into pixel
' samples. ReloadImage reads the file, skips decoding when the content hash is unchanged, and
' keeps a 32-bit ARGB copy in m_image. CreateDisplayImage derives a filtered preview thumbnail
' from that copy. During a solution, CollectSamples converts source data to 2D points, and
' CollectVolatileData_FromSources maps each point through the sampling domain into pixel
' coordinates and appends a colour or channel value for the chosen filter. The file watcher, menu
' handlers, settings dialog and drag-and-drop change settings, reload and expire the solution,
' while Write and Read persist the settings and, optionally, the pixels.
Imports System.IO
Imports System.Security.Cryptography

Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Output items are typed as IGH_Goo because the filter setting decides whether GH_Colour or
  ''' GH_Number values are produced; image files dropped on the object are handled through
  ''' IGH_FileDropTarget.
  ''' </summary>
  Public Class GH_ImageSampler
    Inherits GH_Param(Of IGH_Goo)
    Implements GUI.IGH_FileDropTarget


#Region " Constructors "

    ''' <summary>
    ''' Default construction leaves the path empty, so no watcher is created and no image is loaded
    ''' until a path is assigned or a document is read.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Image Sampler", "Image", "Provides image (bitmap) sampling routines.", "Params", "Input"))
    End Sub

    ''' <summary>
    ''' Assigning the path first builds the file watcher through the property setter; ReloadImage
    ''' then decodes the file, adding a runtime error message instead of throwing if the file is
    ''' missing.
    ''' </summary>
    Public Sub New(initial_image As String)
      Me.New()
      ImageFilePath = initial_image
      ReloadImage()
    End Sub

    ''' <summary>
    ''' Uses the sampler-specific attributes class instead of the base parameter attributes.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ImageSamplerAttributes(Me)
    End Sub

#End Region '/Constructors

#Region " Data Handling "
    ''' <summary>
    ''' Reports itself as a free-standing parameter rather than a component input or output.
    ''' </summary>
    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Sample"
      End Get
    End Property

    ''' <summary>
    ''' Rebuilds VolatileData from scratch on every solution. The steps run in a fixed order: return
    ''' early with no sources or while a sampling pass is already running, make sure an image is
    ''' loaded, gather points, then lock the bits while reading pixels. The output tree reuses the
    ''' input paths, and each input item yields at most one output item, so downstream item indices
    ''' line up with the points.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()

      VolatileData.Clear()
      ' With nothing plugged in, the output stays empty and the image is not touched.
      If (SourceCount = 0) Then Return
      ' m_bitsLocked is true only while a sampling pass runs, so a re-entrant call produces no
      ' data instead of opening a second memory view of the same bitmap.
      If (m_bitsLocked) Then Return

      ' Make sure image exists.
      If Image Is Nothing Then
        ' Covers a path that is set but whose earlier load failed or never happened; if loading
        ' fails again, Image stays Nothing and the method returns below.
        ReloadImage()
      End If

      ' Captured before locking, because the Image property returns Nothing once m_bitsLocked is
      ' set.
      Dim img As System.Drawing.Bitmap = Image
      If img Is Nothing Then Return

      ' Collect Samples.
      Dim points As DataTree(Of Point2d) = CollectSamples()
      ' No branches means no usable source data; returning here happens before the lock is taken.
      If (points.BranchCount = 0) Then Return

      ' Lock image to avoid unnecessary events.
      m_bitsLocked = True

      ' Sample pixel colours.
      Dim bmp As GH_MemoryBitmap = New GH_MemoryBitmap(img, m_samplingWrapping)
      ' The memory bitmap is built with the current wrap mode, which governs what Sample returns
      ' outside the image. The Finally block releases it and clears the lock even if sampling
      ' throws, so a failure cannot leave Image returning Nothing for good.
      Try

        ' Reused for every point; each failed Sample call resets it to Transparent, so a colour
        ' from the previous point is never appended by mistake.
        Dim pixel As Drawing.Color = Drawing.Color.Transparent
        ' w and h are the largest pixel indices, so the domain minimum maps to pixel 0 and the
        ' maximum to the last pixel. Example: a 101×51 image gives w = 100 and h = 50.
        Dim w As Integer = (img.Width - 1)
        Dim h As Integer = (img.Height - 1)
        ' Reciprocals of the domain lengths, so the inner loop multiplies instead of divides; a
        ' zero-length domain makes this infinite.
        Dim ww As Double = 1.0 / m_samplingIntervals.U.Length
        Dim hh As Double = 1.0 / m_samplingIntervals.V.Length

        ' Loop over all branches.
        For b As Integer = 0 To points.BranchCount - 1

          Dim path As Kernel.Data.GH_Path = points.Paths(b)
          Dim branch As System.Collections.Generic.List(Of Point2d) = points.Branches(b)
          ' Empty input branches still get their path in the output, keeping the output tree
          ' shaped like the input.
          If branch.Count = 0 Then
            m_data.EnsurePath(points.Paths(b))
            Continue For
          End If

          Dim u, v, x, y As Double

          ' Loop over all points.
          For p As Integer = 0 To branch.Count - 1

            ' Invalid points (Point2d.Unset from CollectSamples) append a null item, so the output
            ' keeps one slot per input item.
            If Not branch(p).IsValid Then
              m_data.Append(Nothing, path)
              Continue For
            End If

            ' Convert to bitmap coordinates.
            u = (branch(p).X - m_samplingIntervals.U.Min) * ww
            v = (branch(p).Y - m_samplingIntervals.V.Min) * hh
            x = u * w
            y = h - (v * h)

            ' Sample pixel.
            If (m_samplingInterpolation) Then
              ' Interpolated sampling passes the fractional coordinates straight to the
              ' floating-point overload.
              If Not bmp.Sample(x, y, pixel) Then pixel = Drawing.Color.Transparent
            Else
              ' CInt rounds to the nearest pixel and sends halves to the even integer, so x = 24.5
              ' becomes pixel 24 and 25.5 becomes 26.
              Dim xx As Integer = CInt(x)
              Dim yy As Integer = CInt(y)
              If Not bmp.Sample(xx, yy, pixel) Then pixel = Drawing.Color.Transparent
            End If

            ' Append value to data.
            Select Case m_samplingFilter
              ' The none filter, like any value not listed, appends nothing for a valid point, so
              ' the output then holds fewer items than the input.
              Case GH_SamplingFilter.none
              ' The colour filter keeps the full ARGB pixel, including the Transparent colour
              ' substituted for failed samples.
              Case GH_SamplingFilter.col : m_data.Append(New GH_Colour(pixel), path)
              Case GH_SamplingFilter.R
                ' Channel bytes map to the 0 to 1 range: a red value of 128 gives 128 / 255 ≈
                ' 0.502.
                Dim c As Double = pixel.R * GH_ImageSampler.OneOver255
                m_data.Append(New GH_Number(c), path)
              Case GH_SamplingFilter.G
                Dim c As Double = pixel.G * GH_ImageSampler.OneOver255
                m_data.Append(New GH_Number(c), path)
              Case GH_SamplingFilter.B
                Dim c As Double = pixel.B * GH_ImageSampler.OneOver255
                m_data.Append(New GH_Number(c), path)
              Case GH_SamplingFilter.A
                Dim c As Double = pixel.A * GH_ImageSampler.OneOver255
                m_data.Append(New GH_Number(c), path)
              Case GH_SamplingFilter.hue
                ' GetHue returns degrees from 0 to 360, so multiplying by 1/360 brings it into 0
                ' to 1; a hue of 180° gives 0.5.
                Dim c As Double = pixel.GetHue * GH_ImageSampler.OneOver360
                m_data.Append(New GH_Number(c), path)
              Case GH_SamplingFilter.sat
                ' GetSaturation and GetBrightness already return values from 0 to 1, so they are
                ' appended without scaling.
                Dim c As Double = pixel.GetSaturation
                m_data.Append(New GH_Number(c), path)
              Case GH_SamplingFilter.val
                Dim c As Double = pixel.GetBrightness
                m_data.Append(New GH_Number(c), path)
              Case Else
            End Select

          Next p

        Next b

      Finally
        ' Runs even when a sample throws; clearing m_bitsLocked re-enables the Image property, the
        ' preview and pixel serialization.
        bmp?.Release(False)
        bmp = Nothing
        m_bitsLocked = False
      End Try
      ' Releases spare list capacity once all values have been appended.
      m_data.TrimExcess()
    End Sub

    ''' <summary>
    ''' Flattens every source's data into one tree of 2D points under each source's own paths. Each
    ''' source is asked to collect first, and sources that did not reach the Collected or Computed
    ''' phase are skipped. Points and vectors are read directly with Z dropped; other goo is tried
    ''' through GH_Point.CastFrom. Null, invalid or uncastable items become Point2d.Unset instead of
    ''' being skipped, so item positions survive. Sources sharing a path add to the same branch in
    ''' source order.
    ''' </summary>
    Private Function CollectSamples() As DataTree(Of Point2d)

      Dim rc As New DataTree(Of Point2d)

      For Each src As IGH_Param In Sources
        src.CollectData()
        If src.Phase <> GH_SolutionPhase.Collected AndAlso src.Phase <> GH_SolutionPhase.Computed Then Continue For

        If TypeOf src.VolatileData Is GH_Structure(Of GH_Point) Then
          Dim t As GH_Structure(Of GH_Point) = DirectCast(src.VolatileData, GH_Structure(Of GH_Point))
          For p As Integer = 0 To t.PathCount - 1
            Dim list As New List(Of Point2d)
            For Each item As GH_Point In t.Branches(p)
              If item Is Nothing OrElse Not item.IsValid Then
                list.Add(Point2d.Unset)
              Else
                list.Add(New Point2d(item.Value.X, item.Value.Y))
              End If
            Next
            rc.AddRange(list, t.Paths(p))
          Next p

        ElseIf TypeOf src.VolatileData Is GH_Structure(Of GH_Vector) Then
          Dim t As GH_Structure(Of GH_Vector) = DirectCast(src.VolatileData, GH_Structure(Of GH_Vector))
          For p As Integer = 0 To t.PathCount - 1
            Dim list As New List(Of Point2d)
            For Each item As GH_Vector In t.Branches(p)
              If item Is Nothing OrElse Not item.IsValid Then
                list.Add(Point2d.Unset)
              Else
                list.Add(New Point2d(item.Value.X, item.Value.Y))
              End If
            Next
            rc.AddRange(list, t.Paths(p))
          Next p

        Else
          ' Any goo type accepted by GH_Point.CastFrom works here; casting happens per item, so
          ' one branch can mix valid points and Unset entries.
          For p As Integer = 0 To src.VolatileData.PathCount - 1
            Dim branch As System.Collections.IList = src.VolatileData(p)
            Dim list As New List(Of Point2d)
            For Each item As IGH_Goo In branch
              Dim pp As New GH_Point
              If (pp.CastFrom(item) = True) Then
                list.Add(New Point2d(pp.Value.X, pp.Value.Y))
              Else
                list.Add(Point2d.Unset)
              End If
            Next
            rc.AddRange(list, src.VolatileData.Paths(p))
          Next p

        End If
      Next
      Return rc
    End Function

#End Region

#Region " Component Context Menu "

    ''' <summary>
    ''' Adds the tertiary flag to the base exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return MyBase.Exposure Or GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get

        Return My.Resources.Res_ObjectIcons.Obj_ImageSampler_24x24

      End Get
    End Property

    ''' <summary>
    ''' Declares that this object does not support the icon display mode.
    ''' </summary>
    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False


      End Get
    End Property

    ''' <summary>
    ''' Check marks are computed from the current fields each time the menu is built, so they show
    ''' the active wrap mode, filter and interpolation state; the base parameter items are appended
    ''' last.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)

      Menu_AppendItem(menu, "Image…", AddressOf Menu_BrowseForImageClicked)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Menu_AppendItem(menu, "Clamp", AddressOf Menu_ClampClicked, My.Resources.Res_ContextMenu.Sampling_Clamp_16x16, True, (m_samplingWrapping = Drawing2D.WrapMode.Clamp))
      Menu_AppendItem(menu, "Tile", AddressOf Menu_TileClicked, My.Resources.Res_ContextMenu.Sampling_Tile_16x16, True, (m_samplingWrapping = Drawing2D.WrapMode.Tile))
      Menu_AppendItem(menu, "Flip", AddressOf Menu_FlipClicked, My.Resources.Res_ContextMenu.Sampling_Flip_16x16, True, (m_samplingWrapping = Drawing2D.WrapMode.TileFlipXY))

      Menu_AppendSeparator(menu)

      ' The returned item hosts the filter choices in its DropDown, while the separator after it
      ' goes into the main menu.
      Dim nItem As ToolStripMenuItem = Menu_AppendItem(menu, "Filter")
      GH_DocumentObject.Menu_AppendSeparator(menu)
      'include a colour filter so that we can set it back to colour if it has been changed.
      Menu_AppendItem(nItem.DropDown, "Colour", AddressOf Menu_ColourFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Colour_16x16, True, (m_samplingFilter = GH_SamplingFilter.col))
      GH_DocumentObject.Menu_AppendSeparator(nItem.DropDown)
      Menu_AppendItem(nItem.DropDown, "Red", AddressOf Menu_RedFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Red_16x16, True, (m_samplingFilter = GH_SamplingFilter.R))
      Menu_AppendItem(nItem.DropDown, "Green", AddressOf Menu_GreenFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Green_16x16, True, (m_samplingFilter = GH_SamplingFilter.G))
      Menu_AppendItem(nItem.DropDown, "Blue", AddressOf Menu_BlueFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Blue_16x16, True, (m_samplingFilter = GH_SamplingFilter.B))
      Menu_AppendItem(nItem.DropDown, "Alpha (transparency)", AddressOf Menu_AlphaFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Alpha_16x16, True, (m_samplingFilter = GH_SamplingFilter.A))
      GH_DocumentObject.Menu_AppendSeparator(nItem.DropDown)
      Menu_AppendItem(nItem.DropDown, "Hue", AddressOf Menu_HueFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Hue_16x16, True, (m_samplingFilter = GH_SamplingFilter.hue))
      Menu_AppendItem(nItem.DropDown, "Saturation", AddressOf Menu_SatFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Saturation_16x16, True, (m_samplingFilter = GH_SamplingFilter.sat))
      Menu_AppendItem(nItem.DropDown, "Value (brightness)", AddressOf Menu_ValFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Luminance_16x16, True, (m_samplingFilter = GH_SamplingFilter.val))

      Menu_AppendItem(menu, "Interpolate", AddressOf Menu_InterpolateClicked, True, m_samplingInterpolation)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Menu_AppendItem(menu, "Settings…", AddressOf Menu_SettingsClicked)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      MyBase.AppendAdditionalMenuItems(menu)
    End Sub

    ''' <summary>
    ''' Undo is recorded before the path changes, so undoing restores the previous file; cancelling
    ''' the dialog changes nothing.
    ''' </summary>
    Private Sub Menu_BrowseForImageClicked(sender As Object, e As EventArgs)
      Dim ofd As New System.Windows.Forms.OpenFileDialog()
      ofd.Title = "Select image to sample"
      ofd.Filter = "All image formats|*.bmp;*.png;*.gif;*.jpg;*.jpeg|Windows Bitmap (*.bmp)|*.bmp|JPEG images (*.jpg; *.jpeg)|*.jpg;*.jpeg|Portable Network Graphics (*.png)|*.png|Graphics Interchange Format (*.gif)|*.gif"
      Dim rc As DialogResult = ofd.ShowDialog(Instances.DocumentEditor)
      If rc = DialogResult.OK Then
        RecordUndoEvent("Sampler File")
        ' The setter rebuilds the watcher for the new file before the image is loaded.
        Me.ImageFilePath = ofd.FileName
        Me.ReloadImage()
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Wrap handlers record undo and expire the solution only when the mode actually changes. The
    ''' thumbnail is left alone because CreateDisplayImage does not use the wrap mode.
    ''' </summary>
    Private Sub Menu_ClampClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingWrapping <> Drawing2D.WrapMode.Clamp) Then
        Me.RecordUndoEvent("Sampler Wrap")
        Me.m_samplingWrapping = Drawing2D.WrapMode.Clamp
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_TileClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingWrapping <> Drawing2D.WrapMode.Tile) Then
        Me.RecordUndoEvent("Sampler Wrap")
        Me.m_samplingWrapping = Drawing2D.WrapMode.Tile
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_FlipClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingWrapping <> Drawing2D.WrapMode.TileFlipXY) Then
        Me.RecordUndoEvent("Sampler Wrap")
        Me.m_samplingWrapping = Drawing2D.WrapMode.TileFlipXY
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Filter handlers also rebuild the thumbnail, because CreateDisplayImage tints the preview
    ''' according to m_samplingFilter; the guard skips undo and recomputation when the filter is
    ''' already selected.
    ''' </summary>
    Private Sub Menu_ColourFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.col) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.col
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_RedFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.R) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.R
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_GreenFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.G) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.G
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_BlueFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.B) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.B
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_AlphaFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.A) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.A
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_HueFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.hue) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.hue
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_SatFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.sat) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.sat
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_ValFilterClicked(sender As Object, e As EventArgs)
      If (Me.m_samplingFilter <> GH_SamplingFilter.val) Then
        Me.RecordUndoEvent("Sampler Filter")
        Me.m_samplingFilter = GH_SamplingFilter.val
        Me.CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Toggles unconditionally, so each click records an undo step and recomputes.
    ''' </summary>
    Private Sub Menu_InterpolateClicked(sender As Object, e As EventArgs)
      RecordUndoEvent("Sampler Interpolation")
      m_samplingInterpolation = Not m_samplingInterpolation
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' DisplaySettings handles undo, reloading and expiring by itself.
    ''' </summary>
    Private Sub Menu_SettingsClicked(sender As Object, e As EventArgs)
      DisplaySettings()
    End Sub

#End Region

#Region " Description "

    ''' <summary>
    ''' Chooses the tooltip text. An embedded image that does not follow the file is described by
    ''' its size alone. Otherwise the text shows the file name and size, or a missing-file message
    ''' when no image is loaded and the path does not exist. Example: a loaded 640×480 photo.png
    ''' reads "photo.png (640 × 480)".
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription As String
      Get

        ' Local image stored in the file.
        If ImageSaveInFile AndAlso Not ImageAutoUpdate Then

          If (Image Is Nothing) Then
            Return "No image"
          Else
            Return String.Format("Local image ({0} × {1})", Image.Width, Image.Height)
          End If

        End If

        ' Autoupdating from file.
        If (Image Is Nothing) Then
          ' File.Exists returns False for a null or empty path, so an unset path also produces the
          ' missing-file message.
          If Not System.IO.File.Exists(ImageFilePath) Then
            Return "Missing image file:" & Environment.NewLine & ImageFilePath
          Else
            Return "No image"
          End If
        Else
          Return String.Format("{0} ({1} × {2})", System.IO.Path.GetFileName(ImageFilePath), Image.Width, Image.Height)
        End If

      End Get
    End Property

    ''' <summary>
    ''' Builds the help page content from plain strings assembled here; the two remarks follow the
    ''' main description.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
      html.Title = "Image sampler"
      html.Description = "The image sampler object allows you to evaluate pixel data stored in image files. " &
                         "You can instantiate an Image Sampler simply by dragging an image file from Windows Explorer onto a Grasshopper canvas. " &
                         "If you want to change the referenced file path, you can do so via the menu or the Image Sampler Settings dialog. " &
                         "The Image Sampler object has several options that pertain to the sampling algorithm, they can all be set via the context " &
                         "menu or the aforementioned Settings dialog: <BR><BR>" & Environment.NewLine & "<dl>" & Environment.NewLine & _
                         "<dt>Interpolate</dt>" & Environment.NewLine & _
                         "<dd>If Interpolate is enabled, then images are sampled using floating point pixel " & _
                         "coordinates. Values in between pixels are blended linearly.</dd>" & Environment.NewLine & _
                         "<dt>Clamp</dt>" & Environment.NewLine & _
                         "<dd>This option results in completely transparent colours when the image is sampled beyond the bounds.</dd>" & Environment.NewLine & _
                         "<dt>Tile</dt>" & Environment.NewLine & _
                         "<dd>This option will repeat the image ad infinitum in all directions.</dd>" & Environment.NewLine & _
                         "<dt>Flip</dt>" & Environment.NewLine & _
                         "<dd>This option will repeat <b>and</b> mirror the image ad infinitum in all directions.</dd>" & Environment.NewLine & _
                         "<dt>X and Y domains</dt>" & Environment.NewLine & _
                         "<dd>Defines the sampling range in both directions. By default the sampling range " & _
                         "is {0.0 to 1.0} in both x and y. <BR><BR>" & Environment.NewLine & _
                         "The preview image on the Image Sampler object will be degraded if the source file " & _
                         "contains more than 40,000 pixels. This sampling algorithm always operates on the " & _
                         "original data."

      html.ContactURI = "https://forum.example/"

      html.AddRemark("By default, the Image Sampler will update whenever the source image changes. You can disable this " &
                     "auto-update feature through the Settings dialog.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)

      html.AddRemark("You have to supply point coordinates in order to sample colours from the image. The z-coordinate of " &
                     "input points is ignored.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)


      Return html.HtmlFormat()

    End Function

#End Region

#Region " Settings "

    ' Stores and manages output image.

#Region " Members "

    ''' <summary>
    ''' Decides whether Write embeds the decoded pixels in the document; together with
    ''' ImageAutoUpdate it also decides how InstanceDescription presents the image.
    ''' </summary>
    Public Property ImageSaveInFile() As Boolean
      Get
        Return m_saveInFile
      End Get
      Set(ByVal value As Boolean)
        m_saveInFile = value
      End Set
    End Property
    ''' <summary>
    ''' Setting the path always rebuilds the watcher but does not reload the image, so callers
    ''' follow up with ReloadImage.
    ''' </summary>
    Public Property ImageFilePath() As String
      Get
        Return m_filePath
      End Get
      Set(ByVal value As String)
        m_filePath = value
        UpdateWatcher()
      End Set
    End Property
    ''' <summary>
    ''' Turning auto-update on or off takes effect immediately through the watcher rebuild.
    ''' </summary>
    Public Property ImageAutoUpdate() As Boolean
      Get
        Return m_autoUpdate
      End Get
      Set(ByVal value As Boolean)
        m_autoUpdate = value
        UpdateWatcher()
      End Set
    End Property
    ''' <summary>
    ''' Lets outside code see whether a sampling pass currently holds the bitmap.
    ''' </summary>
    Public ReadOnly Property ImageBitsLocked() As Boolean
      Get
        Return m_bitsLocked
      End Get
    End Property

    ''' <summary>
    ''' Depends on both ImageAutoUpdate and ImageFilePath
    ''' </summary>
    ''' <remarks>Call after setting either property</remarks>
    Private Sub UpdateWatcher()

      ' Always disposes the existing watcher first, so at most one watcher exists and a path
      ' change never leaves the old file watched. A new watcher is created only when auto-update
      ' is on and the path is not blank.
      If m_fileWatcher IsNot Nothing Then
        m_fileWatcher.Dispose()
        m_fileWatcher = Nothing
      End If

      If Me.ImageAutoUpdate AndAlso Not String.IsNullOrWhiteSpace(Me.ImageFilePath) Then
        Try
          m_fileWatcher = GH_FileWatcher.CreateFileWatcher(Me.ImageFilePath, GH_FileWatcherEvents.All, AddressOf FileChanged)
          ' The TimeSpan constructor counts 100-nanosecond ticks, and 25 * 1000 * 100 is 2,500,000
          ' ticks.
          m_fileWatcher.Buffer = New TimeSpan(25 * 1000 * 100) ' 250ms
        Catch ex As Exception
          ' A failure to watch is traced but not rethrown; the image still loads, just without
          ' automatic reloads.
          Tracing.Assert(New Guid("{2DBEF635-BFBB-4539-B36C-FF1AE03621CF}"), "Something went wrong with while accessing the image via the Windows File System. The image will not autoupdate.", ex)
          If m_fileWatcher IsNot Nothing Then
            m_fileWatcher.Dispose()
            m_fileWatcher = Nothing
          End If
        End Try
      End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Callback from the watcher. If auto-update was switched off after the watcher was created,
    ''' rebuilding disposes this watcher and creates none.
    ''' </summary>
    Private Sub FileChanged(filePath As String)
      If ImageAutoUpdate Then
        ' File has changed.
        ReloadImage()
        ExpireSolution(True)
      Else
        Me.UpdateWatcher()
      End If
    End Sub

    ''' <summary>
    ''' Returns Nothing while a sampling pass holds the bitmap, so Write, DisplayImage and
    ''' CreateDisplayImage treat the image as absent during that time.
    ''' </summary>
    Public ReadOnly Property Image() As System.Drawing.Bitmap
      Get
        If m_bitsLocked Then Return Nothing
        Return m_image
      End Get
    End Property
    ''' <summary>
    ''' Builds the thumbnail lazily on the first request after it was discarded, and returns Nothing
    ''' when there is no image or while locked. If building fails, m_thumb stays Nothing and the
    ''' next call tries again.
    ''' </summary>
    Public ReadOnly Property DisplayImage() As System.Drawing.Bitmap
      Get

        If Me.Image Is Nothing Then Return Nothing
        If (m_thumb Is Nothing) Then CreateDisplayImage()
        Return m_thumb

      End Get
    End Property
    ''' <summary>
    ''' These four setters only store the value. Unlike the menu handlers, they record no undo,
    ''' rebuild no thumbnail and do not expire the solution, so the caller must do that, as
    ''' DisplaySettings does after the dialog closes.
    ''' </summary>
    Public Property SamplerWrapMode() As System.Drawing.Drawing2D.WrapMode
      Get
        Return Me.m_samplingWrapping
      End Get
      Set(value As System.Drawing.Drawing2D.WrapMode)
        Me.m_samplingWrapping = value
      End Set
    End Property
    ''' <summary>
    ''' The interval pair that maps point coordinates to pixels; the default is 0 to 1 on both axes.
    ''' </summary>
    Public Property SamplerDomain() As UVInterval
      Get
        Return Me.m_samplingIntervals
      End Get
      Set(value As UVInterval)
        Me.m_samplingIntervals = value
      End Set
    End Property
    Public Property SamplerFilter() As GH_SamplingFilter
      Get
        Return Me.m_samplingFilter
      End Get
      Set(value As GH_SamplingFilter)
        Me.m_samplingFilter = value
      End Set
    End Property
    Public Property SamplerInterpolate() As Boolean
      Get
        Return Me.m_samplingInterpolation
      End Get
      Set(value As Boolean)
        Me.m_samplingInterpolation = value
      End Set
    End Property
    ''' <summary>
    ''' Loads the file at ImageFilePath into m_image and discards the thumbnail. A blank path
    ''' returns silently, and a missing file adds a runtime error and keeps the current image. The
    ''' SHA-256 digest of the bytes, cut to 16 bytes to form a Guid, is compared with m_hash:
    ''' unchanged content returns without decoding, so repeated reload calls are cheap. m_hash is
    ''' reset on failures so the next attempt is not skipped.
    ''' </summary>
    Friend Sub ReloadImage()

      If String.IsNullOrWhiteSpace(Me.ImageFilePath) Then Return

      Try
        If Not System.IO.File.Exists(Me.ImageFilePath) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Image does not exist: ({0})", ImageFilePath))
          Return

        End If

      Catch ex As Exception
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("File does not exist: ({0})", ImageFilePath))
        Return
      End Try

      ' Read file.
      Dim data() As Byte = Nothing
      Try
        data = File.ReadAllBytes(ImageFilePath)
        Dim digest As Byte() = SHA256.Create().ComputeHash(data)
        ' The Guid constructor needs exactly 16 bytes, so only the first half of the 32-byte
        ' digest is kept.
        Array.Resize(digest, 16)

        Dim id As New Guid(digest)
        ' Identical content returns here even if the file was touched, leaving m_image and m_thumb
        ' as they are.
        If (id = m_hash) Then Return
        m_hash = id

      Catch ex As Exception
        m_hash = Guid.Empty
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Could not create image file MD5 checksum ({0})", ImageFilePath))
        Return
      End Try

      If (data IsNot Nothing) Then
        Try

          ' A Bitmap created from a stream keeps reading from that stream, so the pixels are
          ' copied into a fresh bitmap that owns its memory; both the decoded bitmap and the
          ' stream can then be released.
          Dim stream As New MemoryStream(data)
          Dim bmp As New Bitmap(stream)
          data = Nothing

          ' The old image and thumbnail are disposed only after the new bytes decode, so a file
          ' that fails to decode leaves the previous image in place.
          If (m_image IsNot Nothing) Then
            m_image.Dispose()
            m_image = Nothing
          End If
          If (m_thumb IsNot Nothing) Then
            m_thumb.Dispose()
            m_thumb = Nothing
          End If

          ' Every loaded image becomes 32-bit ARGB whatever its source format, giving the memory
          ' bitmap and the preview filters a single pixel layout.
          m_image = New Bitmap(bmp.Width, bmp.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)

          Using G As Graphics = Graphics.FromImage(m_image)
            ' Nearest-neighbour drawing at the same size copies pixels without smoothing.
            G.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            G.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)
          End Using
          bmp.Dispose()
          bmp = Nothing
          stream.Close()
          stream.Dispose()
          stream = Nothing

        Catch ex As Exception
          ' Clearing the hash lets a later reload of the same bytes try again instead of returning
          ' early.
          m_hash = Guid.Empty

          Dim err As String = String.Format("Image file: {0} could not be opened", ImageFilePath)
          Tracing.Assert(New Guid("{19682E44-145E-411d-8A3E-A403503B8A92}"), err)
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, err)
        End Try
      End If

    End Sub
    ''' <summary>
    ''' Rebuilds m_thumb from the current image and filter. Large images are scaled to roughly
    ''' 40,000 pixels: a 1000×400 image (400,000 pixels) gets scale 200 / √400000 ≈ 0.316, giving
    ''' 316×126. Each side is at least 10 pixels. Because the old thumbnail is disposed first, any
    ''' exception leaves m_thumb as Nothing.
    ''' </summary>
    Friend Sub CreateDisplayImage()

      Try
        If (m_thumb IsNot Nothing) Then
          m_thumb.Dispose()
          m_thumb = Nothing
        End If

        ' No thumbnail is built during sampling; DisplayImage rebuilds it lazily afterwards.
        If (m_bitsLocked) Then Return
        Dim img As Bitmap = Image
        If (img Is Nothing) Then Return

        Dim w As Integer = img.Width
        Dim h As Integer = img.Height
        Dim a As Long = w * h

        Dim scale As Double = 1.0
        ' Images of 40,000 pixels or fewer keep their size; 200×200 is exactly at the limit.
        If (a > 40000) Then
          scale = 200.0 / System.Math.Sqrt(a)
        End If

        Dim rw As Integer = CInt(scale * w)
        Dim rh As Integer = CInt(scale * h)
        ' The 10-pixel floor matters for very thin images: 8000×10 scales to about 5657×7, which
        ' is raised to 5657×10.
        rw = Math.Max(rw, 10)
        rh = Math.Max(rh, 10)

        Dim rc As New Bitmap(rw, rh, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Using G As Graphics = Graphics.FromImage(rc)
          G.DrawImage(img, 0, 0, rw, rh)
        End Using

        ' Each channel filter forces alpha to 255 so transparent regions still show, then zeroes
        ' or remaps the other channels so the preview shows what that filter samples. The colour
        ' filter leaves the thumbnail as drawn.
        Select Case Me.m_samplingFilter

          Case GH_SamplingFilter.R
            Dim gh_mbmp As New GH_MemoryBitmap(rc)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.A, 255)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.G, 0)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.B, 0)
            gh_mbmp.Release(True)

          Case GH_SamplingFilter.G
            Dim gh_mbmp As New GH_MemoryBitmap(rc)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.A, 255)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.R, 0)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.B, 0)
            gh_mbmp.Release(True)

          Case GH_SamplingFilter.B
            Dim gh_mbmp As New GH_MemoryBitmap(rc)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.A, 255)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.R, 0)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.G, 0)
            gh_mbmp.Release(True)

          ' The alpha preview copies alpha into R, G and B to show transparency as grey levels;
          ' without an alpha channel, RGB is set to 255 instead.
          Case GH_SamplingFilter.A
            Dim gh_mbmp As New GH_MemoryBitmap(rc)
            If (gh_mbmp.HasAlphaChannel()) Then
              gh_mbmp.CopyChannel(GH_BitmapChannel.A, GH_BitmapChannel.R)
              gh_mbmp.CopyChannel(GH_BitmapChannel.A, GH_BitmapChannel.G)
              gh_mbmp.CopyChannel(GH_BitmapChannel.A, GH_BitmapChannel.B)
              gh_mbmp.Filter_Equalize(GH_BitmapChannel.A, 255)
            Else
              gh_mbmp.Filter_Equalize(GH_BitmapChannel.RGB, 255)
            End If
            gh_mbmp.Release(True)

          Case GH_SamplingFilter.hue
            Dim gh_mbmp As New GH_MemoryBitmap(rc)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.A, 255)
            gh_mbmp.Filter_SpectrumScale()
            gh_mbmp.Release(True)

          Case GH_SamplingFilter.sat
            Dim gh_mbmp As New GH_MemoryBitmap(rc)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.A, 255)
            gh_mbmp.Filter_SatScale()
            gh_mbmp.Release(True)

          Case GH_SamplingFilter.val
            Dim gh_mbmp As New GH_MemoryBitmap(rc)
            gh_mbmp.Filter_Equalize(GH_BitmapChannel.A, 255)
            gh_mbmp.Filter_GreyScale()
            gh_mbmp.Release(True)

          Case Else

        End Select

        ' Plugged Thumb.
        m_thumb = rc
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Opens the settings dialog modally. An undo record is taken before it opens so all dialog
    ''' changes undo together; on cancel that record is removed and the dialog reverts its changes.
    ''' Either way the image is reloaded (returning early if the content is unchanged), the
    ''' thumbnail and watcher are rebuilt and the solution expires, because the dialog may have
    ''' changed the path, auto-update or filter.
    ''' </summary>
    Public Sub DisplaySettings()
      'Store a Record of the undo event so, if we cancel...we can remove that record.

      Call TriggerAutoSave()
      Dim rh As Guid = RecordUndoEvent("Image Sampler settings")

      Dim dialog As New GUI.GH_ImageSamplerSettingsDialog
      dialog.Sampler = Me
      GUI.GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)

      Select Case dialog.ShowDialog(Instances.DocumentEditor)
        Case DialogResult.OK
          dialog.ApplySettings()
        Case Else
          ' OnPingDocument can return Nothing when the object is not in a document, and then no
          ' record is removed.
          Dim doc As GH_Document = OnPingDocument()
          If (doc IsNot Nothing) Then
            doc.UndoServer.RemoveRecord(rh)
          End If

          dialog.RevertSettings()
      End Select
      dialog.Dispose()

      ReloadImage()
      CreateDisplayImage()
      UpdateWatcher()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Fixed identifier that saved documents use to recognise this object type, so it must not
    ''' change.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{D69A3494-785B-4beb-969B-D2373F65ABFD}")
      End Get
    End Property

#End Region

#Region "Settings data members"

    ''' <summary>
    ''' Empty by default for new objects, but Read sets it to Nothing until a stored path is found.
    ''' </summary>
    Private m_filePath As String = String.Empty
    Private m_fileWatcher As GH_FileWatcher
    ''' <summary>
    ''' Reset to Guid.Empty whenever loading fails or a document is read, so the comparison in
    ''' ReloadImage does not skip the next load.
    ''' </summary>
    Private m_hash As Guid = Guid.Empty
    Private m_image As Bitmap
    ''' <summary>
    ''' Derived from m_image; disposed and rebuilt whenever the image or the filter changes.
    ''' </summary>
    Private m_thumb As Bitmap
    ''' <summary>
    ''' True for new objects, but Read starts from False, so a document without the SaveInFile entry
    ''' does not embed pixels on the next save.
    ''' </summary>
    Private m_saveInFile As Boolean = True
    Private m_autoUpdate As Boolean = True
    ''' <summary>
    ''' True only inside the sampling pass, where it gates the Image property and re-entrant
    ''' sampling.
    ''' </summary>
    Private m_bitsLocked As Boolean = False
    Private m_samplingFilter As GH_SamplingFilter = GH_SamplingFilter.col
    ''' <summary>
    ''' Tile is the default for new objects and the value Read falls back to.
    ''' </summary>
    Private m_samplingWrapping As System.Drawing.Drawing2D.WrapMode = Drawing.Drawing2D.WrapMode.Tile
    Private m_samplingIntervals As UVInterval = New UVInterval(New Interval(0.0, 1.0), New Interval(0.0, 1.0))
    Private m_samplingInterpolation As Boolean = False

#End Region

#End Region

#Region " IO "

    ''' <summary>
    ''' Stores the path twice: as plain text, and through SetPath relative to the archive location
    ''' when the archive has one, which gives Read several candidate locations. Wrap modes other
    ''' than Clamp, Tile and TileFlipXY write no Wrap entry, and the none filter is stored as
    ''' Colour. Pixels are embedded only when ImageSaveInFile is on and an image is available.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      Dim safePath As String = Me.ImageFilePath
      ' A null or whitespace path is stored as an empty string.
      If String.IsNullOrWhiteSpace(safePath) Then safePath = String.Empty

      writer.SetString("FilePath", safePath)

      Dim arch As String = writer.ArchiveLocation
      If Not String.IsNullOrWhiteSpace(arch) Then
        writer.SetPath("ImagePath", Me.ImageFilePath, arch)
      End If

      writer.SetBoolean("SaveInFile", Me.ImageSaveInFile)
      writer.SetBoolean("AutoUpdate", m_autoUpdate)
      writer.SetBoolean("Interpolate", m_samplingInterpolation)

      Select Case m_samplingWrapping
        Case Drawing2D.WrapMode.Clamp : writer.SetInt32("Wrap", 0)
        Case Drawing2D.WrapMode.Tile : writer.SetInt32("Wrap", 1)
        Case Drawing2D.WrapMode.TileFlipXY : writer.SetInt32("Wrap", 2)
      End Select

      writer.SetDouble("Umin", m_samplingIntervals.U.Min)
      writer.SetDouble("Umax", m_samplingIntervals.U.Max)
      writer.SetDouble("Vmin", m_samplingIntervals.V.Min)
      writer.SetDouble("Vmax", m_samplingIntervals.V.Max)

      Select Case m_samplingFilter
        Case GH_SamplingFilter.R : writer.SetString("Filter", "Red")
        Case GH_SamplingFilter.G : writer.SetString("Filter", "Green")
        Case GH_SamplingFilter.B : writer.SetString("Filter", "Blue")
        Case GH_SamplingFilter.A : writer.SetString("Filter", "Alpha")
        Case GH_SamplingFilter.hue : writer.SetString("Filter", "Hue")
        Case GH_SamplingFilter.val : writer.SetString("Filter", "Value")
        Case GH_SamplingFilter.sat : writer.SetString("Filter", "Saturation")
        Case Else : writer.SetString("Filter", "Colour")
      End Select

      If Me.ImageSaveInFile Then
        ' While a sampling pass holds the lock, Image is Nothing and no pixels are written.
        If Me.Image IsNot Nothing AndAlso Me.Image IsNot Nothing Then
          writer.SetDrawingBitmap("LocalImage", Me.Image)
        End If
      End If

      ' The base class writes the common parameter data after the sampler's own entries.
      Return MyBase.Write(writer)

    End Function
    ''' <summary>
    ''' Resets everything to defaults before reading, so entries missing from the archive keep
    ''' default values. The path comes from the ImagePath candidates (the first existing file wins)
    ''' or from FilePath, with RelativeFilePath beside the archive as a fallback when that file is
    ''' missing. The file is then reloaded, and if no image results the embedded LocalImage is used,
    ''' so a document still samples when its source file is gone.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      ' Reset to default if something goes wrong.
      If (m_image IsNot Nothing) Then
        m_image.Dispose()
        m_image = Nothing
      End If
      If (m_thumb IsNot Nothing) Then
        m_thumb.Dispose()
        m_thumb = Nothing
      End If

      ' Disposed here; a new watcher is created once a path has been read.
      If m_fileWatcher IsNot Nothing Then m_fileWatcher.Dispose()
      m_fileWatcher = Nothing

      m_bitsLocked = False
      ' Forces ReloadImage to decode even if the same file was loaded before.
      m_hash = Guid.Empty
      ' Nothing until a path is read; File.Exists(Nothing) is False, so the relative-path fallback
      ' below still runs.
      m_filePath = Nothing

      m_autoUpdate = True
      m_saveInFile = False

      m_samplingInterpolation = False
      m_samplingWrapping = Drawing2D.WrapMode.Tile
      m_samplingFilter = GH_SamplingFilter.col

      Dim uMin As Double = 0.0
      Dim vMin As Double = 0.0
      ' w and h receive the stored Umax and Vmax and become the interval ends; an archive without
      ' these entries keeps 0 to 1.
      Dim w As Double = 1.0
      Dim h As Double = 1.0

      If reader.ItemExists("ImagePath") Then
        Dim paths() As String = reader.GetPath("ImagePath", reader.ArchiveLocation)
        ' If no candidate exists on disk, m_filePath stays Nothing.
        If paths IsNot Nothing Then
          For Each path As String In paths
            If IO.File.Exists(path) Then
              m_filePath = path
              Exit For
            End If
          Next
        End If
      Else
        reader.TryGetString("FilePath", m_filePath)
      End If
      ' The watcher is rebuilt once for whichever path was read. Auto-update is still on at this
      ' point, because the stored AutoUpdate flag is read only below.
      UpdateWatcher()

      ' Set simple properties.
      reader.TryGetBoolean("SaveInFile", m_saveInFile)
      ' If this reads False, the watcher built above stays in place until FileChanged or another
      ' UpdateWatcher call discards it.
      reader.TryGetBoolean("AutoUpdate", m_autoUpdate)
      reader.TryGetBoolean("Interpolate", m_samplingInterpolation)

      reader.TryGetDouble("Umin", uMin)
      reader.TryGetDouble("Umax", w)
      reader.TryGetDouble("Vmin", vMin)
      reader.TryGetDouble("Vmax", h)
      m_samplingIntervals.U = New Interval(uMin, w)
      m_samplingIntervals.V = New Interval(vMin, h)

      ' An unknown Wrap number keeps Tile and adds a warning to the reader.
      If reader.ItemExists("Wrap") Then
        Select Case reader.GetInt32("Wrap")
          Case 0 : m_samplingWrapping = Drawing2D.WrapMode.Clamp
          Case 1 : m_samplingWrapping = Drawing2D.WrapMode.Tile
          Case 2 : m_samplingWrapping = Drawing2D.WrapMode.TileFlipXY
          Case Else
            reader.AddMessage("Unknown Image-Wrap flag encountered. Reverting to default setting", GH_IO.Serialization.GH_Message_Type.warning)
        End Select
      End If
      If reader.ItemExists("Filter") Then
        ' Matching is case-insensitive and accepts full names and one-letter abbreviations;
        ' anything else keeps the colour filter and adds a warning.
        Select Case reader.GetString("Filter").ToUpperInvariant()
          Case "COLOUR", "COLOR", "C" : m_samplingFilter = GH_SamplingFilter.col
          Case "RED", "R" : m_samplingFilter = GH_SamplingFilter.R
          Case "GREEN", "G" : m_samplingFilter = GH_SamplingFilter.G
          Case "BLUE", "B" : m_samplingFilter = GH_SamplingFilter.B
          Case "ALPHA", "A" : m_samplingFilter = GH_SamplingFilter.A
          Case "HUE", "H" : m_samplingFilter = GH_SamplingFilter.hue
          Case "SAT", "S", "SATURATION" : m_samplingFilter = GH_SamplingFilter.sat
          Case "VAL", "V", "VALUE", "BRIGHTNESS" : m_samplingFilter = GH_SamplingFilter.val
          Case Else
            reader.AddMessage("Unknown Image-Filter flag encountered. Reverting to default setting", GH_IO.Serialization.GH_Message_Type.warning)
        End Select
      End If

      Try
        ' Fallback when the stored absolute path is missing: RelativeFilePath is resolved against
        ' the archive's folder. Any exception here is swallowed and the path stays as read.
        If Not System.IO.File.Exists(Me.m_filePath) Then
          If reader.ItemExists("RelativeFilePath") Then
            Dim relPath As String = reader.GetString("RelativeFilePath")
            relPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(reader.Archive.Path), relPath)
            relPath = System.IO.Path.GetFullPath(relPath)

            ' Going through the property rebuilds the watcher, now with the stored auto-update
            ' flag.
            Me.ImageFilePath = relPath

          End If
        End If

      Catch ex As Exception

      End Try

      ' Reload image.
      Try
        ' ReloadImage reports its own errors as runtime messages; this Try only stops unexpected
        ' exceptions from aborting Read.
        ReloadImage()
      Catch ex As Exception

      End Try

      Try
        ' Embedded pixels are used only when the file supplied no image, so a file on disk takes
        ' priority over the stored copy; the thumbnail is built later by DisplayImage.
        If (m_image Is Nothing) Then
          If reader.ItemExists("LocalImage") Then
            m_image = reader.GetDrawingBitmap("LocalImage")
          End If
        End If
      Catch ex2 As Exception

      End Try

      ' Base parameter data is read last, after the sampler state has been restored.
      Return MyBase.Read(reader)

    End Function

#End Region

#Region " Drag and Dropn "

    ''' <summary>
    ''' Case-insensitive match on the same extensions the browse dialog offers.
    ''' </summary>
    Public Function AcceptableFile(path As String) As Boolean Implements GUI.IGH_FileDropTarget.AcceptableFile
      Dim ext As String = IO.Path.GetExtension(path)
      If ext.Equals(".bmp", StringComparison.OrdinalIgnoreCase) Then Return True
      If ext.Equals(".gif", StringComparison.OrdinalIgnoreCase) Then Return True
      If ext.Equals(".png", StringComparison.OrdinalIgnoreCase) Then Return True
      If ext.Equals(".jpg", StringComparison.OrdinalIgnoreCase) Then Return True
      If ext.Equals(".jpeg", StringComparison.OrdinalIgnoreCase) Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Unlike the browse menu, a drop records no undo event. It always reports the drop as handled,
    ''' even when the file fails to load, in which case ReloadImage adds a runtime error.
    ''' </summary>
    Public Function HandleDrop(path As String, mouse_pt As Drawing.PointF) As Boolean Implements GUI.IGH_FileDropTarget.HandleDrop
      Me.ImageFilePath = path
      Me.ReloadImage()

      Me.ExpireSolution(True)
      Return True
    End Function

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Reciprocal constants let channel and hue scaling multiply instead of divide on every sample.
    ''' </summary>
    Private Const OneOver255 As Double = 1.0 / 255
    Private Const OneOver360 As Double = 1.0 / 360

#End Region

  End Class

End Namespace
