Option Explicit On 'Obviously...
Option Strict On 'Avoid implicit type conversions

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Has only shared members; the private constructor prevents instances.
  ''' </summary>
  Public NotInheritable Class EH_MenuShortCutWrapper

#Region " Private Constructor "

    Private Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Searches depth-first and clicks the first matching item, then returns True. It returns False
    ''' when nothing matched.
    ''' </summary>
    Public Shared Function GenerateShortcutCommand(ByVal iKeys As System.Windows.Forms.Keys, ByVal iBase As System.Windows.Forms.ToolStrip) As Boolean

      ' Base Item is usually the main menu strip 
      ' Easy to access when working with nested dropdown
      ' Must be used for all toolstripmenuitem for a  given form
      For Each itm As System.Windows.Forms.ToolStripItem In iBase.Items
        ' Enabled and Visible are checked only at this level; nested items reached through the
        ' recursion are tested without these checks.
        If Not itm.Enabled Then Continue For
        If Not itm.Visible Then Continue For
        If TypeOf itm Is System.Windows.Forms.ToolStripMenuItem AndAlso GenerateShortcutCommand(iKeys, DirectCast(itm, System.Windows.Forms.ToolStripMenuItem)) Then Return True
      Next

      Return False
    End Function

    Protected Shared Function GenerateShortcutCommand(ByVal iKeys As System.Windows.Forms.Keys, ByVal iItem As System.Windows.Forms.ToolStripMenuItem) As Boolean

      ' Click the ToolStripMenuItem when the key event match the one associate to the control
      If iItem.ShortcutKeys = iKeys Then iItem.PerformClick() : Return True

      ' When the pressed key does not match a control shortcut, then try special shortcuts.
      Dim txt As String = iItem.ShortcutKeyDisplayString
      If Not System.String.IsNullOrEmpty(txt) Then
        ' The display string may list comma-separated alternatives, which are trimmed and
        ' upper-cased before comparison. For example, "Ctrl+W, Esc" also lets Escape trigger the
        ' item. Only a bare key without modifiers matches, and unrecognised names are ignored.
        Dim alts As String() = txt.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        For Each altkey As String In alts
          Dim key As String = altkey
          key = key.Trim
          key = key.ToUpperInvariant

          Select Case key
            Case "HOME"
              If iKeys = Windows.Forms.Keys.Home Then iItem.PerformClick() : Return True
            Case "END"
              If iKeys = Windows.Forms.Keys.End Then iItem.PerformClick() : Return True
            Case "PGUP", "PG UP", "PAGE UP"
              If iKeys = Windows.Forms.Keys.Prior Then iItem.PerformClick() : Return True
            Case "PGDN", "PG DN", "PAGE DOWN"
              If iKeys = Windows.Forms.Keys.Next Then iItem.PerformClick() : Return True
            Case "ESC", "ESCAPE"
              If iKeys = Windows.Forms.Keys.Escape Then iItem.PerformClick() : Return True
          End Select
        Next
      End If

      ' Analyze the dropdown item
      For Each itm As System.Windows.Forms.ToolStripItem In iItem.DropDownItems
        If TypeOf itm Is System.Windows.Forms.ToolStripMenuItem AndAlso GenerateShortcutCommand(iKeys, DirectCast(itm, System.Windows.Forms.ToolStripMenuItem)) Then Return True
      Next

      Return False
    End Function

#End Region

  End Class
End Namespace
