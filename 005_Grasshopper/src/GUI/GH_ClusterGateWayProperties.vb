Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Edits the name, nickname and description of a cluster input or output hook.
  ''' </summary>
  Public Class GH_ClusterGateWayProperties
    Inherits Form

    ''' <summary>
    ''' These are created in the constructor. The Custom properties return their text exactly as
    ''' typed, without trimming.
    ''' </summary>
    Friend WithEvents txtName As TextBox
    Friend WithEvents txtNickName As TextBox
    Friend WithEvents txtDescription As TextBox

    Public Sub New()
      Text = "Cluster Hook Properties"
      FormBorderStyle = FormBorderStyle.FixedToolWindow
      ' With a manual start position, the caller must place the form before showing it.
      StartPosition = FormStartPosition.Manual
      ShowInTaskbar = False
      ClientSize = New Size(320, 170)

      ' Labels sit in a fixed 80 px column and the editors fill the rest. Rows 0 to 2 hold the
      ' three fields and row 3 holds the buttons.
      Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 4, .Padding = New Padding(4)}
      layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
      layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
      txtName = New TextBox With {.Dock = DockStyle.Fill}
      txtNickName = New TextBox With {.Dock = DockStyle.Fill}
      ' The description box is multiline with a 60 px height, which makes its row taller than the
      ' single-line rows.
      txtDescription = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .Height = 60}
      layout.Controls.Add(New Label With {.Text = "Name", .TextAlign = ContentAlignment.MiddleRight, .Dock = DockStyle.Fill}, 0, 0)
      layout.Controls.Add(txtName, 1, 0)
      layout.Controls.Add(New Label With {.Text = "Nickname", .TextAlign = ContentAlignment.MiddleRight, .Dock = DockStyle.Fill}, 0, 1)
      layout.Controls.Add(txtNickName, 1, 1)
      layout.Controls.Add(New Label With {.Text = "Description", .TextAlign = ContentAlignment.TopRight, .Dock = DockStyle.Fill}, 0, 2)
      layout.Controls.Add(txtDescription, 1, 2)

      ' Each button's DialogResult closes a modally shown form with that result, so neither button
      ' needs a click handler.
      Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Width = 75}
      Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Width = 75}
      ' In a right-to-left flow the first control added, Cancel, sits at the right edge, with OK
      ' to its left.
      Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
      buttons.Controls.Add(cancel)
      buttons.Controls.Add(ok)
      layout.Controls.Add(buttons, 0, 3)
      ' The button row spans both columns, so it uses the full width rather than only the 80 px
      ' label column.
      layout.SetColumnSpan(buttons, 2)
      Controls.Add(layout)
      ' Enter presses OK and Escape presses Cancel. Enter accepts even inside the description box,
      ' because that box does not set AcceptsReturn.
      AcceptButton = ok
      CancelButton = cancel
    End Sub

    ''' <summary>The name as typed; empty text means the hook takes the name of its target.</summary>
    Public ReadOnly Property CustomName As String
      Get
        Return txtName.Text
      End Get
    End Property
    Public ReadOnly Property CustomNickName As String
      Get
        Return txtNickName.Text
      End Get
    End Property
    Public ReadOnly Property CustomDescription As String
      Get
        Return txtDescription.Text
      End Get
    End Property
  End Class
End Namespace
