Namespace Grasshopper.GUI
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
  Partial Class GH_AppStoreTestDialog
    Inherits System.Windows.Forms.Form

    '''<summary>
    '''Clean up any resources being used.
    '''</summary>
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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
      Dim componentResourceManager As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(GH_AppStoreTestDialog))
      Me.tblLayout = New TableLayoutPanel()
      Me.grpRelease = New GroupBox()
      Me.grpProduct = New GroupBox()
      Me.grpUser = New GroupBox()
      Me.tblUser = New TableLayoutPanel()
      Me.lblAvatar = New Label()
      Me.txtUserEmail = New TextBox()
      Me.lblUserEmail = New Label()
      Me.txtUserPassword = New TextBox()
      Me.lblUserPassword = New Label()
      Me.lblUserName = New Label()
      Me.txtUserName = New TextBox()
      Me.icnUserAvatar = New GH_IconPicker()
      Me.btnAddUser = New Button()
      Me.grpDatabase = New GroupBox()
      Me.lstBrowser = New ListView()
      Me.tlbBrowser = New ToolStrip()
      Me.btnLoadUsers = New ToolStripButton()
      Me.btnLoadProducts = New ToolStripButton()
      Me.btnLoadReleases = New ToolStripButton()
      Me.ToolStripButton1 = New ToolStripButton()
      Me.ToolStripButton2 = New ToolStripButton()
      Me.ToolStripButton3 = New ToolStripButton()
      Me.tblLayout.SuspendLayout()
      Me.grpUser.SuspendLayout()
      Me.tblUser.SuspendLayout()
      Me.grpDatabase.SuspendLayout()
      Me.tlbBrowser.SuspendLayout()
      Me.SuspendLayout()
      '
      'tblLayout
      '
      Me.tblLayout.ColumnCount = 2
      Me.tblLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42.72152!))
      Me.tblLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57.27848!))
      Me.tblLayout.Controls.Add(Me.grpRelease, 0, 2)
      Me.tblLayout.Controls.Add(Me.grpProduct, 0, 1)
      Me.tblLayout.Controls.Add(Me.grpUser, 0, 0)
      Me.tblLayout.Controls.Add(Me.grpDatabase, 1, 0)
      Me.tblLayout.Dock = DockStyle.Fill
      Me.tblLayout.Location = New Point(0, 0)
      Me.tblLayout.Name = "tblLayout"
      Me.tblLayout.RowCount = 3
      Me.tblLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33333!))
      Me.tblLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33333!))
      Me.tblLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33333!))
      Me.tblLayout.Size = New Size(707, 534)
      Me.tblLayout.TabIndex = 0
      '
      'grpRelease
      '
      Me.grpRelease.Dock = DockStyle.Fill
      Me.grpRelease.Location = New Point(3, 359)
      Me.grpRelease.Name = "grpRelease"
      Me.grpRelease.Size = New Size(296, 172)
      Me.grpRelease.TabIndex = 2
      Me.grpRelease.TabStop = False
      Me.grpRelease.Text = "Release"
      '
      'grpProduct
      '
      Me.grpProduct.Dock = DockStyle.Fill
      Me.grpProduct.Location = New Point(3, 181)
      Me.grpProduct.Name = "grpProduct"
      Me.grpProduct.Size = New Size(296, 172)
      Me.grpProduct.TabIndex = 1
      Me.grpProduct.TabStop = False
      Me.grpProduct.Text = "Product"
      '
      'grpUser
      '
      Me.grpUser.Controls.Add(Me.tblUser)
      Me.grpUser.Dock = DockStyle.Fill
      Me.grpUser.Location = New Point(3, 3)
      Me.grpUser.Name = "grpUser"
      Me.grpUser.Padding = New Padding(5)
      Me.grpUser.Size = New Size(296, 172)
      Me.grpUser.TabIndex = 0
      Me.grpUser.TabStop = False
      Me.grpUser.Text = "User"
      '
      'tblUser
      '
      Me.tblUser.ColumnCount = 2
      Me.tblUser.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.71428!))
      Me.tblUser.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 74.28572!))
      Me.tblUser.Controls.Add(Me.lblAvatar, 0, 3)
      Me.tblUser.Controls.Add(Me.txtUserEmail, 1, 1)
      Me.tblUser.Controls.Add(Me.lblUserEmail, 0, 1)
      Me.tblUser.Controls.Add(Me.txtUserPassword, 1, 2)
      Me.tblUser.Controls.Add(Me.lblUserPassword, 0, 2)
      Me.tblUser.Controls.Add(Me.lblUserName, 0, 0)
      Me.tblUser.Controls.Add(Me.txtUserName, 1, 0)
      Me.tblUser.Controls.Add(Me.icnUserAvatar, 1, 3)
      Me.tblUser.Controls.Add(Me.btnAddUser, 0, 4)
      Me.tblUser.Dock = DockStyle.Fill
      Me.tblUser.Location = New Point(5, 18)
      Me.tblUser.Name = "tblUser"
      Me.tblUser.RowCount = 5
      Me.tblUser.RowStyles.Add(New RowStyle(SizeType.Absolute, 20.0!))
      Me.tblUser.RowStyles.Add(New RowStyle(SizeType.Absolute, 20.0!))
      Me.tblUser.RowStyles.Add(New RowStyle(SizeType.Absolute, 20.0!))
      Me.tblUser.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
      Me.tblUser.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0!))
      Me.tblUser.Size = New Size(286, 149)
      Me.tblUser.TabIndex = 0
      '
      'lblAvatar
      '
      Me.lblAvatar.Dock = DockStyle.Fill
      Me.lblAvatar.Location = New Point(1, 61)
      Me.lblAvatar.Margin = New Padding(1)
      Me.lblAvatar.Name = "lblAvatar"
      Me.lblAvatar.Size = New Size(71, 59)
      Me.lblAvatar.TabIndex = 6
      Me.lblAvatar.Text = "Avatar"
      Me.lblAvatar.TextAlign = ContentAlignment.MiddleRight
      '
      'txtUserEmail
      '
      Me.txtUserEmail.Dock = DockStyle.Fill
      Me.txtUserEmail.Location = New Point(73, 20)
      Me.txtUserEmail.Margin = New Padding(0)
      Me.txtUserEmail.Name = "txtUserEmail"
      Me.txtUserEmail.Size = New Size(213, 20)
      Me.txtUserEmail.TabIndex = 5
      Me.txtUserEmail.TextAlign = HorizontalAlignment.Center
      '
      'lblUserEmail
      '
      Me.lblUserEmail.Dock = DockStyle.Fill
      Me.lblUserEmail.Location = New Point(1, 21)
      Me.lblUserEmail.Margin = New Padding(1)
      Me.lblUserEmail.Name = "lblUserEmail"
      Me.lblUserEmail.Size = New Size(71, 18)
      Me.lblUserEmail.TabIndex = 4
      Me.lblUserEmail.Text = "Email"
      Me.lblUserEmail.TextAlign = ContentAlignment.MiddleRight
      '
      'txtUserPassword
      '
      Me.txtUserPassword.Dock = DockStyle.Fill
      Me.txtUserPassword.Location = New Point(73, 40)
      Me.txtUserPassword.Margin = New Padding(0)
      Me.txtUserPassword.Name = "txtUserPassword"
      Me.txtUserPassword.Size = New Size(213, 20)
      Me.txtUserPassword.TabIndex = 3
      Me.txtUserPassword.TextAlign = HorizontalAlignment.Center
      '
      'lblUserPassword
      '
      Me.lblUserPassword.Dock = DockStyle.Fill
      Me.lblUserPassword.Location = New Point(1, 41)
      Me.lblUserPassword.Margin = New Padding(1)
      Me.lblUserPassword.Name = "lblUserPassword"
      Me.lblUserPassword.Size = New Size(71, 18)
      Me.lblUserPassword.TabIndex = 2
      Me.lblUserPassword.Text = "Password"
      Me.lblUserPassword.TextAlign = ContentAlignment.MiddleRight
      '
      'lblUserName
      '
      Me.lblUserName.Dock = DockStyle.Fill
      Me.lblUserName.Location = New Point(1, 1)
      Me.lblUserName.Margin = New Padding(1)
      Me.lblUserName.Name = "lblUserName"
      Me.lblUserName.Size = New Size(71, 18)
      Me.lblUserName.TabIndex = 0
      Me.lblUserName.Text = "Name"
      Me.lblUserName.TextAlign = ContentAlignment.MiddleRight
      '
      'txtUserName
      '
      Me.txtUserName.Dock = DockStyle.Fill
      Me.txtUserName.Location = New Point(73, 0)
      Me.txtUserName.Margin = New Padding(0)
      Me.txtUserName.Name = "txtUserName"
      Me.txtUserName.Size = New Size(213, 20)
      Me.txtUserName.TabIndex = 1
      Me.txtUserName.TextAlign = HorizontalAlignment.Center
      '
      'icnUserAvatar
      '
      Me.icnUserAvatar.AllowDrop = True
      Me.icnUserAvatar.BackColor = SystemColors.Window
      Me.icnUserAvatar.BorderStyle = BorderStyle.Fixed3D
      Me.icnUserAvatar.Dock = DockStyle.Fill
      Me.icnUserAvatar.Icon = CType(componentResourceManager.GetObject("icnUserAvatar.Icon"), Bitmap)
      Me.icnUserAvatar.Location = New Point(73, 60)
      Me.icnUserAvatar.Margin = New Padding(0)
      Me.icnUserAvatar.Name = "icnUserAvatar"
      Me.icnUserAvatar.Size = New Size(213, 61)
      Me.icnUserAvatar.TabIndex = 7
      '
      'btnAddUser
      '
      Me.tblUser.SetColumnSpan(Me.btnAddUser, 2)
      Me.btnAddUser.Dock = DockStyle.Fill
      Me.btnAddUser.Location = New Point(0, 125)
      Me.btnAddUser.Margin = New Padding(0, 4, 0, 0)
      Me.btnAddUser.Name = "btnAddUser"
      Me.btnAddUser.Size = New Size(286, 24)
      Me.btnAddUser.TabIndex = 8
      Me.btnAddUser.Text = "Add User to the Swarm"
      Me.btnAddUser.UseVisualStyleBackColor = True
      '
      'grpDatabase
      '
      Me.grpDatabase.Controls.Add(Me.lstBrowser)
      Me.grpDatabase.Controls.Add(Me.tlbBrowser)
      Me.grpDatabase.Dock = DockStyle.Fill
      Me.grpDatabase.Location = New Point(305, 3)
      Me.grpDatabase.Name = "grpDatabase"
      Me.tblLayout.SetRowSpan(Me.grpDatabase, 3)
      Me.grpDatabase.Size = New Size(399, 528)
      Me.grpDatabase.TabIndex = 3
      Me.grpDatabase.TabStop = False
      Me.grpDatabase.Text = "Browser"
      '
      'lstBrowser
      '
      Me.lstBrowser.Dock = DockStyle.Fill
      Me.lstBrowser.Location = New Point(3, 41)
      Me.lstBrowser.Name = "lstBrowser"
      Me.lstBrowser.Size = New Size(393, 484)
      Me.lstBrowser.TabIndex = 1
      Me.lstBrowser.UseCompatibleStateImageBehavior = False
      '
      'tlbBrowser
      '
      Me.tlbBrowser.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
      Me.tlbBrowser.GripStyle = ToolStripGripStyle.Hidden
      Me.tlbBrowser.Items.AddRange(New ToolStripItem() {Me.btnLoadUsers, Me.btnLoadProducts, Me.ToolStripButton3, Me.ToolStripButton2, Me.ToolStripButton1, Me.btnLoadReleases})
      Me.tlbBrowser.Location = New Point(3, 16)
      Me.tlbBrowser.Name = "tlbBrowser"
      Me.tlbBrowser.RenderMode = ToolStripRenderMode.System
      Me.tlbBrowser.Size = New Size(393, 25)
      Me.tlbBrowser.TabIndex = 0
      Me.tlbBrowser.Text = "Browser Tools"
      '
      'btnLoadUsers
      '
      Me.btnLoadUsers.ImageScaling = ToolStripItemImageScaling.None
      Me.btnLoadUsers.ImageTransparentColor = Color.Magenta
      Me.btnLoadUsers.Name = "btnLoadUsers"
      Me.btnLoadUsers.Size = New Size(65, 22)
      Me.btnLoadUsers.Text = "Load Users"
      '
      'btnLoadProducts
      '
      Me.btnLoadProducts.ImageScaling = ToolStripItemImageScaling.None
      Me.btnLoadProducts.ImageTransparentColor = Color.Magenta
      Me.btnLoadProducts.Name = "btnLoadProducts"
      Me.btnLoadProducts.Size = New Size(80, 22)
      Me.btnLoadProducts.Text = "Load Products"
      '
      'btnLoadReleases
      '
      Me.btnLoadReleases.ImageScaling = ToolStripItemImageScaling.None
      Me.btnLoadReleases.ImageTransparentColor = Color.Magenta
      Me.btnLoadReleases.Name = "btnLoadReleases"
      Me.btnLoadReleases.Size = New Size(82, 17)
      Me.btnLoadReleases.Text = "Load Releases"
      '
      'ToolStripButton1
      '
      Me.ToolStripButton1.ImageScaling = ToolStripItemImageScaling.None
      Me.ToolStripButton1.ImageTransparentColor = Color.Magenta
      Me.ToolStripButton1.Name = "ToolStripButton1"
      Me.ToolStripButton1.Size = New Size(65, 22)
      Me.ToolStripButton1.Text = "Load Users"
      '
      'ToolStripButton2
      '
      Me.ToolStripButton2.ImageScaling = ToolStripItemImageScaling.None
      Me.ToolStripButton2.ImageTransparentColor = Color.Magenta
      Me.ToolStripButton2.Name = "ToolStripButton2"
      Me.ToolStripButton2.Size = New Size(80, 22)
      Me.ToolStripButton2.Text = "Load Products"
      '
      'ToolStripButton3
      '
      Me.ToolStripButton3.ImageScaling = ToolStripItemImageScaling.None
      Me.ToolStripButton3.ImageTransparentColor = Color.Magenta
      Me.ToolStripButton3.Name = "ToolStripButton3"
      Me.ToolStripButton3.Size = New Size(82, 22)
      Me.ToolStripButton3.Text = "Load Releases"
      '
      'GH_AppStoreTestDialog
      '
      Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = AutoScaleMode.Font
      Me.ClientSize = New Size(707, 534)
      Me.Controls.Add(Me.tblLayout)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "GH_AppStoreTestDialog"
      Me.ShowIcon = False
      Me.ShowInTaskbar = False
      Me.SizeGripStyle = SizeGripStyle.Hide
      Me.Text = "StabAtGrassApp"
      Me.tblLayout.ResumeLayout(False)
      Me.grpUser.ResumeLayout(False)
      Me.tblUser.ResumeLayout(False)
      Me.tblUser.PerformLayout()
      Me.grpDatabase.ResumeLayout(False)
      Me.grpDatabase.PerformLayout()
      Me.tlbBrowser.ResumeLayout(False)
      Me.tlbBrowser.PerformLayout()
      Me.ResumeLayout(False)

    End Sub
    Friend tblLayout As TableLayoutPanel
    Friend grpUser As GroupBox
    Friend grpProduct As GroupBox
    Friend grpRelease As GroupBox
    Friend grpDatabase As GroupBox
    Friend tblUser As TableLayoutPanel
    Friend lblUserName As Label
    Friend txtUserName As TextBox
    Friend txtUserPassword As TextBox
    Friend lblUserPassword As Label
    Friend txtUserEmail As TextBox
    Friend lblUserEmail As Label
    Friend lblAvatar As Label
    Friend icnUserAvatar As GH_IconPicker
    Friend WithEvents btnAddUser As Button
    Friend tlbBrowser As ToolStrip
    Friend btnLoadUsers As ToolStripButton
    Friend btnLoadProducts As ToolStripButton
    Friend btnLoadReleases As ToolStripButton
    Friend lstBrowser As ListView
    Friend ToolStripButton3 As ToolStripButton
    Friend ToolStripButton2 As ToolStripButton
    Friend ToolStripButton1 As ToolStripButton

  End Class
End Namespace
