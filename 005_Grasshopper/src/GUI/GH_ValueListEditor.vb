' Lets the user edit a list of name/expression items as plain text. AssignValues writes the items
' as aligned "name = expression" lines and clears the changed flag. Any edit to the text box sets
' that flag again. RetrieveValues parses the current lines back into items.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports System.Text

Namespace Grasshopper.GUI
Public Class GH_ValueListEditor

  Dim m_changed As Boolean = False

  Public Sub New()
    InitializeComponent()
  End Sub

  Private Sub GH_ValueListEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    ListTextBox.Font = GH_FontServer.Console
  End Sub

  Public Sub AssignValues(ByVal values As IList(Of GH_ValueListItem))
    Dim name_length As Integer = 0
    For Each itm As GH_ValueListItem In values
      name_length = Math.Max(name_length, itm.Name.Length)
    Next

    Dim bld As New StringBuilder
    For Each itm As GH_ValueListItem In values
      Dim item_name As String = itm.Name
      ' Pads every name to the longest name plus one space so the "=" signs line up. For example,
      ' with names "a" and "abc", the lines become "a   = x" and "abc = y".
      item_name = item_name & New String(" "c, name_length + 1 - item_name.Length)
      bld.AppendLine(String.Format("{0}= {1}", item_name, itm.Expression))
    Next

    ListTextBox.Text = bld.ToString
    ' Setting Text raises TextChanged, which sets the flag, so the flag is cleared only after the
    ' text has been assigned.
    m_changed = False
  End Sub

  Private Sub ListTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListTextBox.TextChanged
    m_changed = True
  End Sub

  Public Function RetrieveValues() As List(Of GH_ValueListItem)
    Dim items As New List(Of GH_ValueListItem)
    Dim lines() As String = ListTextBox.Lines

    For Each line As String In lines
      line = line.Trim()
      If (line.Length = 0) Then Continue For
      ' The split happens at the first "=", so any later "=" stays part of the expression.
      Dim pos As Integer = line.IndexOf("=")
      If (pos < 0) Then
        ' A line without "=" becomes both the name and a quoted expression, so red gives the name
        ' red and the expression "red".
        items.Add(New GH_ValueListItem(line, """" & line & """"))
        Continue For
      End If

      Dim name As String = line.Substring(0, pos)
      Dim expr As String = line.Substring(pos + 1)
      name = name.Trim()
      expr = expr.Trim()
      items.Add(New GH_ValueListItem(name, expr))
    Next

    Return items
  End Function

  Public ReadOnly Property Changed As Boolean
    Get
      Return m_changed
    End Get
  End Property
End Class
End Namespace
