Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Graphs

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Dialog that edits a copy of a graph container: the x and y domains the unit graph is mapped
  ''' onto. The container given to SetGraph is left alone; Graph holds the edited copy.
  ''' </summary>
  Public Class GH_GraphEditor
    Inherits Form

    Private m_graph As GH_GraphContainer
    Private ReadOnly m_x0 As NumericUpDown = CreateField()
    Private ReadOnly m_x1 As NumericUpDown = CreateField()
    Private ReadOnly m_y0 As NumericUpDown = CreateField()
    Private ReadOnly m_y1 As NumericUpDown = CreateField()

    Public Sub New()
      Text = "Graph Editor"
      FormBorderStyle = FormBorderStyle.FixedDialog
      MinimizeBox = False
      MaximizeBox = False
      ShowInTaskbar = False
      StartPosition = FormStartPosition.Manual

      Dim table As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .Padding = New Padding(8), .AutoSize = True}
      table.Controls.Add(New Label() With {.Text = "X domain", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
      table.Controls.Add(m_x0, 1, 0)
      table.Controls.Add(m_x1, 2, 0)
      table.Controls.Add(New Label() With {.Text = "Y domain", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 1)
      table.Controls.Add(m_y0, 1, 1)
      table.Controls.Add(m_y1, 2, 1)

      Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
      Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
      AddHandler ok.Click, AddressOf OkClick
      table.Controls.Add(ok, 1, 2)
      table.Controls.Add(cancel, 2, 2)
      AcceptButton = ok
      CancelButton = cancel

      Controls.Add(table)
      AutoSize = True
      AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Private Shared Function CreateField() As NumericUpDown
      Return New NumericUpDown() With {.DecimalPlaces = 4, .Minimum = -1000000000D, .Maximum = 1000000000D, .Width = 90}
    End Function

    ''' <summary>
    ''' Loads a duplicate of the container (and its graph) into the dialog.
    ''' </summary>
    Public Sub SetGraph(ByVal container As GH_GraphContainer)
      m_graph = container.Duplicate()
      m_x0.Value = Convert.ToDecimal(m_graph.X0)
      m_x1.Value = Convert.ToDecimal(m_graph.X1)
      m_y0.Value = Convert.ToDecimal(m_graph.Y0)
      m_y1.Value = Convert.ToDecimal(m_graph.Y1)
    End Sub

    ''' <summary>
    ''' The edited copy of the container.
    ''' </summary>
    Public ReadOnly Property Graph As GH_GraphContainer
      Get
        Return m_graph
      End Get
    End Property

    ''' <summary>
    ''' OK writes the domains shown into the copy.
    ''' </summary>
    Private Sub OkClick(ByVal sender As Object, ByVal e As EventArgs)
      If m_graph Is Nothing Then Return
      m_graph.X0 = Convert.ToDouble(m_x0.Value)
      m_graph.X1 = Convert.ToDouble(m_x1.Value)
      m_graph.Y0 = Convert.ToDouble(m_y0.Value)
      m_graph.Y1 = Convert.ToDouble(m_y1.Value)
      m_graph.ClearCaches()
    End Sub
  End Class
End Namespace
