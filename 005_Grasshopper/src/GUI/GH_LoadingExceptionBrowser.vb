' Shows a list of plugin loading exceptions as folded panels stacked in pnlExceptions, and exports
' the same list as plain text to a file or the clipboard. LoadErrors replaces everything shown: it
' clears the stored list, disposes the old panels, then adds one error panel and one separator per
' exception. m_errors keeps the entries so that ErrorsToText can rebuild the text for both export
' buttons.
Imports System.IO
Imports System.Text
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_LoadingExceptionBrowser
    ''' <summary>
    ''' Filled only by LoadErrors; the source for text export.
    ''' </summary>
    Private m_errors As New List(Of GH_LoadingException)

    Private Sub GH_LoadingExceptionBrowser_Load(sender As Object, e As EventArgs) Handles Me.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    End Sub

    Public Sub LoadErrors(errors As List(Of GH_LoadingException))

        m_errors.Clear()
        ' Runs backwards because disposing a child removes it from the collection, which would
        ' shift later indices.
        For i As Integer = pnlExceptions.Controls.Count - 1 To 0 Step -1
            pnlExceptions.Controls(i).Dispose()
        Next
        m_errors.AddRange(errors)

        For Each err As GH_LoadingException In errors
            AddError(err)
            AddSeparator()
        Next

    End Sub

    Private Sub AddSeparator()

        Dim s As New GH_HorizontalSeparator()
        s.Height = 4
        s.Dock = DockStyle.Top

        pnlExceptions.Controls.Add(s)
        ' A Top-docked control at child index 0 is docked last, so it lands below the earlier ones
        ' and the list keeps its input order from the top down.
        pnlExceptions.Controls.SetChildIndex(s, 0)

    End Sub
    Private Sub AddError(err As GH_LoadingException)

        Dim ctrl As New GH_LoadingError()
        ctrl.ErrorTitle = err.Name
        ' The triple braces give the type in literal braces, e.g. a Type of Foo shows as "{Foo}".
        ctrl.ErrorMessage = err.Message & System.Environment.NewLine & $"{{{err.Type}}}"
        ctrl.Dock = DockStyle.Top

        pnlExceptions.Controls.Add(ctrl)
        pnlExceptions.Controls.SetChildIndex(ctrl, 0)
        ctrl.Folded = True

    End Sub

    Private Function ErrorsToText() As String

        Dim rc As New System.Text.StringBuilder()

        ' Each exception becomes its name, a brace block holding the indented message and type,
        ' then a blank line.
        For Each err As GH_LoadingException In m_errors
            rc.AppendLine(err.Name)
            rc.AppendLine("{")
            rc.AppendLine("  " & err.Message)
            rc.AppendLine("  " & err.Type)
            rc.AppendLine("}")
            rc.AppendLine()
        Next

        Return rc.ToString()

    End Function

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles ExportText.Click

        Dim dialog As New SaveFileDialog()
        dialog.Title = "Grasshopper Loading Exceptions Export"
        dialog.Filter = "Text files (*.txt)|*.txt"
        dialog.FileName = "GH_Load_Ex.txt"

        Try

            If dialog.ShowDialog(FindForm()) = DialogResult.OK Then
                File.WriteAllText(dialog.FileName, ErrorsToText())
            End If

        Catch ex As Exception
            ' A failure from the dialog or the file write is reported under the dialog's title.
            MessageBox.Show(FindForm(), ex.Message, dialog.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub CopyAsText_Click(sender As Object, e As EventArgs) Handles CopyAsText.Click
        Try
            Clipboard.SetText(ErrorsToText())
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
