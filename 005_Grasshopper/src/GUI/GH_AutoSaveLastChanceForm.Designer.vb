Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_AutoSaveLastChanceForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.LayoutTable = New System.Windows.Forms.TableLayoutPanel()
        Me.Seperator = New Grasshopper.GUI.GH_VerticalSeparator()
        Me.LayoutMessage = New System.Windows.Forms.TableLayoutPanel()
        Me.IconPanel = New System.Windows.Forms.Panel()
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.LayoutActionButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.ButtonIgnoreRecovery = New System.Windows.Forms.Button()
        Me.ButtonSaveRecovery = New System.Windows.Forms.Button()
        Me.ButtonOpenRecovery = New System.Windows.Forms.Button()
        Me.EnableSolver = New System.Windows.Forms.CheckBox()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.LayoutTable.SuspendLayout()
        Me.LayoutMessage.SuspendLayout()
        Me.LayoutActionButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'LayoutTable
        '
        Me.LayoutTable.ColumnCount = 3
        Me.LayoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.LayoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.LayoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.LayoutTable.Controls.Add(Me.Seperator, 1, 0)
        Me.LayoutTable.Controls.Add(Me.LayoutMessage, 0, 0)
        Me.LayoutTable.Controls.Add(Me.LayoutActionButtons, 2, 0)
        Me.LayoutTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutTable.Location = New System.Drawing.Point(0, 0)
        Me.LayoutTable.Name = "LayoutTable"
        Me.LayoutTable.RowCount = 1
        Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutTable.Size = New System.Drawing.Size(409, 166)
        Me.LayoutTable.TabIndex = 0
        '
        'Seperator
        '
        Me.Seperator.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Seperator.Location = New System.Drawing.Point(194, 0)
        Me.Seperator.Margin = New System.Windows.Forms.Padding(0)
        Me.Seperator.Name = "Seperator"
        Me.Seperator.Size = New System.Drawing.Size(20, 166)
        Me.Seperator.TabIndex = 0
        '
        'LayoutMessage
        '
        Me.LayoutMessage.ColumnCount = 1
        Me.LayoutMessage.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutMessage.Controls.Add(Me.IconPanel, 0, 0)
        Me.LayoutMessage.Controls.Add(Me.MessageLabel, 0, 1)
        Me.LayoutMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutMessage.Location = New System.Drawing.Point(0, 0)
        Me.LayoutMessage.Margin = New System.Windows.Forms.Padding(0)
        Me.LayoutMessage.Name = "LayoutMessage"
        Me.LayoutMessage.RowCount = 2
        Me.LayoutMessage.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutMessage.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutMessage.Size = New System.Drawing.Size(194, 166)
        Me.LayoutMessage.TabIndex = 2
        '
        'IconPanel
        '
        Me.IconPanel.BackgroundImage = My.Resources.Res_GUI.AutosaveWarning
        Me.IconPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.IconPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IconPanel.Location = New System.Drawing.Point(0, 0)
        Me.IconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.IconPanel.Name = "IconPanel"
        Me.IconPanel.Size = New System.Drawing.Size(194, 52)
        Me.IconPanel.TabIndex = 1
        '
        'MessageLabel
        '
        Me.MessageLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MessageLabel.Location = New System.Drawing.Point(5, 62)
        Me.MessageLabel.Margin = New System.Windows.Forms.Padding(5, 10, 5, 10)
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Size = New System.Drawing.Size(184, 97)
        Me.MessageLabel.TabIndex = 2
        Me.MessageLabel.Text = "The file you're opening is associated with an autosaved recovery file. This is yo" & _
    "ur last chance to rescue that data." & ControlChars.CrLf & ControlChars.CrLf & "What do you want to do?"
        Me.MessageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LayoutActionButtons
        '
        Me.LayoutActionButtons.ColumnCount = 1
        Me.LayoutActionButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutActionButtons.Controls.Add(Me.ButtonIgnoreRecovery, 0, 2)
        Me.LayoutActionButtons.Controls.Add(Me.ButtonSaveRecovery, 0, 1)
        Me.LayoutActionButtons.Controls.Add(Me.ButtonOpenRecovery, 0, 0)
        Me.LayoutActionButtons.Controls.Add(Me.EnableSolver, 0, 4)
        Me.LayoutActionButtons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutActionButtons.Location = New System.Drawing.Point(214, 0)
        Me.LayoutActionButtons.Margin = New System.Windows.Forms.Padding(0)
        Me.LayoutActionButtons.Name = "LayoutActionButtons"
        Me.LayoutActionButtons.RowCount = 5
        Me.LayoutActionButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.LayoutActionButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.LayoutActionButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.LayoutActionButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutActionButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.LayoutActionButtons.Size = New System.Drawing.Size(195, 166)
        Me.LayoutActionButtons.TabIndex = 3
        '
        'ButtonIgnoreRecovery
        '
        Me.ButtonIgnoreRecovery.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonIgnoreRecovery.Image = My.Resources.Res_SignalIcons.Warning_24x24
        Me.ButtonIgnoreRecovery.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonIgnoreRecovery.Location = New System.Drawing.Point(2, 74)
        Me.ButtonIgnoreRecovery.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ButtonIgnoreRecovery.Name = "ButtonIgnoreRecovery"
        Me.ButtonIgnoreRecovery.Size = New System.Drawing.Size(191, 32)
        Me.ButtonIgnoreRecovery.TabIndex = 2
        Me.ButtonIgnoreRecovery.Text = "Ignore Recovery File"
        Me.ToolTip.SetToolTip(Me.ButtonIgnoreRecovery, "Open the file you saved yourself and discard the recovery file. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The recovery " & _
        " file is now lost to Grasshopper, however it will be " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "placed in the Windows Recycle Bin so you can re" & _
        "trieve it later.")
        Me.ButtonIgnoreRecovery.UseVisualStyleBackColor = True
        '
        'ButtonSaveRecovery
        '
        Me.ButtonSaveRecovery.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonSaveRecovery.Location = New System.Drawing.Point(2, 38)
        Me.ButtonSaveRecovery.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ButtonSaveRecovery.Name = "ButtonSaveRecovery"
        Me.ButtonSaveRecovery.Size = New System.Drawing.Size(191, 32)
        Me.ButtonSaveRecovery.TabIndex = 1
        Me.ButtonSaveRecovery.Text = "Save Recovery File"
        Me.ToolTip.SetToolTip(Me.ButtonSaveRecovery, "Save the recovery file under a different name, then open the file you saved last." & _
                " " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This way all data is retained and you can peruse both files at leisure.")
        Me.ButtonSaveRecovery.UseVisualStyleBackColor = True
        '
        'ButtonOpenRecovery
        '
        Me.ButtonOpenRecovery.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonOpenRecovery.Location = New System.Drawing.Point(2, 2)
        Me.ButtonOpenRecovery.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ButtonOpenRecovery.Name = "ButtonOpenRecovery"
        Me.ButtonOpenRecovery.Size = New System.Drawing.Size(191, 32)
        Me.ButtonOpenRecovery.TabIndex = 0
        Me.ButtonOpenRecovery.Text = "Open Recovery File"
        Me.ToolTip.SetToolTip(Me.ButtonOpenRecovery, "Open the recovery file instead of the one you saved yourself. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "When you save this file the origina" & _
        "l file will be overwritten.")
        Me.ButtonOpenRecovery.UseVisualStyleBackColor = True
        '
        'EnableSolver
        '
        Me.EnableSolver.AutoSize = True
        Me.EnableSolver.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EnableSolver.Image = My.Resources.Res_GUI.Unlocked_20x20
        Me.EnableSolver.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.EnableSolver.Location = New System.Drawing.Point(3, 135)
        Me.EnableSolver.Margin = New System.Windows.Forms.Padding(3, 1, 1, 1)
        Me.EnableSolver.Name = "EnableSolver"
        Me.EnableSolver.Size = New System.Drawing.Size(191, 30)
        Me.EnableSolver.TabIndex = 3
        Me.EnableSolver.Text = "Enable Solver"
        Me.EnableSolver.UseVisualStyleBackColor = True
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_AutoSaveLastChanceForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(409, 166)
        Me.ControlBox = False
        Me.Controls.Add(Me.LayoutTable)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GH_AutoSaveLastChanceForm"
        Me.ShowIcon = False
        Me.TopMost = True
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Last Chance Recovery"
        Me.LayoutTable.ResumeLayout(False)
        Me.LayoutMessage.ResumeLayout(False)
        Me.LayoutActionButtons.ResumeLayout(False)
        Me.LayoutActionButtons.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LayoutTable As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Seperator As Grasshopper.GUI.GH_VerticalSeparator
    Friend WithEvents IconPanel As System.Windows.Forms.Panel
    Friend WithEvents LayoutMessage As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    Friend WithEvents LayoutActionButtons As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ButtonOpenRecovery As System.Windows.Forms.Button
    Friend WithEvents ButtonSaveRecovery As System.Windows.Forms.Button
    Friend WithEvents ButtonIgnoreRecovery As System.Windows.Forms.Button
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents EnableSolver As System.Windows.Forms.CheckBox
End Class
End Namespace
