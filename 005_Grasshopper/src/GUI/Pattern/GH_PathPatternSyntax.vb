' Handles the txtPath editor's custom-draw event and acts only when the foreground is drawn at the
' pre-scan stage; each instance also holds its own Random generator.
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Rhino
Imports QWhale.Editor
Imports QWhale.Syntax
Imports QWhale.Common
Imports QWhale.Syntax.Lexer
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Lingo


Namespace Grasshopper.GUI.Pattern
Public Class GH_PathPatternSyntax

    Private Rnd As New Random

    Private Sub txtPath_CustomDraw(ByVal sender As Object, ByVal e As QWhale.Editor.CustomDrawEventArgs) Handles txtPath.CustomDraw
        ' Both conditions must hold, so any other draw state or stage leaves the handler with no
        ' effect.
        If (e.DrawState = DrawState.Foreground AndAlso e.DrawStage = DrawStage.PreScan) Then
            Dim qux As Integer = 9
        End If
    End Sub
End Class
End Namespace
