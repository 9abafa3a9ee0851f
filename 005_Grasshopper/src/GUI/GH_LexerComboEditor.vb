Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Edits a list of path mapping rules, one rule a line, written as "source -> target" masks.
  ''' </summary>
  Public Class GH_LexerComboEditor
    Inherits Form

    Friend WithEvents txtRules As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    Public Const RuleSeparator As String = "->"

    Public Sub New()
      Text = "Path Mapping Rules"
      FormBorderStyle = FormBorderStyle.SizableToolWindow
      StartPosition = FormStartPosition.Manual
      ClientSize = New Size(420, 240)
      MinimizeBox = False
      MaximizeBox = False
      ShowInTaskbar = False

      txtRules = New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both,
        .WordWrap = False, .Font = GH_FontServer.Console, .Dock = DockStyle.Fill}
      btnOK = New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right, .Width = 80}
      btnCancel = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right, .Width = 80}
      Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 28, .Padding = New Padding(2)}
      ' Right-docked controls added later dock first, so btnCancel is rightmost with btnOK to its
      ' left.
      buttons.Controls.Add(btnOK)
      buttons.Controls.Add(btnCancel)
      ' The buttons panel is added last, so it docks to the bottom first and txtRules fills what
      ' is left.
      Controls.Add(txtRules)
      Controls.Add(buttons)
      ' With no AcceptButton, Enter adds a new line in txtRules instead of closing the dialog.
      AcceptButton = Nothing
      CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The rules in the text. Reading throws when a line is not of the form "source -> target".
    ''' </summary>
    Public Property Lexers As List(Of GH_LexerCombo)
      Get
        Dim rules As New List(Of GH_LexerCombo)
        For Each line As String In txtRules.Lines
          If String.IsNullOrWhiteSpace(line) Then Continue For
          ' The split is at the first "->". For example, "{0;1} -> {1}" gives source "{0;1}" and
          ' target "{1}", and "a->b->c" gives target "b->c". Blank lines are skipped. The first
          ' bad line throws, so no partial list is returned.
          Dim split As Integer = line.IndexOf(RuleSeparator, StringComparison.Ordinal)
          If split < 0 Then Throw New FormatException(String.Format("Rule '{0}' has no '{1}'.", line, RuleSeparator))
          rules.Add(New GH_LexerCombo(line.Substring(0, split).Trim(), line.Substring(split + RuleSeparator.Length).Trim()))
        Next
        Return rules
      End Get
      Set(value As List(Of GH_LexerCombo))
        Dim lines As New List(Of String)
        If value IsNot Nothing Then
          For Each rule As GH_LexerCombo In value
            ' Spaces are written around the separator; the Trim calls in the getter remove them,
            ' so the masks read back unchanged. A Nothing list clears the text.
            lines.Add(String.Format("{0} {1} {2}", rule.Source.Mask, RuleSeparator, rule.Target.Mask))
          Next
        End If
        txtRules.Lines = lines.ToArray()
      End Set
    End Property
  End Class
End Namespace
