' Shows a dialog with a LoftOptionsUI panel above Ok and Cancel buttons, and returns True when Ok
' closes it and False when Cancel does. Callers read the chosen options through the UI property
' afterwards.
Imports Eto
Imports Eto.Forms
Imports SurfaceComponents.SurfaceComponents

Namespace SurfaceComponents.SurfaceComponents
Public Class LoftOptionsDialog
    Inherits Dialog(Of Boolean)

    Private uiValue As LoftOptionsUI
    Public ReadOnly Property UI As LoftOptionsUI
        Get
            Return uiValue
        End Get
    End Property

    Public Sub New()

        Title = "Loft Options"
        ' Created before the layout below reads it through UI; otherwise Nothing would be placed
        ' in the content.
        uiValue = New LoftOptionsUI()

        ' define default buttons
        Dim ok As New Button() With {.Text = "Ok"}
        AddHandler ok.Click, AddressOf Ok_Click
        Dim cancel As New Button() With {.Text = "Cancel"}
        AddHandler cancel.Click, AddressOf Cancel_Click

        ' Sets the dialog's default and abort buttons to the same buttons whose handlers close it.
        Me.DefaultButton = ok
        Me.AbortButton = cancel

        ' create the stack layout for the items.
        Dim stackButtons = New StackLayout(Nothing, ok, cancel) With {.Spacing = 2, .Orientation = Orientation.Horizontal}
        Me.Content = New StackLayout(UI, stackButtons) With {.Padding = 5, .HorizontalContentAlignment = HorizontalAlignment.Stretch}
    End Sub

    Private Sub Ok_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' True becomes the dialog's Boolean result.
        Close(True)
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Close(False)
    End Sub

End Class
End Namespace
