Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Edits the names, icon and author data of a cluster.
  ''' </summary>
  Public Class GH_ClusterPropertiesEditor
    Inherits Form

    ''' <summary>
    ''' These editors are created in the constructor. Because iconPicker is declared WithEvents,
    ''' assigning it there attaches the Handles clause of iconPicker_IconChanged.
    ''' </summary>
    Friend WithEvents txtName As TextBox
    Friend WithEvents txtNickName As TextBox
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents iconPicker As GH_IconPicker
    Friend WithEvents txtAuthor As TextBox
    Friend WithEvents txtCompany As TextBox
    Friend WithEvents txtAddress As TextBox
    Friend WithEvents txtCopyright As TextBox

    ''' <summary>
    ''' Only OnShown sets this back to False. After that, any IconChanged event leaves it True for
    ''' as long as the form stays open.
    ''' </summary>
    Private m_iconModified As Boolean

    Public Sub New()
      Text = "Cluster Properties"
      FormBorderStyle = FormBorderStyle.FixedToolWindow
      StartPosition = FormStartPosition.Manual
      ShowInTaskbar = False
      ClientSize = New Size(360, 300)

      ' The grid has nine rows: eight label and editor pairs filled by the loop below, then the
      ' button panel in the last row.
      Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 9, .Padding = New Padding(4)}
      layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
      layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
      txtName = New TextBox With {.Dock = DockStyle.Fill}
      txtNickName = New TextBox With {.Dock = DockStyle.Fill}
      txtDescription = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .Height = 48}
      ' The icon picker does not fill its cell. It keeps a fixed 32 x 32 size and accepts drag and
      ' drop.
      iconPicker = New GH_IconPicker With {.Size = New Size(32, 32), .AllowDrop = True}
      txtAuthor = New TextBox With {.Dock = DockStyle.Fill}
      txtCompany = New TextBox With {.Dock = DockStyle.Fill}
      txtAddress = New TextBox With {.Dock = DockStyle.Fill}
      txtCopyright = New TextBox With {.Dock = DockStyle.Fill}
      ' Pairs are laid out in array order, one per row, so reordering the array reorders the form.
      ' After the loop, row is 8, which puts the buttons under the last pair.
      Dim row As Integer = 0
      For Each entry As KeyValuePair(Of String, Control) In New KeyValuePair(Of String, Control)() {
          New KeyValuePair(Of String, Control)("Name", txtName),
          New KeyValuePair(Of String, Control)("Nickname", txtNickName),
          New KeyValuePair(Of String, Control)("Description", txtDescription),
          New KeyValuePair(Of String, Control)("Icon", iconPicker),
          New KeyValuePair(Of String, Control)("Author", txtAuthor),
          New KeyValuePair(Of String, Control)("Company", txtCompany),
          New KeyValuePair(Of String, Control)("Contact", txtAddress),
          New KeyValuePair(Of String, Control)("Copyright", txtCopyright)}
        layout.Controls.Add(New Label With {.Text = entry.Key, .TextAlign = ContentAlignment.MiddleRight, .Dock = DockStyle.Fill}, 0, row)
        layout.Controls.Add(entry.Value, 1, row)
        row += 1
      Next

      Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Width = 75}
      Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Width = 75}
      Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
      buttons.Controls.Add(cancel)
      buttons.Controls.Add(ok)
      layout.Controls.Add(buttons, 0, row)
      layout.SetColumnSpan(buttons, 2)
      Controls.Add(layout)
      AcceptButton = ok
      CancelButton = cancel
    End Sub

    ''' <summary>
    ''' Any icon assigned before the form is shown is discarded from the flag. The starting icon
    ''' therefore has to be set before ShowDialog, or it would count as a change.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
      MyBase.OnShown(e)
      ' Setting the starting icon also raises the picker's event; only later changes count.
      m_iconModified = False
    End Sub

    Private Sub iconPicker_IconChanged(sender As Object, e As EventArgs) Handles iconPicker.IconChanged
      m_iconModified = True
    End Sub

    ''' <summary>Whether the user gave the cluster a new icon while the dialog was open.</summary>
    Public ReadOnly Property IconModified As Boolean
      Get
        ' The flag records that IconChanged fired after showing. It does not say whether the final
        ' icon differs from the starting one.
        Return m_iconModified
      End Get
    End Property
  End Class
End Namespace
