' Declares the callback signatures for key presses and text changes raised by a
' GH_MenuTextBoxCollection, which is passed as sender.
Namespace Grasshopper.GUI
  Public Delegate Sub GH_MenuTextBoxKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
  Public Delegate Sub GH_MenuCustomControlKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
  Public Delegate Sub GH_MenuTextBoxTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal iText As String)
End Namespace
