Namespace Grasshopper.GUI
  ''' <summary>
  ''' Warns that an add-on folder holds its own copy of the kernel assembly, which must not be
  ''' copied next to add-ons. The path of the copy is shown in txtFilePath.
  ''' </summary>
  Public Class GH_KernelAssemblyCopyLocalWarning
    Inherits Form

    Friend WithEvents txtFilePath As TextBox
    Friend WithEvents lblMessage As Label
    Friend WithEvents btnOK As Button

    Public Sub New()
      lblMessage = New Label With {
        .Dock = DockStyle.Top,
        .Height = 48,
        .Text = "A copy of the Grasshopper kernel assembly was found among the add-on files. Set Copy Local to False for references to Grasshopper and delete this file:"}
      txtFilePath = New TextBox With {.Dock = DockStyle.Top, .ReadOnly = True}
      btnOK = New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
      Controls.Add(btnOK)
      Controls.Add(txtFilePath)
      Controls.Add(lblMessage)
      AcceptButton = btnOK
      Text = "Kernel assembly copy"
      FormBorderStyle = FormBorderStyle.FixedDialog
      ClientSize = New Size(480, 110)
    End Sub
  End Class
End Namespace
