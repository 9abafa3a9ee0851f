Namespace Grasshopper.GUI.Pattern
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_PathPatternSyntax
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_PathPatternSyntax))
        Me.txtPath = New QWhale.Editor.SyntaxEdit(Me.components)
        Me.PathParser = New QWhale.Syntax.Parser()
        Me.SuspendLayout()
        '
        'txtPath
        '
        Me.txtPath.AcceptReturns = False
        Me.txtPath.AcceptTabs = False
        Me.txtPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtPath.BorderStyle = QWhale.Common.EditBorderStyle.None
        Me.txtPath.Braces.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.txtPath.Braces.BracesOptions = QWhale.Editor.TextSource.BracesOptions.Check
        Me.txtPath.CodeCompletionChars = New Char(-1) {}
        Me.txtPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPath.Dock = System.Windows.Forms.DockStyle.Top
        Me.txtPath.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPath.Gutter.Visible = False
        Me.txtPath.HyperText.ShowHints = False
        Me.txtPath.IndentOptions = QWhale.Editor.TextSource.IndentOptions.None
        Me.txtPath.Lexer = Me.PathParser
        Me.txtPath.Location = New System.Drawing.Point(0, 0)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.NavigateOptions = QWhale.Editor.TextSource.NavigateOptions.Default
        Me.txtPath.Scrolling.Options = QWhale.Editor.ScrollingOptions.None
        Me.txtPath.Scrolling.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.txtPath.Selection.Options = CType((((((QWhale.Editor.SelectionOptions.SelectionRegions Or QWhale.Editor.SelectionOptions.PrimarySelection) _
                    Or QWhale.Editor.SelectionOptions.MultiSelection) _
                    Or QWhale.Editor.SelectionOptions.DragDrop) _
                    Or QWhale.Editor.SelectionOptions.AllowAltDrag) _
                    Or QWhale.Editor.SelectionOptions.OvertypeCaret), QWhale.Editor.SelectionOptions)
        Me.txtPath.SingleLineMode = True
        Me.txtPath.Size = New System.Drawing.Size(366, 22)
        Me.txtPath.SyntaxPaint.SyntaxErrorsHints = False
        Me.txtPath.TabIndex = 0
        Me.txtPath.Text = "Dim ljflkjdfhgjdf : dfgd= 9"
        '
        'PathParser
        '
        Me.PathParser.DefaultState = 0
        Me.PathParser.XmlScheme = resources.GetString("PathParser.XmlScheme")
        '
        'GH_PathPatternSyntax
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txtPath)
        Me.Name = "GH_PathPatternSyntax"
        Me.Size = New System.Drawing.Size(366, 88)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtPath As QWhale.Editor.SyntaxEdit
    Friend WithEvents PathParser As QWhale.Syntax.Parser

End Class
End Namespace
