' Shows one external file as a clickable panel: an icon, size and date text, the shortened path,
' and Delete and Load buttons stacked at the bottom. Setting File replaces the deletion watcher
' and calls UpdateFileData, which refills the cached read-only flag, size, date and icon. Every
' Region property is computed from ClientRectangle on each call, and painting, tooltips and clicks
' all share them. Mouse moves repaint so hover boxes follow the cursor, and clicks are passed to
' the owner through FileLoadClicked and FileDeleteClicked.
Imports System.IO


Namespace Grasshopper.GUI
  Public Class GH_ExternalFilePanel : Inherits GH_DoubleBufferedPanel

#Region "Fields"

    ''' <summary>
    ''' Height of one bottom button row; RegionFile gives up two rows for Delete and Load, and the
    ''' icon square is twice this size.
    ''' </summary>
    Private Const LayoutSize As Integer = 28
    Private m_file As String
    Private m_icon As Bitmap
    Private m_watcher As Kernel.GH_FileWatcher
    ''' <summary>
    ''' These three defaults are the "unknown file" values: DateDescription and SizeDescription
    ''' return empty text for them, and read-only greys out the buttons.
    ''' </summary>
    Private m_readonly As Boolean = True
    Private m_size As Long = -1
    Private m_date As Date = Date.MinValue
    Friend WithEvents Tooltip As GH_TooltipComponent

#End Region

#Region "Constructor & Destructor"

    Public Sub New()
      Me.InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
      Me.Tooltip = New GH_TooltipComponent()
      Me.Tooltip.Target = Me
    End Sub

    ''' <summary>
    ''' Releases the watcher so no deletion callback reaches a disposed panel.
    ''' </summary>
    Private Sub GH_ExternalFilePanel_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
      If (m_watcher IsNot Nothing) Then
        m_watcher.Dispose()
        m_watcher = Nothing
      End If
    End Sub

#End Region

#Region "Properties"

    Public Property File As String
      Get
        Return m_file
      End Get
      Set(value As String)
        ' VB string comparison treats Nothing and "" as equal, so switching between them does not
        ' rebuild the watcher.
        If m_file <> value Then
          m_file = value

          ' The old watcher is disposed before a new one is made, so the panel holds at most one;
          ' only Deleted events are watched, routed to FileDeleted.
          If m_watcher IsNot Nothing Then
            m_watcher.Dispose()
            m_watcher = Nothing
          End If

          m_watcher = Kernel.GH_FileWatcher.CreateFileWatcher(m_file, Kernel.GH_FileWatcherEvents.Deleted, AddressOf FileDeleted)
          UpdateFileData()
        End If
      End Set
    End Property

    Private Sub UpdateFileData()

      ' Resets to the unknown values first, so a path that cannot be read shows no size or date
      ' and acts as read-only.
      m_readonly = True
      m_size = -1
      m_date = Date.MinValue
      If m_icon IsNot Nothing Then
        m_icon.Dispose()
        m_icon = Nothing
      End If

      ' Exceptions are swallowed; any value assigned before the failing call is kept.
      Try

        Dim info As New IO.FileInfo(File)
        m_readonly = info.IsReadOnly
        m_size = info.Length
        m_date = info.LastWriteTime
        ' Upper-casing makes the match case-insensitive, so "a.Gha" picks the assembly icon.
        Select Case IO.Path.GetExtension(File).ToUpperInvariant
          Case ".GHA" : m_icon = My.Resources.Res_FileIcons.GH_Assembly_48
          Case ".GHUSER" : m_icon = My.Resources.Res_FileIcons.GH_User_48
          Case ".GHCLUSTER" : m_icon = My.Resources.Res_FileIcons.GH_Cluster_48
          Case Else : m_icon = My.Resources.Res_FileIcons.AssemblyUnk_32
        End Select

      Catch ex As Exception
      End Try

    End Sub

    ''' <summary>
    ''' Example with a 200×150 client: height 150-56=94, inflated by -3 gives (3,3,194,88).
    ''' </summary>
    Private ReadOnly Property RegionFile As Rectangle
      Get
        Dim bounds As System.Drawing.Rectangle = Me.ClientRectangle
        bounds.Height = bounds.Height - LayoutSize - LayoutSize
        bounds.Inflate(-3, -3)
        Return bounds
      End Get
    End Property
    Private ReadOnly Property RegionIcon As Rectangle
      Get
        Dim bounds As Rectangle = RegionFile
        ' A 56×56 square at the top-left of RegionFile, (3,3) in the example.
        bounds.Width = 2 * LayoutSize
        bounds.Height = 2 * LayoutSize
        Return bounds
      End Get
    End Property
    Private ReadOnly Property RegionFileSize As Rectangle
      Get
        Dim bounds As Rectangle = RegionIcon
        ' Starts 6 pixels right of the icon and runs to the client's right edge: X=65, width 135,
        ' height 28 in the example.
        bounds.X = bounds.Right + 6
        bounds.Width = Me.ClientRectangle.Right - bounds.X
        bounds.Height = bounds.Height \ 2
        Return bounds
      End Get
    End Property
    Private ReadOnly Property RegionFileDate As Rectangle
      Get
        Dim bounds As Rectangle = RegionFileSize
        ' The lower half beside the icon, Y=31 in the example.
        bounds.Y = bounds.Y + bounds.Height
        Return bounds
      End Get
    End Property
    Private ReadOnly Property RegionPath As Rectangle
      Get
        Dim bounds As Rectangle = RegionFile
        ' Fixed offset just below the 56-pixel icon: Y=63, height 24, narrowed to X=5, width 190.
        bounds.Y = bounds.Y + 60
        bounds.Height = 24
        bounds.Inflate(-2, 0)
        Return bounds
      End Get
    End Property
    Private ReadOnly Property RegionDelete As Rectangle
      Get
        Dim bounds As Rectangle = Me.ClientRectangle
        ' Second row from the bottom: Y=94, inflated to (3,97,194,22) in the example.
        bounds.Y = bounds.Bottom - LayoutSize - LayoutSize
        bounds.Height = LayoutSize
        bounds.Inflate(-3, -3)
        Return bounds
      End Get
    End Property
    Private ReadOnly Property RegionLoad As Rectangle
      Get
        Dim bounds As Rectangle = Me.ClientRectangle
        ' Bottom row: (3,125,194,22) in the example.
        bounds.Y = bounds.Bottom - LayoutSize
        bounds.Height = LayoutSize
        bounds.Inflate(-3, -3)
        Return bounds
      End Get
    End Property

    Private ReadOnly Property DateDescription As String
      Get
        If m_date = Date.MinValue Then Return String.Empty
        Return String.Format("{0} {1}", m_date.ToShortDateString, m_date.ToShortTimeString)
      End Get
    End Property
    Private ReadOnly Property SizeDescription As String
      Get
        If m_size < 0 Then Return String.Empty
        Dim txt As New Text.StringBuilder
        ' Uses decimal thousands: 999 gives "Size: 999 bytes", 2500 gives "Size: 2.5 Kilobytes",
        ' 3400000 gives "Size: 3.4 Megabytes"; AppendLine adds a trailing line break.
        If m_size < 1000.0 Then
          txt.AppendLine(String.Format("Size: {0} bytes", m_size))
        ElseIf m_size < 1000000.0 Then
          txt.AppendLine(String.Format("Size: {0:0.0} Kilobytes", m_size / 1000.0))
        Else
          txt.AppendLine(String.Format("Size: {0:0.0} Megabytes", m_size / 1000000.0))
        End If

        Return txt.ToString
      End Get
    End Property

#End Region

#Region "Events"

    Public Event FileLoadClicked()
    Public Event FileDeleteClicked()

#End Region

#Region "Sub Classes"

    ''' <summary>
    ''' Regions are tested Load, Delete, Icon, and the first hit fills the tooltip; elsewhere it is
    ''' left unset.
    ''' </summary>
    Private Sub Tooltip_PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs) Handles Tooltip.PopulateTooltip

      If RegionLoad.Contains(e.Point) Then
        e.Title = "Load External File"
        e.Text = "Load this version of the file and ignore the other one for now."
        Return
      End If
      If RegionDelete.Contains(e.Point) Then
        e.Title = "Delete External File"
        e.Text = "Delete this version of the file. It will be moved into the " & Environment.NewLine &
                 "recycle bin and the other version will be loaded instead."
        Return
      End If
      If RegionIcon.Contains(e.Point) Then
        e.Title = "External File"
        e.Text = "Click here to view the external file in Windows Explorer."
        Return
      End If

    End Sub

    ''' <summary>
    ''' A Deleted event is checked again against the disk: if the file exists it only refreshes
    ''' data, otherwise it raises FileDeleteClicked so the owner reacts as to a Delete click.
    ''' </summary>
    Private Sub FileDeleted(filePath As String)
      Try
        If IO.File.Exists(m_file) Then
          UpdateFileData()
        Else
          filePath = Nothing
          RaiseEvent FileDeleteClicked()
        End If
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Painting reads the live cursor position, so each move or leave must repaint to update hover
    ''' boxes.
    ''' </summary>
    Private Sub GH_ExternalFilePanel_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
      Me.Invalidate()
    End Sub

    Private Sub GH_ExternalFilePanel_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
      Me.Invalidate()
    End Sub

    Private Sub GH_ExternalFilePanel_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick

      If e.Button <> MouseButtons.Left Then Return

      If RegionLoad.Contains(e.Location) Then
        RaiseEvent FileLoadClicked()
      ElseIf RegionDelete.Contains(e.Location) Then
        ' Load is raised whatever the read-only state, Delete only when the file is writable.
        If Not m_readonly Then RaiseEvent FileDeleteClicked()
      ElseIf RegionIcon.Contains(e.Location) Then
        Try
          ' explorer.exe "/select," opens the folder with the file selected; if starting it
          ' throws, the containing folder is opened instead.
          Diagnostics.Process.Start("explorer.exe", "/select,""" & m_file & """")
        Catch ex As Exception
          Try
            Diagnostics.Process.Start("explorer.exe", """" & IO.Path.GetDirectoryName(m_file) & """")
          Catch ex2 As Exception
          End Try
        End Try
      End If

    End Sub

    Protected Overrides Sub OnPaintBackground(e As System.Windows.Forms.PaintEventArgs)
      e.Graphics.Clear(Me.BackColor)
      e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

      ' With no file only the cleared background is drawn.
      If m_file Is Nothing OrElse m_file.Length = 0 Then Return

      Dim mouse As Point = Me.PointToClient(Cursor.Position)
      Dim icon As Rectangle = RegionIcon
      ' The icon frame and image are drawn only for writable files; hovering gives the highlighted
      ' box.
      If Not m_readonly Then
        If icon.Contains(mouse) Then
          GH_GraphicsUtil.RenderHighlightBox(e.Graphics, icon, 3)
        Else
          GH_GraphicsUtil.RenderHighlightBox(e.Graphics, icon, 3, Color.Transparent, SystemColors.ControlDark)
        End If

        If m_icon IsNot Nothing Then
          GH_GraphicsUtil.RenderIcon(e.Graphics, RegionIcon, m_icon)
        End If
      End If

      e.Graphics.DrawString(DateDescription, Me.Font, Drawing.SystemBrushes.ControlDark, RegionFileDate, GH_TextRenderingConstants.NearCenter)
      e.Graphics.DrawString(SizeDescription, Me.Font, Drawing.SystemBrushes.ControlDark, RegionFileSize, GH_TextRenderingConstants.NearCenter)

      Dim path As Rectangle = RegionPath
      ' FormatFilePath gets the region width minus 2 so the shortened path fits the box.
      Dim pathString As String = Kernel.GH_Format.FormatFilePath(File, path.Width - 2, Me.Font)
      e.Graphics.DrawString(pathString, Me.Font, System.Drawing.SystemBrushes.ControlText, RegionPath, GH_TextRenderingConstants.NearCenter)

      Dim bDelete As Rectangle = RegionDelete
      ' Read-only shows the buttons as grey text with no box.
      If m_readonly Then
        e.Graphics.DrawString("Delete…", Me.Font, System.Drawing.SystemBrushes.ControlDark, bDelete, GH_TextRenderingConstants.CenterCenter)
      Else
        If bDelete.Contains(mouse) Then
          GH_GraphicsUtil.RenderHighlightBox(e.Graphics, bDelete, 3)
        Else
          GH_GraphicsUtil.RenderHighlightBox(e.Graphics, bDelete, 3, Color.Transparent, SystemColors.ControlDark)
        End If
        e.Graphics.DrawString("Delete…", Me.Font, System.Drawing.SystemBrushes.ControlText, bDelete, GH_TextRenderingConstants.CenterCenter)
      End If

      Dim bUse As Rectangle = RegionLoad
      If m_readonly Then
        e.Graphics.DrawString("Load", Me.Font, System.Drawing.SystemBrushes.ControlDark, bUse, GH_TextRenderingConstants.CenterCenter)
      Else
        If bUse.Contains(mouse) Then
          GH_GraphicsUtil.RenderHighlightBox(e.Graphics, bUse, 3)
        Else
          GH_GraphicsUtil.RenderHighlightBox(e.Graphics, bUse, 3, Color.Transparent, SystemColors.ControlDark)
        End If
        e.Graphics.DrawString("Load", Me.Font, System.Drawing.SystemBrushes.ControlText, bUse, GH_TextRenderingConstants.CenterCenter)

      End If
    End Sub

    ''' <summary>
    ''' All drawing is done in OnPaintBackground; OnPaint is overridden to draw nothing more.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
    End Sub

#End Region

  End Class

End Namespace
