Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing

Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MessageMustReadWindow
#Region " Windows Form Designer generated code "
  Inherits System.Windows.Forms.Form

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  <DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.TextLabel = New System.Windows.Forms.Label()
    Me.CloseButton = New System.Windows.Forms.Button()
    Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
    Me.TitleLabel = New System.Windows.Forms.Label()
    Me.lblSignal = New Grasshopper.GUI.GH_Label()
    Me.Timer = New System.Windows.Forms.Timer(Me.components)
    Me.TableLayoutPanel1.SuspendLayout()
    Me.TableLayoutPanel2.SuspendLayout()
    Me.SuspendLayout()
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.ColumnCount = 3
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.TextLabel, 0, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.CloseButton, 1, 3)
    Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 0, 0)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 4
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(306, 188)
    Me.TableLayoutPanel1.TabIndex = 0
    '
    'TextLabel
    '
    Me.TableLayoutPanel1.SetColumnSpan(Me.TextLabel, 3)
    Me.TextLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TextLabel.Location = New System.Drawing.Point(5, 33)
    Me.TextLabel.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
    Me.TextLabel.Name = "TextLabel"
    Me.TextLabel.Size = New System.Drawing.Size(296, 116)
    Me.TextLabel.TabIndex = 1
    Me.TextLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'CloseButton
    '
    Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.CloseButton.Dock = System.Windows.Forms.DockStyle.Fill
    Me.CloseButton.Location = New System.Drawing.Point(103, 164)
    Me.CloseButton.Margin = New System.Windows.Forms.Padding(0)
    Me.CloseButton.Name = "CloseButton"
    Me.CloseButton.Size = New System.Drawing.Size(100, 24)
    Me.CloseButton.TabIndex = 2
    Me.CloseButton.Text = "Close"
    Me.CloseButton.UseVisualStyleBackColor = True
    '
    'TableLayoutPanel2
    '
    Me.TableLayoutPanel2.ColumnCount = 2
    Me.TableLayoutPanel1.SetColumnSpan(Me.TableLayoutPanel2, 3)
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel2.Controls.Add(Me.TitleLabel, 1, 0)
    Me.TableLayoutPanel2.Controls.Add(Me.lblSignal, 0, 0)
    Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
    Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
    Me.TableLayoutPanel2.RowCount = 1
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel2.Size = New System.Drawing.Size(306, 28)
    Me.TableLayoutPanel2.TabIndex = 3
    '
    'TitleLabel
    '
    Me.TitleLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TitleLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.TitleLabel.Location = New System.Drawing.Point(33, 0)
    Me.TitleLabel.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
    Me.TitleLabel.Name = "TitleLabel"
    Me.TitleLabel.Size = New System.Drawing.Size(268, 28)
    Me.TitleLabel.TabIndex = 0
    Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lblSignal
    '
    Me.lblSignal.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblSignal.Image = My.Resources.Res_SignalIcons.Warning_24x24
    Me.lblSignal.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.lblSignal.Location = New System.Drawing.Point(2, 2)
    Me.lblSignal.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
    Me.lblSignal.Name = "lblSignal"
    Me.lblSignal.Size = New System.Drawing.Size(24, 24)
    Me.lblSignal.TabIndex = 1
    Me.lblSignal.Text = Nothing
    Me.lblSignal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'Timer
    '
    '
    'GH_MessageMustReadWindow
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(306, 188)
    Me.ControlBox = False
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "GH_MessageMustReadWindow"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.TableLayoutPanel2.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

#End Region
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents TitleLabel As System.Windows.Forms.Label
  Friend WithEvents TextLabel As System.Windows.Forms.Label
  Friend WithEvents CloseButton As System.Windows.Forms.Button
  Friend WithEvents Timer As System.Windows.Forms.Timer
  Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents lblSignal As GH_Label
End Class
End Namespace
