Namespace Grasshopper.GUI
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class EH_ParserFunctionViewer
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
      Me.lstFunctions = New System.Windows.Forms.ListView
      Me.colName = New System.Windows.Forms.ColumnHeader
      Me.colSignature = New System.Windows.Forms.ColumnHeader
      Me.colDescription = New System.Windows.Forms.ColumnHeader
      Me.SuspendLayout()
      '
      'lstFunctions
      '
      Me.lstFunctions.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colSignature, Me.colDescription})
      Me.lstFunctions.Dock = System.Windows.Forms.DockStyle.Fill
      Me.lstFunctions.GridLines = True
      Me.lstFunctions.Location = New System.Drawing.Point(0, 0)
      Me.lstFunctions.Name = "lstFunctions"
      Me.lstFunctions.Size = New System.Drawing.Size(630, 384)
      Me.lstFunctions.TabIndex = 0
      Me.lstFunctions.UseCompatibleStateImageBehavior = False
      Me.lstFunctions.View = System.Windows.Forms.View.Details
      '
      'colName
      '
      Me.colName.Text = "Name"
      '
      'colSignature
      '
      Me.colSignature.Text = "Signature"
      Me.colSignature.Width = 137
      '
      'colDescription
      '
      Me.colDescription.Text = "Description"
      Me.colDescription.Width = 432
      '
      'EH_ParserFunctionViewer
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(630, 384)
      Me.Controls.Add(Me.lstFunctions)
      Me.KeyPreview = True
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "EH_ParserFunctionViewer"
      Me.ShowIcon = False
      Me.ShowInTaskbar = False
      Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
      Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
      Me.Text = "Expression function list"
      Me.ResumeLayout(False)

    End Sub
    Protected WithEvents lstFunctions As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSignature As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDescription As System.Windows.Forms.ColumnHeader
  End Class
End Namespace
