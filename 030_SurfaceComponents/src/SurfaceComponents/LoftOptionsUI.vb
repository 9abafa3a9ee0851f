Imports Eto.Forms

Namespace SurfaceComponents.SurfaceComponents
  ''' <summary>
  ''' The options of a loft, as the Loft Options dialog shows them: the loft type, whether the loft
  ''' closes, whether seams are aligned, and how the sections are rebuilt or refitted.
  ''' </summary>
  Public Class LoftOptionsUI
    Inherits Panel

    Public Shared ReadOnly LoftTypes As String() = {"Normal", "Loose", "Tight", "Straight", "Developable", "Uniform"}

    Private ReadOnly m_type As New DropDown()
    Private ReadOnly m_closed As New CheckBox() With {.Text = "Closed loft"}
    Private ReadOnly m_seams As New CheckBox() With {.Text = "Align seams", .Checked = True}
    Private ReadOnly m_rebuild As New CheckBox() With {.Text = "Rebuild with"}
    Private ReadOnly m_points As New NumericStepper() With {.MinValue = 2, .Value = 10, .DecimalPlaces = 0}
    Private ReadOnly m_refit As New CheckBox() With {.Text = "Refit within"}
    Private ReadOnly m_tolerance As New NumericStepper() With {.MinValue = 0, .Value = 0.01, .DecimalPlaces = 4}

    Public Sub New()
      For Each name As String In LoftTypes
        m_type.Items.Add(name)
      Next
      m_type.SelectedIndex = 0
      ' Rebuilding and refitting exclude each other.
      AddHandler m_rebuild.CheckedChanged, Sub(s, e) If m_rebuild.Checked = True Then m_refit.Checked = False
      AddHandler m_refit.CheckedChanged, Sub(s, e) If m_refit.Checked = True Then m_rebuild.Checked = False

      Dim layout As New DynamicLayout() With {.Spacing = New Eto.Drawing.Size(4, 4)}
      layout.AddRow(New Label() With {.Text = "Style"}, m_type)
      layout.AddRow(m_closed)
      layout.AddRow(m_seams)
      layout.AddRow(m_rebuild, m_points)
      layout.AddRow(m_refit, m_tolerance)
      Content = layout
    End Sub

    ''' <summary>
    ''' Index into LoftTypes.
    ''' </summary>
    Public Property LoftType As Integer
      Get
        Return m_type.SelectedIndex
      End Get
      Set(value As Integer)
        m_type.SelectedIndex = Math.Max(0, Math.Min(LoftTypes.Length - 1, value))
      End Set
    End Property

    Public Property Closed As Boolean
      Get
        Return m_closed.Checked = True
      End Get
      Set(value As Boolean)
        m_closed.Checked = value
      End Set
    End Property

    Public Property AlignSeams As Boolean
      Get
        Return m_seams.Checked = True
      End Get
      Set(value As Boolean)
        m_seams.Checked = value
      End Set
    End Property

    ''' <summary>
    ''' The control point count the sections are rebuilt with, or 0 when they are not rebuilt.
    ''' </summary>
    Public Property RebuildPointCount As Integer
      Get
        If m_rebuild.Checked = True Then Return CInt(m_points.Value)
        Return 0
      End Get
      Set(value As Integer)
        m_rebuild.Checked = value > 0
        If value > 0 Then m_points.Value = Math.Max(2, value)
      End Set
    End Property

    ''' <summary>
    ''' The tolerance the sections are refitted within, or 0 when they are not refitted.
    ''' </summary>
    Public Property RefitTolerance As Double
      Get
        If m_refit.Checked = True Then Return m_tolerance.Value
        Return 0
      End Get
      Set(value As Double)
        m_refit.Checked = value > 0
        If value > 0 Then m_tolerance.Value = value
      End Set
    End Property
  End Class
End Namespace
