' Form whose Load handler applies the shared text-rendering fix to its controls and fills the info
' label with guidance on lexical masks.
Option Strict On

Imports System.Windows.Forms

Namespace Grasshopper.GUI
Public Class GH_LexerMaskEditor

  Private Sub GH_LexerMaskEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    lblInfo.Text = "Enter your Lexical mask here. Lexical masks must adhere to strict rules. See the Path Lexer object helpfile for further details."
  End Sub

End Class
End Namespace
