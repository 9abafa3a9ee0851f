Namespace Grasshopper.GUI.Alignment

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GH_AlignControl
  Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing Then
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub 'Dispose

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.tblData = New System.Windows.Forms.TableLayoutPanel
    Me.pnlHorizontal_01 = New System.Windows.Forms.Panel
    Me.pnlHorizontal_00 = New System.Windows.Forms.Panel
    Me.pnlVertical_01 = New System.Windows.Forms.Panel
    Me.pnlVertical_00 = New System.Windows.Forms.Panel
    Me.pnlBottom_01 = New System.Windows.Forms.Panel
    Me.pnlTop_01 = New System.Windows.Forms.Panel
    Me.pnlRight_01 = New System.Windows.Forms.Panel
    Me.pnlLeft_01 = New System.Windows.Forms.Panel
    Me.pnlTop_00 = New System.Windows.Forms.Panel
    Me.pnlLeft_00 = New System.Windows.Forms.Panel
    Me.pnlBottom_00 = New System.Windows.Forms.Panel
    Me.pnlRight_00 = New System.Windows.Forms.Panel
    Me.pnlPreview = New Grasshopper.GUI.GH_DoubleBufferedPanel()
    Me.tblData.SuspendLayout()
    Me.SuspendLayout()
    '
    'tblData
    '
    Me.tblData.ColumnCount = 7
    Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
    Me.tblData.Controls.Add(Me.pnlHorizontal_01, 6, 3)
    Me.tblData.Controls.Add(Me.pnlHorizontal_00, 0, 3)
    Me.tblData.Controls.Add(Me.pnlVertical_01, 3, 6)
    Me.tblData.Controls.Add(Me.pnlVertical_00, 3, 0)
    Me.tblData.Controls.Add(Me.pnlBottom_01, 6, 5)
    Me.tblData.Controls.Add(Me.pnlTop_01, 6, 1)
    Me.tblData.Controls.Add(Me.pnlRight_01, 5, 6)
    Me.tblData.Controls.Add(Me.pnlLeft_01, 1, 6)
    Me.tblData.Controls.Add(Me.pnlTop_00, 0, 1)
    Me.tblData.Controls.Add(Me.pnlLeft_00, 1, 0)
    Me.tblData.Controls.Add(Me.pnlBottom_00, 0, 5)
    Me.tblData.Controls.Add(Me.pnlRight_00, 5, 0)
    Me.tblData.Controls.Add(Me.pnlPreview, 1, 1)
    Me.tblData.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblData.Location = New System.Drawing.Point(0, 0)
    Me.tblData.Name = "tblData"
    Me.tblData.RowCount = 7
    Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblData.Size = New System.Drawing.Size(200, 200)
    Me.tblData.TabIndex = 1
    '
    'pnlHorizontal_01
    '
    Me.pnlHorizontal_01.BackgroundImage = My.Resources.Resources.Align_Horizontal
    Me.pnlHorizontal_01.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlHorizontal_01.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlHorizontal_01.Location = New System.Drawing.Point(168, 85)
    Me.pnlHorizontal_01.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlHorizontal_01.Name = "pnlHorizontal_01"
    Me.pnlHorizontal_01.Size = New System.Drawing.Size(32, 30)
    Me.pnlHorizontal_01.TabIndex = 11
    '
    'pnlHorizontal_00
    '
    Me.pnlHorizontal_00.BackgroundImage = My.Resources.Resources.Align_Horizontal
    Me.pnlHorizontal_00.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlHorizontal_00.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlHorizontal_00.Location = New System.Drawing.Point(0, 85)
    Me.pnlHorizontal_00.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlHorizontal_00.Name = "pnlHorizontal_00"
    Me.pnlHorizontal_00.Size = New System.Drawing.Size(30, 30)
    Me.pnlHorizontal_00.TabIndex = 10
    '
    'pnlVertical_01
    '
    Me.pnlVertical_01.BackgroundImage = My.Resources.Resources.Align_Vertical
    Me.pnlVertical_01.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlVertical_01.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlVertical_01.Location = New System.Drawing.Point(84, 170)
    Me.pnlVertical_01.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlVertical_01.Name = "pnlVertical_01"
    Me.pnlVertical_01.Size = New System.Drawing.Size(30, 30)
    Me.pnlVertical_01.TabIndex = 9
    '
    'pnlVertical_00
    '
    Me.pnlVertical_00.BackgroundImage = My.Resources.Resources.Align_Vertical
    Me.pnlVertical_00.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlVertical_00.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlVertical_00.Location = New System.Drawing.Point(84, 0)
    Me.pnlVertical_00.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlVertical_00.Name = "pnlVertical_00"
    Me.pnlVertical_00.Size = New System.Drawing.Size(30, 30)
    Me.pnlVertical_00.TabIndex = 8
    '
    'pnlBottom_01
    '
    Me.pnlBottom_01.BackgroundImage = My.Resources.Resources.Align_Bottom
    Me.pnlBottom_01.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlBottom_01.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlBottom_01.Location = New System.Drawing.Point(168, 140)
    Me.pnlBottom_01.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlBottom_01.Name = "pnlBottom_01"
    Me.pnlBottom_01.Size = New System.Drawing.Size(32, 30)
    Me.pnlBottom_01.TabIndex = 7
    '
    'pnlTop_01
    '
    Me.pnlTop_01.BackgroundImage = My.Resources.Resources.Align_Top
    Me.pnlTop_01.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlTop_01.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlTop_01.Location = New System.Drawing.Point(168, 30)
    Me.pnlTop_01.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlTop_01.Name = "pnlTop_01"
    Me.pnlTop_01.Size = New System.Drawing.Size(32, 30)
    Me.pnlTop_01.TabIndex = 6
    '
    'pnlRight_01
    '
    Me.pnlRight_01.BackgroundImage = My.Resources.Resources.Align_Right
    Me.pnlRight_01.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlRight_01.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlRight_01.Location = New System.Drawing.Point(138, 170)
    Me.pnlRight_01.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlRight_01.Name = "pnlRight_01"
    Me.pnlRight_01.Size = New System.Drawing.Size(30, 30)
    Me.pnlRight_01.TabIndex = 5
    '
    'pnlLeft_01
    '
    Me.pnlLeft_01.BackgroundImage = My.Resources.Resources.Align_Left
    Me.pnlLeft_01.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlLeft_01.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlLeft_01.Location = New System.Drawing.Point(30, 170)
    Me.pnlLeft_01.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlLeft_01.Name = "pnlLeft_01"
    Me.pnlLeft_01.Size = New System.Drawing.Size(30, 30)
    Me.pnlLeft_01.TabIndex = 4
    '
    'pnlTop_00
    '
    Me.pnlTop_00.BackgroundImage = My.Resources.Resources.Align_Top
    Me.pnlTop_00.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlTop_00.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlTop_00.Location = New System.Drawing.Point(0, 30)
    Me.pnlTop_00.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlTop_00.Name = "pnlTop_00"
    Me.pnlTop_00.Size = New System.Drawing.Size(30, 30)
    Me.pnlTop_00.TabIndex = 0
    '
    'pnlLeft_00
    '
    Me.pnlLeft_00.BackgroundImage = My.Resources.Resources.Align_Left
    Me.pnlLeft_00.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlLeft_00.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlLeft_00.Location = New System.Drawing.Point(30, 0)
    Me.pnlLeft_00.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlLeft_00.Name = "pnlLeft_00"
    Me.pnlLeft_00.Size = New System.Drawing.Size(30, 30)
    Me.pnlLeft_00.TabIndex = 1
    '
    'pnlBottom_00
    '
    Me.pnlBottom_00.BackgroundImage = My.Resources.Resources.Align_Bottom
    Me.pnlBottom_00.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlBottom_00.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlBottom_00.Location = New System.Drawing.Point(0, 140)
    Me.pnlBottom_00.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlBottom_00.Name = "pnlBottom_00"
    Me.pnlBottom_00.Size = New System.Drawing.Size(30, 30)
    Me.pnlBottom_00.TabIndex = 2
    '
    'pnlRight_00
    '
    Me.pnlRight_00.BackgroundImage = My.Resources.Resources.Align_Right
    Me.pnlRight_00.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.pnlRight_00.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlRight_00.Location = New System.Drawing.Point(138, 0)
    Me.pnlRight_00.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlRight_00.Name = "pnlRight_00"
    Me.pnlRight_00.Size = New System.Drawing.Size(30, 30)
    Me.pnlRight_00.TabIndex = 3
    '
    'pnlPreview
    '
    Me.tblData.SetColumnSpan(Me.pnlPreview, 5)
    Me.pnlPreview.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlPreview.Location = New System.Drawing.Point(33, 33)
    Me.pnlPreview.Name = "pnlPreview"
    Me.tblData.SetRowSpan(Me.pnlPreview, 5)
    Me.pnlPreview.Size = New System.Drawing.Size(132, 134)
    Me.pnlPreview.TabIndex = 12
    '
    'GH_AlignControl
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Window
    Me.Controls.Add(Me.tblData)
    Me.Name = "GH_AlignControl"
    Me.Size = New System.Drawing.Size(200, 200)
    Me.tblData.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

#End Region

  Private WithEvents tblData As System.Windows.Forms.TableLayoutPanel
  Private WithEvents pnlTop_00 As System.Windows.Forms.Panel
  Private WithEvents pnlLeft_00 As System.Windows.Forms.Panel
  Private WithEvents pnlBottom_00 As System.Windows.Forms.Panel
  Private WithEvents pnlRight_00 As System.Windows.Forms.Panel
  Private WithEvents pnlLeft_01 As System.Windows.Forms.Panel
  Private WithEvents pnlRight_01 As System.Windows.Forms.Panel
  Private WithEvents pnlTop_01 As System.Windows.Forms.Panel
  Private WithEvents pnlBottom_01 As System.Windows.Forms.Panel
  Private WithEvents pnlVertical_00 As System.Windows.Forms.Panel
  Private WithEvents pnlVertical_01 As System.Windows.Forms.Panel
  Private WithEvents pnlHorizontal_01 As System.Windows.Forms.Panel
  Private WithEvents pnlHorizontal_00 As System.Windows.Forms.Panel
  Friend WithEvents pnlPreview As GH_DoubleBufferedPanel

End Class

End Namespace
