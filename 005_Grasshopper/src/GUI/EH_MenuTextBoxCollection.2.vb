' Declares the delegate signatures EH_MenuTextBoxCollection uses for key-down and text-changed
' callbacks; text changes pass the new string.
Namespace Grasshopper.GUI

Public Delegate Sub EH_MenuCustomControlKeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As Windows.Forms.KeyEventArgs)
Public Delegate Sub EH_MenuTextBoxKeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As Windows.Forms.KeyEventArgs)
Public Delegate Sub EH_MenuTextBoxTextChanged(ByVal sender As EH_MenuTextBoxCollection, ByVal iText As String)

End Namespace
