' Turns a bitmap file into a Grasshopper parameter that samples colours at 2D coordinates taken
' from upstream points, vectors or anything castable to a point. ReloadImage reads the file,
' fingerprints its bytes and keeps a 32-bit ARGB copy in m_image, while CreateDisplayImage builds
' a smaller filtered thumbnail for the canvas. During a solution, CollectSamples gathers
' coordinates from every source and CollectVolatileData_FromSources maps them through the sampling
' domain onto pixels, emitting a colour or a single channel per point. A file watcher, the context
' menu, the settings dialog, file drops and Read all change the same fields and then reload,
' rebuild the thumbnail or expire the solution. The m_bitsLocked flag hides the image while
' sampling runs, so Image, DisplayImage and CreateDisplayImage must not be relied on during that
' time.
Imports System.IO
Imports System.Security.Cryptography

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports GH_Util.Prime

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Represents a Grasshopper Image sampler parameter.
  ''' </summary>
  Public Class GH_ImageSampler
    Inherits GH_Param(Of IGH_Goo)
    Implements IGH_FileDropTarget

    ''' <summary>
    ''' Channel bytes and hue degrees are multiplied by these reciprocals to scale them to 0..1,
    ''' e.g. a red byte of 128 becomes 128 × (1/255) ≈ 0.502 and a hue of 180° becomes 0.5.
    ''' </summary>
    Friend Const OneOver255 As Double = 1.0 / 255.0
    Friend Const OneOver360 As Double = 1.0 / 360.0

#Region "Construction"
    ''' <summary>
    ''' The parameterless constructor leaves the file path empty, so no image is loaded until a path
    ''' is set through the menu, a drop, the settings dialog or Read.
    ''' </summary>
    Sub New()
      MyBase.New(New GH_InstanceDescription("图像采样器", "Image", "提供图像(位图)采样例程.", "Params", "Input"))
    End Sub

    ''' <summary>
    ''' Create a new GH_ImageSampler, that references a physical
    ''' file on disk to obtain an Image.
    ''' </summary>
    ''' <param name="initial_image"></param>
    Sub New(ByVal initial_image As String)
      ' Chains to the default constructor so the instance description is set before the path
      ' setter creates the file watcher and ReloadImage decodes the file.
      Me.New()
      ImageFilePath = initial_image
      ReloadImage()
    End Sub

    ''' <summary>
    ''' Creates a new instance of a GH_ImageSamplerAttributes object.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      ' The attributes object supplies the canvas drawing for this parameter, which shows the
      ' thumbnail from DisplayImage.
      m_attributes = New GH_ImageSamplerAttributes(Me)
    End Sub
#End Region

#Region "Inherited Fields and Properties"
    ''' <summary>
    ''' Image samplers are best used as floating parameters.
    ''' </summary>
    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        ' A floating kind lets the sampler sit on the canvas as a standalone object with its own
        ' sources.
        Return GH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' Type this parameter as "Sample" in the UI.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Sample"
      End Get
    End Property

    ''' <summary>
    ''' Gathers input data and computes background image sampling.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Output is emptied first, so every early return below leaves the parameter with no data
      ' rather than stale samples.
      VolatileData.Clear()

      '1. If our bits are locked, we cannot collect data, there is a long running
      '   calculation in progress. There is no need to continue however, we
      '   should already know that something has changed so there is no need to do 
      '   this twice.
      If (SourceCount = 0) Then Return
      ' A set lock means sampling is already under way higher in the call stack; returning here
      ' stops the source collection from re-entering the sampler.
      If (m_bitsLocked) Then Return

      '2. If we don't have Bitmap data at this point, the user must like aardvarks.
      If (Image Is Nothing) Then ReloadImage()
      ' The bitmap must be fetched before the lock is set further down, because the Image property
      ' returns Nothing while the bits are locked.
      Dim bmp As Bitmap = Image
      If (bmp Is Nothing) Then Return

      '3. Collect input data, if we don't have anything there is no need to
      '   continue, any of this!
      Dim points As DataTree(Of Point2d) = CollectSamples()
      ' Only the branch count is tested; a tree with empty branches still continues so those paths
      ' can be reproduced in the output.
      If (points.BranchCount = 0) Then Return

      '4. If we're still here, we're going to have to do some work.
      'Lock our bits so no recursive collection can take place.
      m_bitsLocked = True
      ' The pixel wrapper is created with the current wrap mode, so wrapping is applied inside
      ' each Sample call rather than in this loop.
      Dim bmpPixels As New GH_MemoryBitmap(bmp, m_samplingWrapping)

      ' The Finally block releases the pixel wrapper and clears the lock even when sampling
      ' throws, otherwise later solutions would see a locked image and produce nothing.
      Try
        'Prepare global variables
        Dim col As Color = Color.Transparent
        ' Pixel indices run from 0 to Width-1 and 0 to Height-1, so the domain's maximum maps onto
        ' the last pixel rather than one past it.
        Dim wMax As Integer = bmp.Width - 1
        Dim hMax As Integer = bmp.Height - 1
        ' The reciprocals of the domain lengths are computed once so each point costs a
        ' multiplication instead of a division.
        Dim uSmpInv As Double = 1 / m_samplingIntervals.U.Length
        Dim vSmpInv As Double = 1 / m_samplingIntervals.V.Length

        'Start sampling
        For i As Integer = 0 To points.BranchCount - 1

          'Remember branch path
          Dim path As GH_Path = points.Paths(i)
          Dim pps As List(Of Point2d) = points.Branches(i)

          ' An empty input branch still registers its path, so the output tree keeps the same
          ' branch structure as the input.
          If (pps.Count = 0) Then
            m_data.EnsurePath(points.Paths(i))
          Else

            For j As Integer = 0 To pps.Count - 1

              ' Invalid points, including those CollectSamples marks as Point2d.Unset, append a
              ' null entry so output indices stay aligned with input indices.
              If (Not pps(j).IsValid) Then
                m_data.Append(Nothing, path)
              Else

                'Calculate sample point.
                'Use doubles at first.
                Dim U As Double = (pps(j).X - m_samplingIntervals.U.Min) * uSmpInv
                Dim V As Double = (pps(j).Y - m_samplingIntervals.V.Min) * vSmpInv
                ' Scales to pixel space; for a 101 × 51 bitmap, U = 0.25 becomes 25.
                U *= wMax
                ' V is flipped so a domain value of 0 lands on the bottom row and 1 on the top
                ' row; on the same 51-pixel-high bitmap V = 0.2 becomes 50 - 10 = 40.
                V = hMax - V * hMax

                ' Interpolation passes the fractional coordinates to the Double overload of
                ' Sample, while the other branch snaps to a single pixel first.
                If (SamplerInterpolate) Then
                  'Use the interpolated code.
                  If (Not bmpPixels.Sample(U, V, col)) Then
                    col = Color.Transparent
                  End If
                Else
                  'Convert points to integers using rounding.
                  Dim px As Integer = Convert.ToInt32(U)
                  Dim py As Integer = Convert.ToInt32(V)
                  If (Not bmpPixels.Sample(px, py, col)) Then
                    col = Color.Transparent
                  End If
                End If

                ' With the none filter nothing is appended for valid points, so those branches end
                ' up holding only the nulls from invalid points.
                Select Case m_samplingFilter
                  Case GH_SamplingFilter.none
                    'No data special behaviour requested
                  Case GH_SamplingFilter.col
                    ' When Sample reports failure the colour has already been reset to
                    ' transparent, so the A filter yields 0 for such points.
                    m_data.Append(New GH_Colour(col), path)
                  Case GH_SamplingFilter.R
                    ' Each channel filter emits a GH_Number in 0..1 instead of a colour.
                    m_data.Append(New GH_Number(col.R * OneOver255), path)
                  Case GH_SamplingFilter.G
                    m_data.Append(New GH_Number(col.G * OneOver255), path)
                  Case GH_SamplingFilter.B
                    m_data.Append(New GH_Number(col.B * OneOver255), path)
                  Case GH_SamplingFilter.A
                    m_data.Append(New GH_Number(col.A * OneOver255), path)
                  Case GH_SamplingFilter.hue
                    ' GetHue returns degrees in 0..360, so multiplying by 1/360 maps it onto 0..1
                    ' like the other channels.
                    m_data.Append(New GH_Number(col.GetHue * OneOver360), path)
                  Case GH_SamplingFilter.sat
                    ' GetSaturation and GetBrightness already return 0..1, so they are emitted
                    ' without scaling.
                    m_data.Append(New GH_Number(col.GetSaturation), path)
                  Case GH_SamplingFilter.val
                    m_data.Append(New GH_Number(col.GetBrightness), path)
                End Select
              End If
            Next
          End If
        Next

      Finally
        'Cleanup
        If (bmpPixels IsNot Nothing) Then
          ' False is passed here because the pixels were only read; the thumbnail filters pass
          ' True after they have written pixels.
          bmpPixels.Release(False)
          bmpPixels = Nothing
        End If
        ' Clearing the lock makes Image visible again, so DisplayImage, Write and the next
        ' solution can use the bitmap.
        m_bitsLocked = False 'reverse effect from short circuit.
      End Try

      'This last task is optional but cheap.
      m_data.TrimExcess()
    End Sub

    ''' <summary>
    ''' Merges coordinates from all sources into one tree of 2D points, keeping each source branch
    ''' under its own path and keeping one entry per input item, with Point2d.Unset for anything
    ''' that is null, invalid or not convertible.
    ''' </summary>
    Private Function CollectSamples() As DataTree(Of Point2d)
      Dim tree As New DataTree(Of Point2d)

      ' Each source is asked to collect its data first, because its volatile data may not be ready
      ' when this parameter is solved.
      For Each source As IGH_Param In Sources
        source.CollectData()

        ' Sources that failed to reach the Collected or Computed phase are skipped entirely and
        ' contribute no branches.
        If (source.Phase <> GH_SolutionPhase.Collected AndAlso source.Phase <> GH_SolutionPhase.Computed) Then
          Continue For
        End If

        ' Point and vector structures are checked first because their items can be read directly
        ' without casting each item.
        If (TypeOf (source.VolatileData) Is GH_Structure(Of GH_Point)) Then
          Dim ptStructure As GH_Structure(Of GH_Point) = DirectCast(source.VolatileData, GH_Structure(Of GH_Point))
          For i As Integer = 0 To ptStructure.PathCount - 1
            Dim pb As New List(Of Point2d)
            For Each point As GH_Point In ptStructure.Branches(i)
              If (point Is Nothing OrElse Not point.IsValid) Then
                pb.Add(Point2d.Unset)
              Else
                ' Only X and Y are kept; the Z coordinate of every input point is dropped.
                pb.Add(New Point2d(point.Value.X, point.Value.Y))
              End If
            Next
            tree.AddRange(pb, ptStructure.Paths(i))
          Next
        ElseIf (TypeOf (source.VolatileData) Is GH_Structure(Of GH_Vector)) Then
          Dim vStructure As GH_Structure(Of GH_Vector) = DirectCast(source.VolatileData, GH_Structure(Of GH_Vector))
          For i As Integer = 0 To vStructure.PathCount - 1
            Dim pb As New List(Of Point2d)
            For Each vector As GH_Vector In vStructure.Branches(i)
              If (vector Is Nothing OrElse Not vector.IsValid) Then
                pb.Add(Point2d.Unset)
              Else
                pb.Add(New Point2d(vector.Value.X, vector.Value.Y))
              End If
            Next
            tree.AddRange(pb, vStructure.Paths(i))
          Next
        ElseIf (TypeOf (source.VolatileData) Is IGH_Structure) Then
          ' Any other structure is read item by item, and each item is tried as a GH_Point through
          ' CastFrom.
          For j As Integer = 0 To source.VolatileData.PathCount - 1
            Dim branch As IList = source.VolatileData.Branch(j)
            Dim pb As New List(Of Point2d)
            For Each item As IGH_Goo In branch
              Dim GPT As New GH_Point
              ' A fresh GH_Point is created per item so a failed cast cannot leave a value from
              ' the previous item.
              If GPT.CastFrom(item) Then
                pb.Add(New Point2d(GPT.Value.X, GPT.Value.Y))
              Else 'puts in an invalid point if the data cannot be cast to a GH_Point 
                ' An unset point keeps the branch length equal to the input branch length; the
                ' sampling loop turns it into a null output.
                pb.Add(Point2d.Unset)
              End If
            Next
            ' The branch keeps the path it had in the source structure, so output paths mirror
            ' input paths.
            tree.AddRange(pb, source.VolatileData.Path(j))
          Next
        End If
      Next

      Return tree
    End Function

#End Region

#Region "IGH_Objects"

    ''' <summary>
    ''' Image samplers are exposed in the tertiary section.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    ''' <summary>
    ''' Gets the representative 24x24 icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ImageSampler_24x24
      End Get
    End Property

    ''' <summary>
    ''' Icon does not include the circle.
    ''' </summary>
    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Add our own fields.
    ''' </summary>
    ''' <param name="menu"></param>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      ' The wrap and filter items are checkable and get their checked state from the current
      ' fields, so only the active wrap mode and filter show a tick.
      Menu_AppendItem(menu, "图像(&I)…", AddressOf Menu_BrowseForImageClicked)
      Menu_AppendSeparator(menu)
      Menu_AppendItem(menu, "不扩展(&C)", AddressOf Menu_ClampClicked, My.Resources.Res_ContextMenu.Sampling_Clamp_16x16, True, m_samplingWrapping = Drawing2D.WrapMode.Clamp)
      Menu_AppendItem(menu, "平铺(&T)", AddressOf Menu_TileClicked, My.Resources.Res_ContextMenu.Sampling_Tile_16x16, True, m_samplingWrapping = Drawing2D.WrapMode.Tile)
      Menu_AppendItem(menu, "翻转(&F)", AddressOf Menu_FlipClicked, My.Resources.Res_ContextMenu.Sampling_Flip_16x16, True, m_samplingWrapping = Drawing2D.WrapMode.TileFlipXY)
      Menu_AppendSeparator(menu)

      ' Filter choices go into a submenu of this item, while the interpolation toggle is appended
      ' back on the main menu.
      Dim parent_item As ToolStripMenuItem = Menu_AppendItem(menu, "过滤(&F)")
      Menu_AppendSeparator(menu)
      Menu_AppendItem(parent_item.DropDown, "色彩(&C)", AddressOf Menu_ColourFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Colour_16x16, True, m_samplingFilter = GH_SamplingFilter.col)
      Menu_AppendSeparator(parent_item.DropDown)
      Menu_AppendItem(parent_item.DropDown, "红(&R)", AddressOf Menu_RedFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Red_16x16, True, m_samplingFilter = GH_SamplingFilter.R)
      Menu_AppendItem(parent_item.DropDown, "绿(&G)", AddressOf Menu_GreenFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Green_16x16, True, m_samplingFilter = GH_SamplingFilter.G)
      Menu_AppendItem(parent_item.DropDown, "蓝(&B)", AddressOf Menu_BlueFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Blue_16x16, True, m_samplingFilter = GH_SamplingFilter.B)
      Menu_AppendItem(parent_item.DropDown, "Alpha(透明度)(&A)", AddressOf Menu_AlphaFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Alpha_16x16, True, m_samplingFilter = GH_SamplingFilter.A)
      Menu_AppendSeparator(parent_item.DropDown)
      Menu_AppendItem(parent_item.DropDown, "色调(&H)", AddressOf Menu_HueFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Hue_16x16, True, m_samplingFilter = GH_SamplingFilter.hue)
      Menu_AppendItem(parent_item.DropDown, "饱和度(&S)", AddressOf Menu_SatFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Saturation_16x16, True, m_samplingFilter = GH_SamplingFilter.sat)
      Menu_AppendItem(parent_item.DropDown, "值(明度)(&V)", AddressOf Menu_ValFilterClicked, My.Resources.Res_ContextMenu.Sample_Channel_Luminance_16x16, True, m_samplingFilter = GH_SamplingFilter.val)
      Menu_AppendItem(menu, "插值(&I)", AddressOf Menu_InterpolateClicked, True, m_samplingInterpolation)
      Menu_AppendSeparator(menu)
      Menu_AppendItem(menu, "设置(&S)…", AddressOf Menu_SettingsClicked)
      Menu_AppendSeparator(menu)

      ' The base items are appended last, after the sampler-specific ones.
      MyBase.AppendAdditionalMenuItems(menu)
    End Sub

    Private Sub Menu_BrowseForImageClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The dialog filter lists the same extensions that AcceptableFile allows for drag-and-drop.
      Dim ofd As New OpenFileDialog
      ofd.Title = "选取要采样的图像"
      ofd.Filter = "全部图像格式|*.bmp;*.png;*.gif;*.jpg;*.jpeg|" + _
                   "Windows位图(*.bmp)|*.bmp|" + _
                   "JPEG图像(*.jpg; *.jpeg)|*.jpg;*.jpeg|" + _
                   "便携网络图形(*.png)|*.png|" + _
                   "图形交互格式(*.gif)|*.gif"

      ' Cancelling the dialog returns before the undo record, so no undo entry or path change
      ' happens.
      Dim rc As DialogResult = ofd.ShowDialog(Instances.DocumentEditor)
      If (rc <> DialogResult.OK) Then Return

      ' The undo record is taken before the path changes so undoing restores the previous file.
      RecordUndoEvent("采样器文件")
      ImageFilePath = ofd.FileName
      ReloadImage()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_ClampClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Each wrap handler acts only when the mode actually changes, which avoids empty undo
      ' records; the thumbnail is not rebuilt because it does not depend on the wrap mode.
      If (Not m_samplingWrapping = Drawing2D.WrapMode.Clamp) Then
        RecordUndoEvent("采样器不扩展")
        m_samplingWrapping = Drawing2D.WrapMode.Clamp
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_TileClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingWrapping = Drawing2D.WrapMode.Tile) Then
        RecordUndoEvent("采样器平铺")
        m_samplingWrapping = Drawing2D.WrapMode.Tile
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_FlipClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingWrapping = Drawing2D.WrapMode.TileFlipXY) Then
        RecordUndoEvent("采样器翻转")
        m_samplingWrapping = Drawing2D.WrapMode.TileFlipXY
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Filter handlers rebuild the thumbnail before expiring, because the canvas preview is tinted
    ''' according to the selected filter.
    ''' </summary>
    Private Sub Menu_ColourFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.col) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.col
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_RedFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.R) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.R
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_GreenFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.G) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.G
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_BlueFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.B) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.B
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_AlphaFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.A) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.A
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_HueFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.hue) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.hue
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_SatFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.sat) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.sat
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_ValFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Not m_samplingFilter = GH_SamplingFilter.val) Then
        RecordUndoEvent("采样器过滤")
        m_samplingFilter = GH_SamplingFilter.val
        CreateDisplayImage()
        ExpireSolution(True)
      End If
    End Sub
    ''' <summary>
    ''' Unlike the wrap and filter handlers, this toggle always records an undo event and expires,
    ''' since every click changes the value.
    ''' </summary>
    Private Sub Menu_InterpolateClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("采样器插值")
      m_samplingInterpolation = Not m_samplingInterpolation
      ExpireSolution(True)
    End Sub

    Private Sub Menu_SettingsClicked(ByVal sender As Object, ByVal e As EventArgs)
      DisplaySettings()
    End Sub

    ''' <summary>
    ''' Gets a description of this image sampler instance.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        ' An embedded image with auto-update off is described by its pixel size alone, since the
        ' file path is not the source of the data in that state.
        If (ImageSaveInFile AndAlso Not ImageAutoUpdate) Then
          If (Image Is Nothing) Then
            Return "没有图像"
          End If

          ' Pixel size is read from Image, which is Nothing while bits are locked, so the Nothing
          ' check above also covers the locked case.
          Return String.Format("Local image ({0} × {1})", Image.Width, Image.Height)
        End If

        ' Without an image, a path that does not point at an existing file is reported with the
        ' path itself, otherwise a generic message is given.
        If (Image Is Nothing) Then
          If (Not File.Exists(ImageFilePath)) Then
            Return "缺少图像文件:" & Environment.NewLine & ImageFilePath
          End If

          Return "没有图像"
        End If

        ' A loaded image is described by file name plus pixel size, e.g. "photo.png (800 × 600)".
        Dim tx As New System.Text.StringBuilder
        tx.AppendFormat("{0} ({1} × {2})", Path.GetFileName(ImageFilePath), Image.Width, Image.Height)

        Return tx.ToString()
      End Get
    End Property

    ''' <summary>
    ''' Create a HTML Help string.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' The help text produced here is static apart from what GH_HtmlFormatter adds from this
      ' object.
      Dim HTML = New GH_HtmlFormatter(Me)
      HTML.Title = "图像采样器(Image sampler)"
      HTML.Description = _
        "图像采样器对象允许你评估存储在图像文件中的像素数据。" + _
        "你可以通过从Windows资源管理器将图像文件拖动到Grasshopper画布上来实例化图像采样器。" + _
        "若要更改引用的文件路径，可以通过菜单或""图像采样器设置""对话框进行操作。" + _
        "图像采样器对象具有与采样算法相关的几个选项，可以通过上下文菜单或上述""设置""对话框进行设置: " + _
          "<BR><BR>" + Environment.NewLine + _
          "<dl>" + Environment.NewLine + _
          "<dt>插值</dt>" + Environment.NewLine + _
          "<dd>若启用了插值，则对图像进行采样使用浮点像素坐标。像素之间的值被线性混合。</dd>" + Environment.NewLine + _
          "<dt>不扩展</dt>" + Environment.NewLine + _
          "<dd>当图像被超出边界采样时，此选项将产生完全透明的色彩。</dd>" + Environment.NewLine + _
          "<dt>平铺</dt>" + Environment.NewLine + _
          "<dd>这个选项将在全部方向无限重复图像。</dd>" + Environment.NewLine + _
          "<dt>翻转</dt>" + Environment.NewLine + _
          "<dd>此选项将在全部方向无限重复<b>并</b>翻转图像。</dd>" + Environment.NewLine + _
          "<dt>X和Y区间</dt>" + Environment.NewLine + _
          "<dd>定义两个方向的采样范围。默认情况下，x和y中的采样范围为{0.0到1.0}</dd>" + _
          "<BR><BR>" + Environment.NewLine + _
          "若源文件包含超过40,000个像素，则图像采样器对象上的预览图像将会降级。该采样算法总是对原始数据进行操作."

      HTML.ContactURI = "https://discourse.teltera.com/"
      HTML.AddRemark(
        "默认情况下，图像采样器将在源图像更改时更新。" + _
        "你可以通过""设置""对话框禁用此自动更新功能。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark(
        "你必须提供点坐标才能从图像中采样色彩。" + _
        "输入点的z坐标会被忽略.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return HTML.HtmlFormat()
    End Function
#End Region

#Region "Field management"
    ''' <summary>
    ''' The absolute path of the source image; empty means no file is referenced and ReloadImage
    ''' does nothing.
    ''' </summary>
    Private m_filePath As String = String.Empty
    ''' <summary>
    ''' Fingerprint of the bytes of the last file load; ReloadImage compares against it to skip
    ''' decoding unchanged content.
    ''' </summary>
    Private m_hash As Guid = Guid.Empty
    ''' <summary>
    ''' Controls whether Write embeds the bitmap in the archive as LocalImage.
    ''' </summary>
    Private m_saveInFile As Boolean = True
    ''' <summary>
    ''' Gets or sets the SaveInFile switch. If the image has been loaded from headerless data
    ''' then this property is automatically set to True.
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
    ''' Gets or sets the string pointing at the image location.
    ''' </summary>
    Public Property ImageFilePath() As String
      Get
        Return m_filePath
      End Get
      Set(ByVal value As String)
        ' Every path change recreates the file watcher so that change notifications follow the new
        ' file.
        m_filePath = value
        UpdateWatcher() 'Ensure watcher is pointing at the right place.
      End Set
    End Property


    ''' <summary>
    ''' When set, the watcher reloads the image and expires the solution whenever the file changes
    ''' on disk.
    ''' </summary>
    Private m_autoUpdate As Boolean = True
    ''' <summary>
    ''' Gets or sets a boolean switch determining whether or not
    ''' to automatically reload the image from file when changes are detected.
    ''' </summary>
    Public Property ImageAutoUpdate() As Boolean
      Get
        Return m_autoUpdate
      End Get
      Set(ByVal value As Boolean)
        m_autoUpdate = value
        UpdateWatcher() 'Enable watcher if necessary.
      End Set
    End Property


    ''' <summary>
    ''' Set only while CollectVolatileData_FromSources samples the bitmap; Image and
    ''' CreateDisplayImage treat it as "no image available".
    ''' </summary>
    Private m_bitsLocked As Boolean = False
    ''' <summary>
    ''' Gets whether the bits are locked.
    ''' True indicates that bits are locked.
    ''' </summary>
    Public ReadOnly Property ImageBitsLocked() As Boolean
      Get
        Return m_bitsLocked
      End Get
    End Property

    ''' <summary>
    ''' Owned by this object: UpdateWatcher and Read dispose the previous instance before replacing
    ''' or clearing it.
    ''' </summary>
    Private m_fileWatcher As GH_FileWatcher

    ''' <summary>
    ''' Make sure you Watch the right file.
    ''' </summary>
    Private Sub UpdateWatcher()
      ' The old watcher is always disposed first, so with auto-update off or an empty path the
      ' object ends up with no watcher at all.
      If (m_fileWatcher IsNot Nothing) Then
        m_fileWatcher.Dispose()
        m_fileWatcher = Nothing
      End If

      ' A watcher is created only when auto-update is on and a path is set; the path need not
      ' exist yet for this check.
      If (ImageAutoUpdate AndAlso Not String.IsNullOrWhiteSpace(ImageFilePath)) Then
        Try
          m_fileWatcher = GH_FileWatcher.CreateFileWatcher(ImageFilePath, GH_FileWatcherEvents.All, AddressOf FileChanged)
          ' The buffer is 25 × 10 ms; it groups bursts of file events so one save triggers a
          ' single reload.
          m_fileWatcher.Buffer = New TimeSpan(25 * TimeSpan.TicksPerMillisecond * 10) 'Wait 0.25 seconds before updating.
        Catch ex As Exception
          Tracing.Assert(New Guid("{2DBEF635-BFBB-4539-B36C-FF1AE03621CF}"), "通过Windows文件系统访问图像时出现问题。图像不会自动更新。", ex)

          ' A watcher that was created but failed during setup is discarded, leaving auto-update
          ' silently inactive apart from the trace message.
          If (m_fileWatcher IsNot Nothing) Then
            m_fileWatcher.Dispose()
            m_fileWatcher = Nothing
          End If
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Handle any file changed messages.
    ''' </summary>
    ''' <param name="file_path"></param>
    Private Sub FileChanged(ByVal file_path As String)
      ' A notification arriving after auto-update was switched off recreates nothing, because
      ' UpdateWatcher only disposes the watcher in that state.
      If Not ImageAutoUpdate Then
        UpdateWatcher() 'Should have been turned off when files are no longer updated.
        Return
      End If

      ' ReloadImage returns early when the file bytes hash the same as before, yet the solution is
      ' still expired.
      ReloadImage()
      ExpireSolution(True)
    End Sub

    'Actual image data.
    Private m_image As Bitmap
    ''' <summary>
    ''' Reduced, filtered copy of m_image used only for canvas display; it is built lazily by
    ''' DisplayImage and disposed whenever the image or the filter changes.
    ''' </summary>
    Private m_thumb As Bitmap

    ''' <summary>
    ''' Gets the current working image. When the bits are locked, the image will be null.
    ''' </summary>
    Public ReadOnly Property Image() As Bitmap
      Get
        ' Returning Nothing while locked keeps other callers away from the bitmap that is being
        ' sampled.
        If (ImageBitsLocked) Then Return Nothing
        Return m_image
      End Get
    End Property

    ''' <summary>
    ''' The thumbnail is built on first request after it has been cleared, so ReloadImage and Read
    ''' can simply drop it.
    ''' </summary>
    Public ReadOnly Property DisplayImage() As Bitmap
      Get
        If (Image Is Nothing) Then Return Nothing
        If (m_thumb Is Nothing) Then CreateDisplayImage()
        Return m_thumb
      End Get
    End Property

    ''' <summary>
    ''' Tile is the default wrap mode; Read restores the same default before loading archived
    ''' settings.
    ''' </summary>
    Private m_samplingWrapping As Drawing2D.WrapMode = Drawing2D.WrapMode.Tile
    ''' <summary>
    ''' The setters of this and the following sampling properties only store the value; callers such
    ''' as DisplaySettings must rebuild the thumbnail and expire the solution themselves.
    ''' </summary>
    Public Property SamplerWrapMode() As Drawing2D.WrapMode
      Get
        Return m_samplingWrapping
      End Get
      Set(ByVal value As Drawing2D.WrapMode)
        m_samplingWrapping = value
      End Set
    End Property

    ''' <summary>
    ''' The default domain is 0..1 in both directions, so point coordinates from 0 to 1 span the
    ''' whole image.
    ''' </summary>
    Private m_samplingIntervals As New UVInterval(New Interval(0, 1), New Interval(0, 1))
    Public Property SamplerDomain() As UVInterval
      Get
        Return m_samplingIntervals
      End Get
      Set(ByVal value As UVInterval)
        m_samplingIntervals = value
      End Set
    End Property

    ''' <summary>
    ''' Colour is the default filter, so each valid point produces a GH_Colour unless another filter
    ''' is chosen.
    ''' </summary>
    Private m_samplingFilter As GH_SamplingFilter = GH_SamplingFilter.col
    Public Property SamplerFilter() As GH_SamplingFilter
      Get
        Return m_samplingFilter
      End Get
      Set(ByVal value As GH_SamplingFilter)
        m_samplingFilter = value
      End Set
    End Property

    ''' <summary>
    ''' Interpolation is off by default, which samples the nearest pixel after rounding.
    ''' </summary>
    Private m_samplingInterpolation As Boolean = False
    Public Property SamplerInterpolate() As Boolean
      Get
        Return m_samplingInterpolation
      End Get
      Set(ByVal value As Boolean)
        m_samplingInterpolation = value
      End Set
    End Property
#End Region

#Region "Misc UI / conversion code"
    ''' <summary>
    ''' Loads the referenced file into m_image and reports failures as runtime errors; an existing
    ''' image is kept when the file is missing, unchanged or unreadable.
    ''' </summary>
    Friend Sub ReloadImage()
      If String.IsNullOrWhiteSpace(ImageFilePath) Then Return

      Try
        ' File.Exists is wrapped because the path string itself may be rejected by the file
        ' system; both outcomes end in an error message and no change.
        If Not File.Exists(ImageFilePath) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("图像不存在: ({0})", ImageFilePath))
          Return
        End If
      Catch ex As Exception
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("文件不存在: ({0})", ImageFilePath))
        Return
      End Try

      Dim raw_bytes As Byte() = Nothing

      'Special case for file loading.
      Try
        ' The whole file is read into memory so it can be hashed and then decoded from the same
        ' bytes.
        raw_bytes = File.ReadAllBytes(ImageFilePath)

        ' The SHA-256 digest is cut to its first 16 bytes because a Guid holds exactly 16 bytes.
        Dim md5_bytes() As Byte = SHA256.Create().ComputeHash(raw_bytes)
        Array.Resize(md5_bytes, 16)
        Dim md5 As Guid = New Guid(md5_bytes)

        ' Identical content means the current bitmap already matches the file, so decoding,
        ' disposal and thumbnail work are all skipped.
        If (md5 = m_hash) Then Return
        m_hash = md5
      Catch ex As Exception
        ' After a hashing failure the fingerprint is cleared so the next attempt does not treat
        ' the file as unchanged.
        m_hash = Guid.Empty
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("无法创建图像文件MD5校验和({0})", ImageFilePath))
        Return
      End Try

      ' The byte array is only set inside the Try above, so this guards against an earlier exit
      ' leaving it unassigned.
      If (raw_bytes Is Nothing) Then Return

      Try
        ' The old bitmaps are disposed only after this decode succeeds, so an unreadable file
        ' leaves the previous image in place.
        Dim mem As New MemoryStream(raw_bytes)
        Dim rtn As New Bitmap(mem)

        ' The thumbnail is dropped along with the image so DisplayImage rebuilds it from the new
        ' bitmap on its next use.
        If (m_image IsNot Nothing) Then
          m_image.Dispose()
          m_image = Nothing
        End If
        If (m_thumb IsNot Nothing) Then
          m_thumb.Dispose()
          m_thumb = Nothing
        End If

        ' Redrawing into a new 32-bit ARGB bitmap gives every image the same pixel format and
        ' frees it from the memory stream, which a stream-based Bitmap otherwise needs to keep
        ' open.
        m_image = New Bitmap(rtn.Width, rtn.Height, Imaging.PixelFormat.Format32bppArgb)
        With Graphics.FromImage(m_image)
          ' Nearest-neighbour drawing at the same size copies pixels unchanged rather than
          ' blending them.
          .InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
          .DrawImage(rtn, 0, 0, rtn.Width, rtn.Height)
          .Dispose()
        End With

        ' With the copy made, the decoded bitmap, its stream and the byte array are no longer
        ' needed.
        rtn.Dispose()
        rtn = Nothing
        mem.Close()
        mem.Dispose()
        raw_bytes = Nothing
      Catch ex As Exception
        ' Clearing the fingerprint means a later reload tries the same bytes again instead of
        ' treating them as already loaded.
        m_hash = Guid.Empty
        Dim msg As String = String.Format("图像文件: {0}无法打开", ImageFilePath)
        Tracing.Assert(New Guid("{19682E44-145E-411d-8A3E-A403503B8A92}"), msg)
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, msg)
      End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the canvas thumbnail from the current image and filter; any exception leaves
    ''' m_thumb as Nothing, so the canvas simply has no preview.
    ''' </summary>
    Friend Sub CreateDisplayImage()
      Try
        If (m_thumb IsNot Nothing) Then
          m_thumb.Dispose()
          m_thumb = Nothing
        End If

        ' The old thumbnail is disposed before this check, so calling this while locked leaves no
        ' thumbnail until a later call.
        If (m_bitsLocked) Then Return
        Dim bmp As Bitmap = Image
        If (bmp Is Nothing) Then Return

        Dim w As Integer = bmp.Width
        Dim h As Integer = bmp.Height
        ' Total pixel count decides whether the preview is reduced.
        Dim ar As Long = w * h
        Dim sc As Double = 1.0#

        ' Images above 40,000 pixels are scaled to about 40,000 pixels with the aspect ratio kept:
        ' 800 × 600 gives 480,000, sc = 200 / 692.8 ≈ 0.289 and a 231 × 173 thumbnail.
        If (ar > 40000) Then
          sc = 200.0 / Math.Sqrt(ar)
        End If

        ' Small images keep sc = 1 and are copied at their own size.
        Dim W0 As Integer = Convert.ToInt32(sc * w)
        Dim H0 As Integer = Convert.ToInt32(sc * h)
        ' Each side is kept at least 10 pixels, e.g. a 10000 × 10 image scales to 6325 × 6 and the
        ' height is raised to 10.
        W0 = Math.Max(W0, 10)
        H0 = Math.Max(H0, 10)

        ' The thumbnail is a separate bitmap, so the filters below never alter the pixels that get
        ' sampled.
        Dim rtn As New Bitmap(W0, H0, Imaging.PixelFormat.Format32bppArgb)
        Dim gr As Graphics = Graphics.FromImage(rtn)
        gr.DrawImage(bmp, 0, 0, W0, H0)
        gr.Dispose()

        'Modify display bitmap.
        Select Case m_samplingFilter
          ' Channel previews force full opacity and zero the other colour channels, so the preview
          ' shows that channel alone.
          Case GH_SamplingFilter.R
            Dim mem As New GH_MemoryBitmap(rtn)
            mem.Filter_Equalize(GH_BitmapChannel.A, CByte(&HFF))
            mem.Filter_Equalize(GH_BitmapChannel.G, CByte(0))
            mem.Filter_Equalize(GH_BitmapChannel.B, CByte(0))
            mem.Release(True)
          Case GH_SamplingFilter.G
            Dim mem As New GH_MemoryBitmap(rtn)
            mem.Filter_Equalize(GH_BitmapChannel.A, CByte(&HFF))
            mem.Filter_Equalize(GH_BitmapChannel.R, CByte(0))
            mem.Filter_Equalize(GH_BitmapChannel.B, CByte(0))
            mem.Release(True)
          Case GH_SamplingFilter.B
            Dim mem As New GH_MemoryBitmap(rtn)
            mem.Filter_Equalize(GH_BitmapChannel.A, CByte(&HFF))
            mem.Filter_Equalize(GH_BitmapChannel.R, CByte(0))
            mem.Filter_Equalize(GH_BitmapChannel.G, CByte(0))
            mem.Release(True)
          ' Alpha is previewed as grey: it is copied into R, G and B and then opacity is forced to
          ' full.
          Case GH_SamplingFilter.A
            Dim mem As New GH_MemoryBitmap(rtn)
            ' A bitmap without alpha is fully opaque, so it is shown as plain white.
            If (mem.HasAlphaChannel) Then
              mem.CopyChannel(GH_BitmapChannel.A, GH_BitmapChannel.R)
              mem.CopyChannel(GH_BitmapChannel.A, GH_BitmapChannel.G)
              mem.CopyChannel(GH_BitmapChannel.A, GH_BitmapChannel.B)
              mem.Filter_Equalize(GH_BitmapChannel.A, CByte(&HFF))
            Else
              ' RGB set to 255 with no alpha channel shows the whole preview as white, matching a
              ' uniform alpha of 255.
              mem.Filter_Equalize(GH_BitmapChannel.RGB, CByte(&HFF))
            End If
            mem.Release(True)
          Case GH_SamplingFilter.hue
            ' Hue, saturation and value previews force opacity first and then recolour the pixels
            ' with the matching filter of GH_MemoryBitmap.
            Dim mem As New GH_MemoryBitmap(rtn)
            mem.Filter_Equalize(GH_BitmapChannel.A, CByte(&HFF))
            mem.Filter_SpectrumScale()
            mem.Release(True)
          Case GH_SamplingFilter.sat
            Dim mem As New GH_MemoryBitmap(rtn)
            mem.Filter_Equalize(GH_BitmapChannel.A, CByte(&HFF))
            mem.Filter_SatScale()
            mem.Release(True)
          Case GH_SamplingFilter.val
            Dim mem As New GH_MemoryBitmap(rtn)
            mem.Filter_Equalize(GH_BitmapChannel.A, CByte(&HFF))
            mem.Filter_GreyScale()
            mem.Release(True)
        End Select

        ' Only a fully built thumbnail is stored; the colour filter takes no Case and keeps the
        ' plain scaled copy.
        m_thumb = rtn
      Catch ex As Exception
      End Try
    End Sub
#End Region

#Region "Popup dialogs"
    ''' <summary>
    ''' Opens the settings dialog, keeps or reverts its changes, and then always reloads, rebuilds
    ''' the thumbnail, recreates the watcher and expires, since the dialog may have changed any
    ''' property.
    ''' </summary>
    Public Sub DisplaySettings()
      Me.TriggerAutoSave()
      ' The undo record is taken before the dialog changes anything, so it captures the state
      ' before editing; cancelling removes it again.
      Dim id As Guid = RecordUndoEvent("图像采样器设置")

      ' The dialog edits this sampler through its Sampler property, which is why cancel has to
      ' call RevertSettings.
      Dim dialog As New GH_ImageSamplerSettingsDialog
      dialog.Sampler = Me
      GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
      Dim rc As DialogResult = dialog.ShowDialog(Instances.DocumentEditor)
      ' OK applies the dialog's settings; any other result removes the undo record and reverts.
      If (rc = DialogResult.OK) Then
        dialog.ApplySettings()
      Else
        ' The undo record can only be removed when the sampler belongs to a document.
        Dim owner As GH_Document = OnPingDocument()
        If (owner IsNot Nothing) Then
          owner.UndoServer.RemoveRecord(id)
        End If
        dialog.RevertSettings()
      End If
      dialog.Dispose()

      ' These run after both OK and cancel; ReloadImage returns early if the file bytes are
      ' unchanged.
      ReloadImage()
      CreateDisplayImage()
      UpdateWatcher()
      ExpireSolution(True)
    End Sub
#End Region

#Region "Input and output"

    ''' <summary>
    ''' The fixed Guid identifies this parameter type in saved archives.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{D69A3494-785B-4beb-969B-D2373F65ABFD}")
      End Get
    End Property

    ''' <summary>
    ''' Writes the image sampler data to file.
    ''' </summary>
    ''' <param name="writer">Serialisation IO interface.</param>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

      '1. Root path.
      Dim file_path As String = ImageFilePath
      ' A null or blank path is stored as an empty string, so Read always finds a FilePath entry.
      If (String.IsNullOrWhiteSpace(file_path)) Then file_path = String.Empty
      writer.SetString("FilePath", file_path)

      '2. Add relative path if an archive path exists.
      Dim root As String = writer.ArchiveLocation
      ' A relative form of the path is saved only when the archive has a location to be relative
      ' to; Read prefers it over FilePath.
      If Not String.IsNullOrWhiteSpace(root) Then
        writer.SetPath("ImagePath", ImageFilePath, root)
      End If

      '3. Image data.
      writer.SetBoolean("SaveInFile", ImageSaveInFile)

      '4. Auto update.
      writer.SetBoolean("AutoUpdate", m_autoUpdate)

      '5. Interpolate
      writer.SetBoolean("Interpolate", m_samplingInterpolation)

      '6. Sampling properties
      Select Case m_samplingWrapping
        ' Wrap modes are stored as 0 Clamp, 1 Tile, 2 TileFlipXY; other wrap modes write no entry,
        ' and Read then keeps its Tile default.
        Case Drawing2D.WrapMode.Clamp
          writer.SetInt32("Wrap", 0)
        Case Drawing2D.WrapMode.Tile
          writer.SetInt32("Wrap", 1)
        Case Drawing2D.WrapMode.TileFlipXY
          writer.SetInt32("Wrap", 2)
      End Select
      ' The four domain bounds are stored separately; Read falls back to 0 for a missing minimum
      ' and 1 for a missing maximum.
      writer.SetDouble("Umin", m_samplingIntervals.U.Min)
      writer.SetDouble("Umax", m_samplingIntervals.U.Max)
      writer.SetDouble("Vmin", m_samplingIntervals.V.Min)
      writer.SetDouble("Vmax", m_samplingIntervals.V.Max)

      '7. Filter.
      Select Case m_samplingFilter
        ' Filters are stored as English words; Read matches them without regard to case and also
        ' accepts short forms.
        Case GH_SamplingFilter.R
          writer.SetString("Filter", "Red")
        Case GH_SamplingFilter.G
          writer.SetString("Filter", "Green")
        Case GH_SamplingFilter.B
          writer.SetString("Filter", "Blue")
        Case GH_SamplingFilter.A
          writer.SetString("Filter", "Alpha")
        Case GH_SamplingFilter.hue
          writer.SetString("Filter", "Hue")
        Case GH_SamplingFilter.val
          writer.SetString("Filter", "Value")
        Case GH_SamplingFilter.sat
          writer.SetString("Filter", "Saturation")
        ' Colour and the none filter both fall here, so a none filter is read back as colour.
        Case Else
          writer.SetString("Filter", "Colour")
      End Select

      ' The bitmap is embedded only when SaveInFile is set and an image is available, which is not
      ' the case while the bits are locked.
      If (ImageSaveInFile AndAlso Image IsNot Nothing AndAlso Image IsNot Nothing) Then
        writer.SetDrawingBitmap("LocalImage", Image)
      End If

      ' The base class writes the parameter's common data after the sampler entries.
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Restores sampler state from an archive, preferring a file on disk over the embedded
    ''' LocalImage bitmap.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      'First clear existing values.
      If (m_image IsNot Nothing) Then
        m_image.Dispose()
        m_image = Nothing
      End If
      If (m_thumb IsNot Nothing) Then
        m_thumb.Dispose()
        m_thumb = Nothing
      End If
      If (m_fileWatcher IsNot Nothing) Then
        m_fileWatcher.Dispose()
      End If
      ' All fields go back to defaults first, so entries missing from the archive do not keep
      ' values from before the read.
      m_fileWatcher = Nothing
      m_bitsLocked = False
      m_hash = Guid.Empty
      ' The path is cleared without the property setter; the watcher is recreated once a path has
      ' been read.
      m_filePath = Nothing
      m_autoUpdate = True
      ' SaveInFile defaults to False here, so archives without that entry are read as not
      ' embedding the image.
      m_saveInFile = False
      m_samplingInterpolation = False
      m_samplingWrapping = Drawing2D.WrapMode.Tile
      m_samplingFilter = GH_SamplingFilter.col

      '1. Relative path preferred over Absolute.
      If reader.ItemExists("ImagePath") Then
        ' GetPath can return several candidate locations for the relative path; the first one that
        ' exists on disk is used, and none existing leaves the path empty.
        Dim tmp() As String = reader.GetPath("ImagePath", reader.ArchiveLocation)
        If (tmp IsNot Nothing) Then
          ' Assigning through ImageFilePath also creates the watcher for the chosen file.
          For Each s As String In tmp
            If (File.Exists(s)) Then
              ImageFilePath = s
              Exit For
            End If
          Next
        End If
      Else
        ' The field is filled directly, so UpdateWatcher is called explicitly to start watching
        ' the absolute path.
        reader.TryGetString("FilePath", m_filePath)
        UpdateWatcher()
      End If

      '2. Get image data, if it exists.
      reader.TryGetBoolean("SaveInFile", m_saveInFile)

      '3. Get auto-update flag.
      reader.TryGetBoolean("AutoUpdate", m_autoUpdate)

      '4. Get interpolation flag.
      reader.TryGetBoolean("Interpolate", m_samplingInterpolation)

      '5. Domain and wrap mode.
      Dim ur As Double = 1.0#
      ' The maxima start at 1 and the minima at 0, so a missing bound falls back to the default
      ' 0..1 domain.
      Dim vr As Double = 1.0#
      Dim ul As Double
      Dim vl As Double
      ' TryGetDouble leaves the variable unchanged when the entry is absent.
      reader.TryGetDouble("Umin", ul)
      reader.TryGetDouble("Umax", ur)
      reader.TryGetDouble("Vmin", vl)
      reader.TryGetDouble("Vmax", vr)
      ' Both intervals are rebuilt even when no domain entries exist, which yields 0..1.
      m_samplingIntervals.U = New Interval(ul, ur)
      m_samplingIntervals.V = New Interval(vl, vr)

      ' A missing Wrap entry keeps the Tile default without any message.
      If reader.ItemExists("Wrap") Then
        Select Case reader.GetInt32("Wrap")
          Case 0
            m_samplingWrapping = Drawing2D.WrapMode.Clamp
          Case 1
            m_samplingWrapping = Drawing2D.WrapMode.Tile
          Case 2
            m_samplingWrapping = Drawing2D.WrapMode.TileFlipXY
          Case Else
            ' An unknown wrap code adds a warning and keeps Tile.
            reader.AddMessage("遇到未知的图像拼铺标志。恢复到默认设置", GH_Message_Type.warning)
        End Select
      End If

      '6. Filter type
      If reader.ItemExists("Filter") Then
        ' Upper-casing makes the match case-insensitive, so "red", "Red" and "R" all select the
        ' red filter.
        Dim flag As String = reader.GetString("Filter").ToUpperInvariant()
        Select Case flag
          ' Both spellings of colour and their short forms are accepted.
          Case "COLOUR", "COLOR", "C"
            m_samplingFilter = GH_SamplingFilter.col
          Case "RED", "R"
            m_samplingFilter = GH_SamplingFilter.R
          Case "GREEN", "G"
            m_samplingFilter = GH_SamplingFilter.G
          Case "BLUE", "B"
            m_samplingFilter = GH_SamplingFilter.B
          Case "ALPHA", "A"
            m_samplingFilter = GH_SamplingFilter.A
          Case "HUE", "H"
            m_samplingFilter = GH_SamplingFilter.hue
          Case "SAT", "S", "SATURATION"
            m_samplingFilter = GH_SamplingFilter.sat
          Case "VAL", "V", "VALUE", "BRIGHTNESS"
            m_samplingFilter = GH_SamplingFilter.val
          ' An unknown filter name adds a warning and keeps the colour filter.
          Case Else
            reader.AddMessage("遇到未知的图像文件标志。恢复到默认设置", GH_Message_Type.warning)
        End Select
      End If

      Try
        ' When the resolved path does not exist, a RelativeFilePath entry is resolved against the
        ' archive's folder; failures here are ignored and the path stays as it was.
        If Not File.Exists(m_filePath) AndAlso reader.ItemExists("RelativeFilePath") Then
          Dim r_path As String = reader.GetString("RelativeFilePath")
          ' Path.GetFullPath then removes any "..\" segments left by the combination.
          r_path = Path.Combine(Path.GetDirectoryName(reader.Archive.Path), r_path)
          r_path = Path.GetFullPath(r_path)
          ImageFilePath = r_path
        End If
      Catch ex As Exception

      End Try

      Try
        ' The fingerprint was cleared above, so this decodes the file even if an identical one was
        ' loaded before.
        ReloadImage()
      Catch ex As Exception

      End Try

      Try
        ' The embedded bitmap is only a fallback for when no file could be loaded, so a file on
        ' disk wins over the archived copy.
        If (m_image Is Nothing AndAlso reader.ItemExists("LocalImage")) Then
          m_image = reader.GetDrawingBitmap("LocalImage")
        End If
      Catch ex As Exception

      End Try

      ' The base class reads the common parameter data last, after the image is in place.
      Return MyBase.Read(reader)
    End Function
#End Region

#Region "File drop event"

    ''' <summary>
    ''' Checks for bmp/png/gif/jpeg compatibility.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    Public Function AcceptableFile(ByVal path As String) As Boolean Implements GUI.IGH_FileDropTarget.AcceptableFile
      ' Matching is by extension only with case ignored, so "PHOTO.JPG" is accepted and a path
      ' without an extension yields an empty string and is rejected.
      Dim ext As String = IO.Path.GetExtension(path)
      If (ext.Equals(".bmp", StringComparison.OrdinalIgnoreCase)) Then Return True
      If (ext.Equals(".gif", StringComparison.OrdinalIgnoreCase)) Then Return True
      If (ext.Equals(".png", StringComparison.OrdinalIgnoreCase)) Then Return True
      If (ext.Equals(".jpg", StringComparison.OrdinalIgnoreCase)) Then Return True
      If (ext.Equals(".jpeg", StringComparison.OrdinalIgnoreCase)) Then Return True

      ' Any other extension refuses the drop, so a different target can handle it.
      Return False
    End Function

    ''' <summary>
    ''' Handles dropped files.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="mouse_pt"></param>
    ''' <returns></returns>
    Public Function HandleDrop(ByVal path As String, ByVal mouse_pt As PointF) As Boolean Implements GUI.IGH_FileDropTarget.HandleDrop
      ' The dropped path replaces the current one and recreates the watcher before the image is
      ' loaded.
      ImageFilePath = path
      ReloadImage()

      ExpireSolution(True)
      ' The drop is reported as handled even when loading fails; the failure then appears as a
      ' runtime error on the sampler.
      Return True
    End Function

#End Region

  End Class
End Namespace
