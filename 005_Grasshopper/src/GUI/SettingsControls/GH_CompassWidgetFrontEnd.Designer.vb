Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GH_CompassWidgetFrontEnd
     Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.checkDrawSelected = New System.Windows.Forms.CheckBox()
        Me.checkShow = New System.Windows.Forms.CheckBox()
        Me.checkDrawObjects = New System.Windows.Forms.CheckBox()
        Me.GH_Label1 = New Grasshopper.GUI.GH_Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.checkDrawSelected, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.checkShow, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.checkDrawObjects, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.GH_Label1, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(372, 103)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'checkDrawSelected
        '
        Me.checkDrawSelected.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkDrawSelected.Location = New System.Drawing.Point(52, 64)
        Me.checkDrawSelected.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.checkDrawSelected.Name = "checkDrawSelected"
        Me.checkDrawSelected.Size = New System.Drawing.Size(320, 32)
        Me.checkDrawSelected.TabIndex = 4
        Me.checkDrawSelected.Text = "Only draw selected objects"
        Me.ToolTip.SetToolTip(Me.checkDrawSelected, "If checked, bubbles will be drawn only for selected objects")
        Me.checkDrawSelected.UseVisualStyleBackColor = True
        '
        'checkShow
        '
        Me.checkShow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkShow.Location = New System.Drawing.Point(52, 0)
        Me.checkShow.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.checkShow.Name = "checkShow"
        Me.checkShow.Size = New System.Drawing.Size(320, 32)
        Me.checkShow.TabIndex = 2
        Me.checkShow.Text = "Show Compass widget"
        Me.checkShow.UseVisualStyleBackColor = True
        '
        'checkDrawObjects
        '
        Me.checkDrawObjects.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkDrawObjects.Location = New System.Drawing.Point(52, 32)
        Me.checkDrawObjects.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.checkDrawObjects.Name = "checkDrawObjects"
        Me.checkDrawObjects.Size = New System.Drawing.Size(320, 32)
        Me.checkDrawObjects.TabIndex = 3
        Me.checkDrawObjects.Text = "Draw object bubbles"
        Me.ToolTip.SetToolTip(Me.checkDrawObjects, "If checked, small black bubbles will be drawn to indicate the position of compone" &
        "nts relative to the Compass")
        Me.checkDrawObjects.UseVisualStyleBackColor = True
        '
        'GH_Label1
        '
        Me.GH_Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GH_Label1.Image = My.Resources.Res_ObjectIcons.Widget_Compass_24x24
        Me.GH_Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.GH_Label1.Location = New System.Drawing.Point(0, 0)
        Me.GH_Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_Label1.Name = "GH_Label1"
        Me.GH_Label1.Size = New System.Drawing.Size(32, 32)
        Me.GH_Label1.TabIndex = 5
        Me.GH_Label1.Text = Nothing
        Me.GH_Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_CompassWidgetFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
        Me.Name = "GH_CompassWidgetFrontEnd"
        Me.Size = New System.Drawing.Size(372, 103)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents checkShow As System.Windows.Forms.CheckBox
    Friend WithEvents checkDrawObjects As System.Windows.Forms.CheckBox
    Friend WithEvents checkDrawSelected As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents GH_Label1 As Grasshopper.GUI.GH_Label
End Class
End Namespace
