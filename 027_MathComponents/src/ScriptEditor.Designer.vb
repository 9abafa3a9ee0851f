<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ScriptEditor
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ScriptEditor))
    Me.pnlControls = New System.Windows.Forms.Panel()
    Me.lnkSupport = New System.Windows.Forms.LinkLabel()
    Me.tblShrink = New System.Windows.Forms.TableLayoutPanel()
    Me.chkShrink = New System.Windows.Forms.CheckBox()
    Me.pnlSep = New System.Windows.Forms.Panel()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.lblIcon = New System.Windows.Forms.Label()
    Me.srcScript = New QWhale.Editor.SyntaxEdit(Me.components)
    Me.VbParser = New QWhale.Syntax.Parsers.VbParser()
    Me.CsParser = New QWhale.Syntax.Parsers.CsParser()
    Me.imgDNIcons = New System.Windows.Forms.ImageList(Me.components)
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.pnlControls.SuspendLayout()
    Me.tblShrink.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlControls
    '
    Me.pnlControls.Controls.Add(Me.lnkSupport)
    Me.pnlControls.Controls.Add(Me.tblShrink)
    Me.pnlControls.Controls.Add(Me.pnlSep)
    Me.pnlControls.Controls.Add(Me.btnOK)
    Me.pnlControls.Controls.Add(Me.lblIcon)
    Me.pnlControls.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlControls.Location = New System.Drawing.Point(5, 259)
    Me.pnlControls.Name = "pnlControls"
    Me.pnlControls.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.pnlControls.Size = New System.Drawing.Size(443, 32)
    Me.pnlControls.TabIndex = 0
    '
    'lnkSupport
    '
    Me.lnkSupport.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lnkSupport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lnkSupport.ImageIndex = 0
    Me.lnkSupport.Location = New System.Drawing.Point(32, 8)
    Me.lnkSupport.Name = "lnkSupport"
    Me.lnkSupport.Size = New System.Drawing.Size(261, 24)
    Me.lnkSupport.TabIndex = 2
    Me.lnkSupport.TabStop = True
    Me.lnkSupport.Text = "Script language support"
    Me.lnkSupport.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'tblShrink
    '
    Me.tblShrink.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
    Me.tblShrink.ColumnCount = 1
    Me.tblShrink.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblShrink.Controls.Add(Me.chkShrink, 0, 0)
    Me.tblShrink.Dock = System.Windows.Forms.DockStyle.Right
    Me.tblShrink.Location = New System.Drawing.Point(293, 8)
    Me.tblShrink.Name = "tblShrink"
    Me.tblShrink.RowCount = 1
    Me.tblShrink.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblShrink.Size = New System.Drawing.Size(55, 24)
    Me.tblShrink.TabIndex = 6
    '
    'chkShrink
    '
    Me.chkShrink.Dock = System.Windows.Forms.DockStyle.Fill
    Me.chkShrink.Image = Global.MathComponents.My.Resources.Resources.ShrinkCodeEditor
    Me.chkShrink.Location = New System.Drawing.Point(7, 2)
    Me.chkShrink.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.chkShrink.Name = "chkShrink"
    Me.chkShrink.Size = New System.Drawing.Size(46, 20)
    Me.chkShrink.TabIndex = 5
    Me.ToolTip.SetToolTip(Me.chkShrink, "Shrink the Code Editor when inactive")
    Me.chkShrink.UseVisualStyleBackColor = True
    '
    'pnlSep
    '
    Me.pnlSep.Dock = System.Windows.Forms.DockStyle.Right
    Me.pnlSep.Location = New System.Drawing.Point(348, 8)
    Me.pnlSep.Name = "pnlSep"
    Me.pnlSep.Size = New System.Drawing.Size(20, 24)
    Me.pnlSep.TabIndex = 4
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(368, 8)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(75, 24)
    Me.btnOK.TabIndex = 1
    Me.btnOK.Text = "OK"
    Me.btnOK.UseVisualStyleBackColor = True
    '
    'lblIcon
    '
    Me.lblIcon.Dock = System.Windows.Forms.DockStyle.Left
    Me.lblIcon.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lblIcon.Location = New System.Drawing.Point(0, 8)
    Me.lblIcon.Name = "lblIcon"
    Me.lblIcon.Size = New System.Drawing.Size(32, 24)
    Me.lblIcon.TabIndex = 3
    '
    'srcScript
    '
    Me.srcScript.AutoCorrection = True
    Me.srcScript.BackColor = System.Drawing.SystemColors.Window
    Me.srcScript.Braces.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
    Me.srcScript.Braces.BracesOptions = CType(3, QWhale.Editor.TextSource.BracesOptions)
    Me.srcScript.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.srcScript.Dock = System.Windows.Forms.DockStyle.Fill
    Me.srcScript.Font = New System.Drawing.Font("Courier New", 10.0!)
    Me.srcScript.Gutter.LineNumbersForeColor = System.Drawing.SystemColors.ControlDark
    Me.srcScript.Gutter.LineNumbersLeftIndent = 0
    Me.srcScript.Gutter.Options = CType(73, QWhale.Editor.GutterOptions)
    Me.srcScript.HyperText.HighlightHyperText = True
    Me.srcScript.Location = New System.Drawing.Point(5, 5)
    Me.srcScript.Margin = New System.Windows.Forms.Padding(0)
    Me.srcScript.Name = "srcScript"
    Me.srcScript.Outlining.AllowOutlining = True
    Me.srcScript.Size = New System.Drawing.Size(443, 254)
    Me.srcScript.SyntaxPaint.ReadonlyBackColor = System.Drawing.SystemColors.ControlLight
    Me.srcScript.TabIndex = 1
    Me.srcScript.Text = "Dim d As Double = 5.0" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Dim r As Double = 1.4" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "For i As Int32 = 1 To 100" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  Dim c As" & _
        " New OnCircle(x, i*d)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  c.Rotate(i*r, New On3dVector(0,1,0))" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  A.Add(c)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Next"
    Me.srcScript.WhiteSpace.EofSymbol = ChrW(171)
    Me.srcScript.WhiteSpace.TabSymbol = ChrW(187)
    '
    'VbParser
    '
    Me.VbParser.DefaultState = 0
    Me.VbParser.Options = CType(991, QWhale.Syntax.SyntaxOptions)
    Me.VbParser.XmlScheme = resources.GetString("VbParser.XmlScheme")
    '
    'CsParser
    '
    Me.CsParser.DefaultState = 0
    Me.CsParser.Options = CType(463, QWhale.Syntax.SyntaxOptions)
    Me.CsParser.XmlScheme = resources.GetString("CsParser.XmlScheme")
    '
    'imgDNIcons
    '
    Me.imgDNIcons.ImageStream = CType(resources.GetObject("imgDNIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.imgDNIcons.TransparentColor = System.Drawing.Color.Transparent
    Me.imgDNIcons.Images.SetKeyName(0, "CSFile.png")
    Me.imgDNIcons.Images.SetKeyName(1, "VBFile.png")
    '
    'ScriptEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(453, 296)
    Me.Controls.Add(Me.srcScript)
    Me.Controls.Add(Me.pnlControls)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(320, 200)
    Me.Name = "ScriptEditor"
    Me.Padding = New System.Windows.Forms.Padding(5)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "ScriptEditor"
    Me.pnlControls.ResumeLayout(False)
    Me.tblShrink.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlControls As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Protected WithEvents VbParser As QWhale.Syntax.Parsers.VbParser
  Protected WithEvents CsParser As QWhale.Syntax.Parsers.CsParser
  Public WithEvents srcScript As QWhale.Editor.SyntaxEdit
  Friend WithEvents lnkSupport As System.Windows.Forms.LinkLabel
  Friend WithEvents imgDNIcons As System.Windows.Forms.ImageList
  Friend WithEvents lblIcon As System.Windows.Forms.Label
  Friend WithEvents pnlSep As System.Windows.Forms.Panel
  Friend WithEvents chkShrink As System.Windows.Forms.CheckBox
  Friend WithEvents tblShrink As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
End Class
