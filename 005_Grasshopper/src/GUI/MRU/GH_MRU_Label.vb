' Shows one recent-file entry as an icon plus file name, with a rounded highlight while the mouse
' is over an existing file. SetFilePathAndDate is the entry point. It stores the path and date,
' then SetFileData derives the name, extension, existence and icon and calls SolveLayout to fit
' the height to the icon. All drawing happens in OnPaintBackground, and the mouse enter and leave
' handlers flip the highlight flag and repaint.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.IO

Namespace Grasshopper.GUI.MRU
Public Class GH_MRU_Label

  'Layout Variables
  Protected m_highlight As Boolean
  Protected m_filepath As String
  Protected m_exists As Boolean
  Protected m_filename As String
  Protected m_fileextension As String
  Protected m_filedate As Date
  Protected m_icon As Image


  Public Sub New()
    MyBase.New()

    m_highlight = False
    m_icon = Nothing

    Me.InitializeComponent()

  End Sub

  ''' <summary>
  ''' Setting this property alone does not update the name, extension, icon or height;
  ''' SetFilePathAndDate does.
  ''' </summary>
  Public Property FilePath() As String
    Get
      Return m_filepath
    End Get
    Set(ByVal value As String)
      m_filepath = value
    End Set
  End Property

  Public Property FileDate() As DateTime
    Get
      Return m_filedate
    End Get
    Set(ByVal value As DateTime)
      m_filedate = value
    End Set
  End Property

  Public Sub SetFilePathAndDate(ByVal sPath As String, ByVal iDate As DateTime)
    m_filepath = sPath
    m_filedate = iDate
    SetFileData()
  End Sub

  Public ReadOnly Property FileName() As String
    Get
      Return m_filename
    End Get
  End Property

  Public ReadOnly Property Extension() As String
    Get
      Return m_fileextension
    End Get
  End Property

  ''' <summary>
  ''' A null or empty path returns early and leaves any earlier name and icon in place. A missing
  ''' file gets the missing icon whatever its extension. An existing .gh or .ghx file, compared
  ''' case-insensitively, gets the Grasshopper icon, and anything else gets the unknown icon.
  ''' </summary>
  Private Sub SetFileData()
    If String.IsNullOrEmpty(m_filepath) Then
      Return
    End If

    m_filename = Path.GetFileNameWithoutExtension(m_filepath)
    m_fileextension = Path.GetExtension(m_filepath)
    m_exists = File.Exists(m_filepath)

    If (Not m_exists) Then
      m_icon = My.Resources.Res_FileIcons.FileMissing_32x35
    Else
      If (m_fileextension.Equals(".gh", StringComparison.OrdinalIgnoreCase)) Then
        m_icon = My.Resources.Res_FileIcons.FileGrasshopper_32x35
      Else
        If (m_fileextension.Equals(".ghx", StringComparison.OrdinalIgnoreCase)) Then
          m_icon = My.Resources.Res_FileIcons.FileGrasshopper_32x35
        Else
          m_icon = My.Resources.Res_FileIcons.FileUnknown_32x35
        End If
      End If
    End If

    SolveLayout()
  End Sub

  ''' <summary>
  ''' Height is 24 pixels with no icon, otherwise the icon height plus vertical padding; for
  ''' example, a 35-pixel icon with 3 pixels top and bottom gives 41.
  ''' </summary>
  Public Sub SolveLayout()
    If (m_icon Is Nothing) Then
      Me.Height = 24
    Else
      Me.Height = (m_icon.Height + Me.Padding.Vertical)
    End If
  End Sub

  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(Me.BackColor)

    If (m_exists AndAlso m_highlight) Then
      ' The rectangle is inset by the padding and shrunk one extra pixel so the outline's right
      ' and bottom edges stay inside the control.
      Dim rec As Rectangle = New Rectangle(Me.Padding.Left, Me.Padding.Top, Me.Width - (Me.Padding.Horizontal + 1), Me.Height - (Me.Padding.Vertical + 1))
      Dim path As GraphicsPath = Grasshopper.GUI.Canvas.GH_CapsuleRenderEngine.CreateRoundedRectangle(rec, 5)
      Dim pen As Pen = New Pen(Color.FromArgb(128, 50, 125, 165), 1.0F)
      Dim brush As Brush = New SolidBrush(Color.FromArgb(128, 155, 210, 250))

      e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
      e.Graphics.FillPath(brush, path)
      e.Graphics.DrawPath(pen, path)

      pen.Dispose()
      brush.Dispose()
      path.Dispose()
    End If

    If (Not (m_icon Is Nothing)) Then
      e.Graphics.DrawImage(m_icon, Me.Padding.Left, Me.Padding.Top, m_icon.Width, m_icon.Height)
    End If

    If (Not String.IsNullOrEmpty(m_filename)) Then
      Dim sf As New StringFormat()
      sf.Alignment = StringAlignment.Near
      sf.LineAlignment = StringAlignment.Center
      sf.Trimming = StringTrimming.EllipsisCharacter
      sf.FormatFlags = StringFormatFlags.NoClip

      ' The text box starts after the icon, so the name sits to its right and is trimmed with an
      ' ellipsis when it does not fit.
      Dim bnd As Rectangle = New Rectangle(Me.Padding.Left, Me.Padding.Top, Me.Width - Me.Padding.Horizontal, Me.Height - Me.Padding.Vertical)
      If Not (m_icon Is Nothing) Then
        bnd.X += m_icon.Width
        bnd.Width -= m_icon.Width
      End If

      e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_ClearType
      If (m_exists) Then
        e.Graphics.DrawString(String.Format("{0}{1}", m_filename, m_fileextension), Me.Font, Brushes.Black, bnd, sf)
      Else
        ' Missing files are drawn in black at alpha 100 so they look greyed out.
        Using fade As New SolidBrush(Color.FromArgb(100, System.Drawing.Color.Black))
          e.Graphics.DrawString(String.Format("{0}{1}", m_filename, m_fileextension), Me.Font, fade, bnd, sf)
        End Using
      End If
      sf.Dispose()
    End If

  End Sub

  ''' <summary>
  ''' Left empty so base painting is skipped; everything is drawn in OnPaintBackground.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

  End Sub

  Private Sub GH_MRU_Label_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
    m_highlight = True
    ' Refresh repaints at once, so the highlight follows the pointer.
    Me.Refresh()
  End Sub

  Private Sub GH_MRU_Label_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
    m_highlight = False
    Me.Refresh()
  End Sub

End Class
End Namespace
