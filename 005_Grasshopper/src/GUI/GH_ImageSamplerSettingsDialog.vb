Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Edits the settings of an image sampler: the image file and how it is kept, the sampling
  ''' domain, wrapping, filter and interpolation. The sampler is only changed by ApplySettings;
  ''' RevertSettings puts back the values it had when it was assigned.
  ''' </summary>
  Public Class GH_ImageSamplerSettingsDialog
    Inherits Form

    Friend WithEvents txtFile As TextBox
    Friend WithEvents chkSaveInFile As CheckBox
    Friend WithEvents chkAutoUpdate As CheckBox
    Friend WithEvents chkInterpolate As CheckBox
    Friend WithEvents cmbWrap As ComboBox
    Friend WithEvents cmbFilter As ComboBox
    Friend WithEvents numU0 As NumericUpDown
    Friend WithEvents numU1 As NumericUpDown
    Friend WithEvents numV0 As NumericUpDown
    Friend WithEvents numV1 As NumericUpDown

    Private m_sampler As GH_ImageSampler
    ''' <summary>
    ''' m_file through m_domain are a snapshot of the sampler taken when Sampler is assigned; only
    ''' the Sampler setter changes them, so RevertSettings can restore those values even after
    ''' ApplySettings has run.
    ''' </summary>
    Private m_file As String
    Private m_saveInFile As Boolean
    Private m_autoUpdate As Boolean
    Private m_interpolate As Boolean
    Private m_wrap As WrapMode
    Private m_filter As GH_SamplingFilter
    Private m_domain As UVInterval

    Public Sub New()
      Text = "Image Sampler Settings"
      FormBorderStyle = FormBorderStyle.FixedToolWindow
      StartPosition = FormStartPosition.Manual
      ShowInTaskbar = False
      ClientSize = New Size(360, 300)

      txtFile = New TextBox With {.Dock = DockStyle.Fill}
      chkSaveInFile = New CheckBox With {.Text = "Store image in document", .Dock = DockStyle.Fill}
      chkAutoUpdate = New CheckBox With {.Text = "Reload when the file changes", .Dock = DockStyle.Fill}
      chkInterpolate = New CheckBox With {.Text = "Interpolate samples", .Dock = DockStyle.Fill}
      cmbWrap = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
      ' Only these three WrapMode values can be picked. If the sampler holds another mode, cmbWrap
      ' may be left with no selection, and ApplySettings then leaves the sampler's wrap mode as it
      ' is.
      cmbWrap.Items.AddRange(New Object() {WrapMode.Clamp, WrapMode.Tile, WrapMode.TileFlipXY})
      cmbFilter = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
      ' Every GH_SamplingFilter value is listed, so any filter the sampler holds has a matching
      ' item.
      For Each filter As GH_SamplingFilter In [Enum].GetValues(GetType(GH_SamplingFilter))
        cmbFilter.Items.Add(filter)
      Next
      numU0 = NewNumber() : numU1 = NewNumber() : numV0 = NewNumber() : numV1 = NewNumber()

      Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .Padding = New Padding(4)}
      layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
      layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
      layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
      AddRow(layout, "File", txtFile, Nothing)
      AddRow(layout, "", chkSaveInFile, Nothing)
      AddRow(layout, "", chkAutoUpdate, Nothing)
      AddRow(layout, "U domain", numU0, numU1)
      AddRow(layout, "V domain", numV0, numV1)
      AddRow(layout, "Wrapping", cmbWrap, Nothing)
      AddRow(layout, "Channel", cmbFilter, Nothing)
      AddRow(layout, "", chkInterpolate, Nothing)

      Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Width = 75}
      Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Width = 75}
      Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
      buttons.Controls.Add(cancel)
      ' With RightToLeft flow the first control added sits rightmost, so Cancel ends up right of
      ' OK.
      buttons.Controls.Add(ok)
      AddRow(layout, "", buttons, Nothing)
      Controls.Add(layout)
      AcceptButton = ok
      CancelButton = cancel
    End Sub

    Private Shared Function NewNumber() As NumericUpDown
      ' NumericUpDown throws when Value is set outside Minimum to Maximum, so a sampler domain
      ' bound beyond plus or minus 1,000,000 makes the Sampler setter throw at the numU0 to numV1
      ' assignments.
      Return New NumericUpDown With {.DecimalPlaces = 3, .Minimum = -1000000D, .Maximum = 1000000D, .Increment = 0.1D, .Dock = DockStyle.Fill}
    End Function

    Private Shared Sub AddRow(ByVal layout As TableLayoutPanel, ByVal caption As String, ByVal first As Control, ByVal second As Control)
      ' Each call appends one row. For example, the first call sees RowCount 0, fills row 0 and
      ' leaves RowCount at 1. The caption goes in the fixed 80-pixel column. A lone control spans
      ' both percent columns.
      Dim row As Integer = layout.RowCount
      layout.RowCount += 1
      layout.Controls.Add(New Label With {.Text = caption, .TextAlign = ContentAlignment.MiddleRight, .Dock = DockStyle.Fill}, 0, row)
      layout.Controls.Add(first, 1, row)
      If second Is Nothing Then
        layout.SetColumnSpan(first, 2)
      Else
        layout.Controls.Add(second, 2, row)
      End If
    End Sub

    ''' <summary>The sampler to edit; assigning it fills the dialog and remembers its values.</summary>
    Public Property Sampler As GH_ImageSampler
      Get
        Return m_sampler
      End Get
      Set(value As GH_ImageSampler)
        ' Assigning Nothing keeps the previous snapshot and control values. With m_sampler set to
        ' Nothing, ApplySettings and RevertSettings do nothing.
        m_sampler = value
        If value Is Nothing Then Return
        m_file = value.ImageFilePath
        m_saveInFile = value.ImageSaveInFile
        m_autoUpdate = value.ImageAutoUpdate
        m_interpolate = value.SamplerInterpolate
        m_wrap = value.SamplerWrapMode
        m_filter = value.SamplerFilter
        m_domain = value.SamplerDomain

        ' A Nothing path shows as empty text. ApplySettings writes txtFile.Text back, so after OK
        ' the path is an empty string, not Nothing.
        txtFile.Text = If(m_file, String.Empty)
        chkSaveInFile.Checked = m_saveInFile
        chkAutoUpdate.Checked = m_autoUpdate
        chkInterpolate.Checked = m_interpolate
        cmbWrap.SelectedItem = m_wrap
        cmbFilter.SelectedItem = m_filter
        numU0.Value = CDec(m_domain.U.T0) : numU1.Value = CDec(m_domain.U.T1)
        numV0.Value = CDec(m_domain.V.T0) : numV1.Value = CDec(m_domain.V.T1)
      End Set
    End Property

    ''' <summary>Writes the dialog values into the sampler.</summary>
    Public Sub ApplySettings()
      If m_sampler Is Nothing Then Return
      m_sampler.ImageFilePath = txtFile.Text
      m_sampler.ImageSaveInFile = chkSaveInFile.Checked
      m_sampler.ImageAutoUpdate = chkAutoUpdate.Checked
      m_sampler.SamplerInterpolate = chkInterpolate.Checked
      ' Reading SelectedItem unboxes the enum. The guard keeps the sampler's own value when the
      ' combo has no selection.
      If cmbWrap.SelectedItem IsNot Nothing Then m_sampler.SamplerWrapMode = CType(cmbWrap.SelectedItem, WrapMode)
      If cmbFilter.SelectedItem IsNot Nothing Then m_sampler.SamplerFilter = CType(cmbFilter.SelectedItem, GH_SamplingFilter)
      ' Decimal widens to Double for the Interval constructor. T0 and T1 are passed as entered,
      ' with no ordering check, so a reversed interval is written as it is.
      m_sampler.SamplerDomain = New UVInterval(New Rhino.Geometry.Interval(numU0.Value, numU1.Value), New Rhino.Geometry.Interval(numV0.Value, numV1.Value))
    End Sub

    ''' <summary>Puts back the values the sampler had when it was assigned.</summary>
    Public Sub RevertSettings()
      If m_sampler Is Nothing Then Return
      ' Only the file path is compared first; the other settings are written unconditionally. VB's
      ' string <> treats Nothing and "" as equal, so an empty path snapshot does not overwrite an
      ' empty current path.
      If m_sampler.ImageFilePath <> m_file Then m_sampler.ImageFilePath = m_file
      m_sampler.ImageSaveInFile = m_saveInFile
      m_sampler.ImageAutoUpdate = m_autoUpdate
      m_sampler.SamplerInterpolate = m_interpolate
      m_sampler.SamplerWrapMode = m_wrap
      m_sampler.SamplerFilter = m_filter
      m_sampler.SamplerDomain = m_domain
    End Sub
  End Class
End Namespace
