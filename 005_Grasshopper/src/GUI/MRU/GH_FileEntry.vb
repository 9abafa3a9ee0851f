' Holds one recently used file in a timeline span and paints it as an icon followed by its name.
' The icon depends on the file extension and on a resolve state, which a background existence
' check fills in. The owner timeline supplies the scroll offset, colours, font and hovered entry,
' and it is repainted when the check ends. Entries compare by date so that a span can sort them.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.MRU
  Public Class GH_FileEntry
    Implements IComparable(Of GH_FileEntry)

    ''' <summary>
    ''' Fixed row height of 40 scaled pixels, and spans stack their entries at exactly this pitch.
    ''' </summary>
    Public Shared ReadOnly EntryHeight As Integer = Global_Proc.UiAdjust(40)

    ''' <summary>
    ''' Owner and path are required because painting and the existence check dereference them, but
    ''' the name may be null. The state stays Unresolved until ResolveFileState finishes.
    ''' </summary>
    Public Sub New(owner As GH_TimeLine, path As String, [date] As Date, name As String)
      If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
      If path Is Nothing Then Throw New ArgumentNullException(NameOf(path))

      m_owner = owner
      m_path = path
      m_name = name
      m_date = [date]
      m_state = GH_FileResolveState.Unresolved
    End Sub

#Region " Private members "
    Private Shared m_iconGh As Bitmap = My.Resources.Res_FileIcons.MRU_GH_32x36
    Private Shared m_iconGhMissing As Bitmap = My.Resources.Res_FileIcons.MRU_GH_Missing_32x36
    Private Shared m_iconGhx As Bitmap = My.Resources.Res_FileIcons.MRU_GHX_32x36
    Private Shared m_iconGhxMissing As Bitmap = My.Resources.Res_FileIcons.MRU_GHX_Missing_32x36
    Private Shared m_iconUnknown As Bitmap = My.Resources.Res_FileIcons.MRU_Unknown_32x36
    Private Shared m_iconScript As Bitmap = My.Resources.Res_FileIcons.MRU_ScriptCache_32x36
#End Region

#Region " Properties "
    Private m_path As String = String.Empty
    ''' <summary>
    ''' Gets the full path of the file.
    ''' </summary>
    Public ReadOnly Property FilePath As String
      Get
        Return m_path
      End Get
    End Property

    Private m_date As Date = Date.MinValue
    ''' <summary>
    ''' Gets the date-time stamp of the file.
    ''' </summary>
    Public ReadOnly Property FileDate As Date
      Get
        Return m_date
      End Get
    End Property

    Private m_name As String = String.Empty
    ''' <summary>
    ''' Gets the file name of the file.
    ''' </summary>
    Public ReadOnly Property FileName As String
      Get
        Return m_name
      End Get
    End Property

    ''' <summary>
    ''' Gets the icon used to display the file.
    ''' </summary>
    Public ReadOnly Property Icon As Drawing.Bitmap
      Get
        ' Before the check ends, the icon is guessed from the extension alone, so a .cache file
        ' shows the plain icon until it resolves as Valid.
        Select Case m_state
          Case GH_FileResolveState.Unresolved
            If m_path.EndsWith(".ghx", StringComparison.OrdinalIgnoreCase) Then Return m_iconGhx
            Return m_iconGh

          Case GH_FileResolveState.Invalid
            If m_path.EndsWith(".ghx", StringComparison.OrdinalIgnoreCase) Then Return m_iconGhxMissing
            Return m_iconGhMissing

          Case GH_FileResolveState.Valid
            If m_path.EndsWith(".gh", StringComparison.OrdinalIgnoreCase) Then Return m_iconGh
            If m_path.EndsWith(".ghx", StringComparison.OrdinalIgnoreCase) Then Return m_iconGhx
            If m_path.EndsWith(".cache", StringComparison.CurrentCultureIgnoreCase) Then Return m_iconScript
            Return m_iconUnknown

          Case Else
            Return m_iconUnknown
        End Select
      End Get
    End Property

    Private m_state As GH_FileResolveState = GH_FileResolveState.Unresolved
    ''' <summary>
    ''' Gets the resolve-state of the file.
    ''' </summary>
    Public ReadOnly Property ResolvedState As GH_FileResolveState
      Get
        Return m_state
      End Get
    End Property

    Private m_owner As GH_TimeLine
    ''' <summary>
    ''' Kept in unscrolled content coordinates, which PaintEntry shifts by the owner's offset.
    ''' </summary>
    Private m_bounds As Rectangle
    ''' <summary>
    ''' Gets or sets the layout bounds of the file entry.
    ''' </summary>
    Public Property Bounds As Rectangle
      Get
        Return m_bounds
      End Get
      Set(value As Rectangle)
        m_bounds = value
      End Set
    End Property

    ''' <summary>
    ''' Changes only the width and keeps the position and height from the last span layout.
    ''' </summary>
    Public Sub LayoutWidth(width As Integer)
      m_bounds.Width = width
    End Sub
#End Region

    ''' <summary>
    ''' Runs the existence check on a lowest-priority background thread so that slow paths do not
    ''' stall the UI.
    ''' </summary>
    Public Sub ResolveFileState()
      Dim thread As New Threading.Thread(AddressOf ResolveFileState_Threaded)
      thread.Priority = Threading.ThreadPriority.Lowest
      thread.IsBackground = True
      thread.Start()
    End Sub
    Private Sub ResolveFileState_Threaded()
      Try
        If IO.File.Exists(m_path) Then
          m_state = GH_FileResolveState.Valid
        Else
          m_state = GH_FileResolveState.Invalid
        End If

        ' The state is written from the worker thread, and Invalidate is then marshalled to the UI
        ' thread so the new icon and text colour get painted. Any exception ends the thread
        ' quietly with no repaint.
        Dim invalidate_action As Action = AddressOf m_owner.Invalidate
        Eto.Forms.Application.Instance.Invoke(invalidate_action)
      Catch ex As Exception
        'Quiet finish without fanfare.
      End Try
    End Sub

    Public Sub PaintEntry(graphics As Graphics)
      Dim region As Rectangle = Bounds
      ' Maps into screen space: with Bounds.Y at 120 and an offset of 50, the entry paints at y
      ' 70.
      region.Y -= m_owner.Offset

      If m_owner.ActiveEntry Is Me Then
#Region " Pen_1 | active border "
        Dim active_region As Rectangle = region
        ' The highlight is 16 pixels narrower and inset by 2 on each side. A missing file gets a
        ' faint translucent rounded box instead.
        active_region.Width -= 16
        active_region.Inflate(-2, -2)

        If ResolvedState = GH_FileResolveState.Invalid Then
          Dim path As GraphicsPath = GH_GDI_Util.FilletRectangle(active_region, 2)
#Region " Pen_2 | Stroke "
          Using missing_pen As Pen = New Pen(Color.FromArgb(40, m_owner.ForeColor))
            Using missing_brush As SolidBrush = New SolidBrush(Color.FromArgb(20, m_owner.ForeColor))
              graphics.FillPath(missing_brush, path)
              graphics.DrawPath(missing_pen, path)
            End Using
          End Using
#End Region
          path.Dispose()
        Else
          GH_GraphicsUtil.RenderHighlightBox(graphics, active_region, 2)
        End If
#End Region
      End If

      Dim icon_region As Rectangle = region
      icon_region.Width = Global_Proc.UiAdjust(40)

      graphics.InterpolationMode = InterpolationMode.NearestNeighbor
      GH_GraphicsUtil.RenderIcon(graphics, icon_region, Icon)

      Dim text_region As Rectangle = region
      text_region.X += Global_Proc.UiAdjust(40)
      ' The name starts after the 40-pixel icon column and leaves 20 pixels at the right. A
      ' 284-wide row gives text width 224, trimmed with an ellipsis.
      text_region.Width -= Global_Proc.UiAdjust(60)

      Using format As StringFormat = New StringFormat(StringFormatFlags.NoClip)
        format.Alignment = StringAlignment.Near
        format.LineAlignment = StringAlignment.Center
        format.Trimming = StringTrimming.EllipsisCharacter

        Dim text_brush As Brush = Nothing
        ' Missing files draw their name at alpha 100, so it reads as greyed out.
        If ResolvedState = GH_FileResolveState.Invalid Then
          text_brush = New SolidBrush(Color.FromArgb(100, m_owner.ForeColor))
        Else
          text_brush = New SolidBrush(Color.FromArgb(255, m_owner.ForeColor))
        End If

        Dim text_font As Font = GH_FontServer.NewFont(m_owner.Font.FontFamily, m_owner.Font.Size - 1.0F, FontStyle.Regular)

        graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        graphics.DrawString(FileName, text_font, text_brush, text_region, format)

        text_font.Dispose()
        text_brush.Dispose()
      End Using
    End Sub

    ''' <summary>
    ''' Orders by ascending date, with null before any entry. The timeline sorts each span and then
    ''' reverses it so the newest file comes first.
    ''' </summary>
    Public Function CompareTo(other As GH_FileEntry) As Integer Implements IComparable(Of GH_FileEntry).CompareTo
      If other Is Nothing Then Return 1
      Return m_date.CompareTo(other.m_date)
    End Function
  End Class
End Namespace
