Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_AuthorSettings_FrontEnd
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.FrontendLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.PhoneBox = New System.Windows.Forms.TextBox()
        Me.PhoneLabel = New System.Windows.Forms.Label()
        Me.EmailBox = New System.Windows.Forms.TextBox()
        Me.EmailLabel = New System.Windows.Forms.Label()
        Me.WebsiteBox = New System.Windows.Forms.TextBox()
        Me.WebsiteLabel = New System.Windows.Forms.Label()
        Me.AddressBox = New System.Windows.Forms.TextBox()
        Me.AddressLabel = New System.Windows.Forms.Label()
        Me.CopyrightBox = New System.Windows.Forms.TextBox()
        Me.CopyrightLabel = New System.Windows.Forms.Label()
        Me.CompanyBox = New System.Windows.Forms.TextBox()
        Me.CompnayLabel = New System.Windows.Forms.Label()
        Me.NameLabel = New System.Windows.Forms.Label()
        Me.NameBox = New System.Windows.Forms.TextBox()
        Me.FrontendLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'FrontendLayout
        '
        Me.FrontendLayout.ColumnCount = 2
        Me.FrontendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.FrontendLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrontendLayout.Controls.Add(Me.PhoneBox, 1, 6)
        Me.FrontendLayout.Controls.Add(Me.PhoneLabel, 0, 6)
        Me.FrontendLayout.Controls.Add(Me.EmailBox, 1, 5)
        Me.FrontendLayout.Controls.Add(Me.EmailLabel, 0, 5)
        Me.FrontendLayout.Controls.Add(Me.WebsiteBox, 1, 4)
        Me.FrontendLayout.Controls.Add(Me.WebsiteLabel, 0, 4)
        Me.FrontendLayout.Controls.Add(Me.AddressBox, 1, 3)
        Me.FrontendLayout.Controls.Add(Me.AddressLabel, 0, 3)
        Me.FrontendLayout.Controls.Add(Me.CopyrightBox, 1, 2)
        Me.FrontendLayout.Controls.Add(Me.CopyrightLabel, 0, 2)
        Me.FrontendLayout.Controls.Add(Me.CompanyBox, 1, 1)
        Me.FrontendLayout.Controls.Add(Me.CompnayLabel, 0, 1)
        Me.FrontendLayout.Controls.Add(Me.NameLabel, 0, 0)
        Me.FrontendLayout.Controls.Add(Me.NameBox, 1, 0)
        Me.FrontendLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrontendLayout.Location = New System.Drawing.Point(0, 0)
        Me.FrontendLayout.Name = "FrontendLayout"
        Me.FrontendLayout.RowCount = 7
        Me.FrontendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.FrontendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.FrontendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.FrontendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrontendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.FrontendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.FrontendLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.FrontendLayout.Size = New System.Drawing.Size(429, 228)
        Me.FrontendLayout.TabIndex = 0
        '
        'PhoneBox
        '
        Me.PhoneBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PhoneBox.Location = New System.Drawing.Point(81, 207)
        Me.PhoneBox.Margin = New System.Windows.Forms.Padding(1)
        Me.PhoneBox.Name = "PhoneBox"
        Me.PhoneBox.Size = New System.Drawing.Size(347, 20)
        Me.PhoneBox.TabIndex = 6
        Me.PhoneBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'PhoneLabel
        '
        Me.PhoneLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PhoneLabel.Location = New System.Drawing.Point(1, 207)
        Me.PhoneLabel.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        Me.PhoneLabel.Name = "PhoneLabel"
        Me.PhoneLabel.Size = New System.Drawing.Size(74, 20)
        Me.PhoneLabel.TabIndex = 13
        Me.PhoneLabel.Text = "Phone"
        Me.PhoneLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'EmailBox
        '
        Me.EmailBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EmailBox.Location = New System.Drawing.Point(81, 185)
        Me.EmailBox.Margin = New System.Windows.Forms.Padding(1)
        Me.EmailBox.Name = "EmailBox"
        Me.EmailBox.Size = New System.Drawing.Size(347, 20)
        Me.EmailBox.TabIndex = 5
        Me.EmailBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'EmailLabel
        '
        Me.EmailLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EmailLabel.Location = New System.Drawing.Point(1, 185)
        Me.EmailLabel.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        Me.EmailLabel.Name = "EmailLabel"
        Me.EmailLabel.Size = New System.Drawing.Size(74, 20)
        Me.EmailLabel.TabIndex = 12
        Me.EmailLabel.Text = "E-mail"
        Me.EmailLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'WebsiteBox
        '
        Me.WebsiteBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebsiteBox.Location = New System.Drawing.Point(81, 163)
        Me.WebsiteBox.Margin = New System.Windows.Forms.Padding(1)
        Me.WebsiteBox.Name = "WebsiteBox"
        Me.WebsiteBox.Size = New System.Drawing.Size(347, 20)
        Me.WebsiteBox.TabIndex = 4
        Me.WebsiteBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'WebsiteLabel
        '
        Me.WebsiteLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebsiteLabel.Location = New System.Drawing.Point(1, 163)
        Me.WebsiteLabel.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        Me.WebsiteLabel.Name = "WebsiteLabel"
        Me.WebsiteLabel.Size = New System.Drawing.Size(74, 20)
        Me.WebsiteLabel.TabIndex = 11
        Me.WebsiteLabel.Text = "Website"
        Me.WebsiteLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'AddressBox
        '
        Me.AddressBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AddressBox.Location = New System.Drawing.Point(81, 67)
        Me.AddressBox.Margin = New System.Windows.Forms.Padding(1)
        Me.AddressBox.Multiline = True
        Me.AddressBox.Name = "AddressBox"
        Me.AddressBox.Size = New System.Drawing.Size(347, 94)
        Me.AddressBox.TabIndex = 3
        '
        'AddressLabel
        '
        Me.AddressLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AddressLabel.Location = New System.Drawing.Point(1, 67)
        Me.AddressLabel.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        Me.AddressLabel.Name = "AddressLabel"
        Me.AddressLabel.Size = New System.Drawing.Size(74, 94)
        Me.AddressLabel.TabIndex = 10
        Me.AddressLabel.Text = "Address"
        Me.AddressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CopyrightBox
        '
        Me.CopyrightBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CopyrightBox.Location = New System.Drawing.Point(81, 45)
        Me.CopyrightBox.Margin = New System.Windows.Forms.Padding(1)
        Me.CopyrightBox.Name = "CopyrightBox"
        Me.CopyrightBox.Size = New System.Drawing.Size(347, 20)
        Me.CopyrightBox.TabIndex = 2
        '
        'CopyrightLabel
        '
        Me.CopyrightLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CopyrightLabel.Location = New System.Drawing.Point(1, 45)
        Me.CopyrightLabel.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        Me.CopyrightLabel.Name = "CopyrightLabel"
        Me.CopyrightLabel.Size = New System.Drawing.Size(74, 20)
        Me.CopyrightLabel.TabIndex = 9
        Me.CopyrightLabel.Text = "Copyright"
        Me.CopyrightLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CompanyBox
        '
        Me.CompanyBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CompanyBox.Location = New System.Drawing.Point(81, 23)
        Me.CompanyBox.Margin = New System.Windows.Forms.Padding(1)
        Me.CompanyBox.Name = "CompanyBox"
        Me.CompanyBox.Size = New System.Drawing.Size(347, 20)
        Me.CompanyBox.TabIndex = 1
        Me.CompanyBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'CompnayLabel
        '
        Me.CompnayLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CompnayLabel.Location = New System.Drawing.Point(1, 23)
        Me.CompnayLabel.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        Me.CompnayLabel.Name = "CompnayLabel"
        Me.CompnayLabel.Size = New System.Drawing.Size(74, 20)
        Me.CompnayLabel.TabIndex = 8
        Me.CompnayLabel.Text = "Company"
        Me.CompnayLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'NameLabel
        '
        Me.NameLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NameLabel.Location = New System.Drawing.Point(1, 1)
        Me.NameLabel.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        Me.NameLabel.Name = "NameLabel"
        Me.NameLabel.Size = New System.Drawing.Size(74, 20)
        Me.NameLabel.TabIndex = 7
        Me.NameLabel.Text = "Name"
        Me.NameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'NameBox
        '
        Me.NameBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NameBox.Location = New System.Drawing.Point(81, 1)
        Me.NameBox.Margin = New System.Windows.Forms.Padding(1)
        Me.NameBox.Name = "NameBox"
        Me.NameBox.Size = New System.Drawing.Size(347, 20)
        Me.NameBox.TabIndex = 0
        Me.NameBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GH_AuthorSettings_FrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FrontendLayout)
        Me.Name = "GH_AuthorSettings_FrontEnd"
        Me.Size = New System.Drawing.Size(429, 228)
        Me.FrontendLayout.ResumeLayout(False)
        Me.FrontendLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FrontendLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents NameLabel As System.Windows.Forms.Label
    Friend WithEvents NameBox As System.Windows.Forms.TextBox
    Friend WithEvents CompanyBox As System.Windows.Forms.TextBox
    Friend WithEvents CompnayLabel As System.Windows.Forms.Label
    Friend WithEvents CopyrightBox As System.Windows.Forms.TextBox
    Friend WithEvents CopyrightLabel As System.Windows.Forms.Label
    Friend WithEvents AddressBox As System.Windows.Forms.TextBox
    Friend WithEvents AddressLabel As System.Windows.Forms.Label
    Friend WithEvents WebsiteLabel As System.Windows.Forms.Label
    Friend WithEvents EmailBox As System.Windows.Forms.TextBox
    Friend WithEvents EmailLabel As System.Windows.Forms.Label
    Friend WithEvents WebsiteBox As System.Windows.Forms.TextBox
    Friend WithEvents PhoneBox As TextBox
    Friend WithEvents PhoneLabel As Label
End Class
End Namespace
