Imports System.Drawing.Text

Namespace Grasshopper.GUI
  ''' <summary>
  ''' List of the installed font families, each drawn in its own face. Picking a family, or setting
  ''' the size or style, sets the list's Font to the font they make (raising FontChanged).
  ''' </summary>
  Public Class GH_FontList
    Inherits ListBox

    Private m_family As FontFamily = SystemFonts.DefaultFont.FontFamily
    Private m_size As Single = 8.25F
    Private m_style As FontStyle = FontStyle.Regular
    Private m_text As String = ""
    Private m_filter As String = ""
    Private m_ignore As Boolean = False

    Public Sub New()
      DrawMode = DrawMode.OwnerDrawFixed
      ItemHeight = 24
      IntegralHeight = False
      RecreateFontList()
    End Sub

    ''' <summary>Sample text drawn for every family; the family name is drawn when it is empty.</summary>
    Public Property DisplayText() As String
      Get
        Return m_text
      End Get
      Set(value As String)
        m_text = If(value, "")
      End Set
    End Property
    ''' <summary>Only families whose name contains this text are listed (see RecreateFontList).</summary>
    Public Property Filter() As String
      Get
        Return m_filter
      End Get
      Set(value As String)
        m_filter = If(value, "")
      End Set
    End Property

    Public Property FontFamily() As FontFamily
      Get
        Return m_family
      End Get
      Set(value As FontFamily)
        If value Is Nothing Then Return
        m_family = value
        m_ignore = True
        SelectedIndex = Items.IndexOf(value.Name)
        m_ignore = False
        UpdateFont()
      End Set
    End Property
    Public Property FontSize() As Single
      Get
        Return m_size
      End Get
      Set(value As Single)
        m_size = value
        UpdateFont()
      End Set
    End Property
    Public Property FontStyle() As FontStyle
      Get
        Return m_style
      End Get
      Set(value As FontStyle)
        m_style = value
        UpdateFont()
      End Set
    End Property

    ''' <summary>
    ''' Gets a new font of the current family, size and style (Regular when the family lacks the style).
    ''' </summary>
    Public Function CreateFont() As Font
      Dim style As FontStyle = m_style
      If Not m_family.IsStyleAvailable(style) Then style = FontStyle.Regular
      Return New Font(m_family, Math.Max(m_size, 1.0F), style, GraphicsUnit.Point)
    End Function

    Private Sub UpdateFont()
      Me.Font = CreateFont()
    End Sub

    ''' <summary>
    ''' Lists the installed families again through the current filter and reselects the current one.
    ''' </summary>
    Public Sub RecreateFontList()
      m_ignore = True
      BeginUpdate()
      Items.Clear()
      Using fonts As New InstalledFontCollection()
        For Each family As FontFamily In fonts.Families
          If m_filter.Length = 0 OrElse family.Name.IndexOf(m_filter, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Items.Add(family.Name)
          End If
        Next
      End Using
      EndUpdate()
      SelectedIndex = Items.IndexOf(m_family.Name)
      m_ignore = False
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
      MyBase.OnSelectedIndexChanged(e)
      If m_ignore OrElse SelectedIndex < 0 Then Return
      m_family = New FontFamily(CStr(Items(SelectedIndex)))
      UpdateFont()
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
      e.DrawBackground()
      If e.Index < 0 OrElse e.Index >= Items.Count Then Return
      Dim name As String = CStr(Items(e.Index))
      Dim text As String = If(m_text.Length = 0, name, m_text)
      Dim sample As Font = Nothing
      Try
        Dim family As New FontFamily(name)
        Dim style As FontStyle = If(family.IsStyleAvailable(FontStyle.Regular), FontStyle.Regular, FontStyle.Bold)
        sample = New Font(family, 11.0F, style, GraphicsUnit.Point)
      Catch ex As Exception
        sample = New Font(SystemFonts.DefaultFont, FontStyle.Regular)
      End Try
      TextRenderer.DrawText(e.Graphics, text, sample, e.Bounds, e.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
      sample.Dispose()
      e.DrawFocusRectangle()
    End Sub
  End Class
End Namespace
