Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Document

    ''' <summary>
    ''' True while the view is being moved (dynamic display): previews then draw boxes in place of
    ''' their geometry.
    ''' </summary>
    Public Shared Function DrawInBoxMode(pipeline As DisplayPipeline) As Boolean
      Return pipeline IsNot Nothing AndAlso pipeline.IsDynamicDisplay
    End Function

    ''' <summary>
    ''' Draws a text dot at the point in the preview colour (selected items come in with the
    ''' selected colour already), with white text.
    ''' </summary>
    Public Sub DrawDotPreview(pipeline As DisplayPipeline, selected As Boolean, point As Point3d, text As String,
                              fontHeight As Integer, fontFace As String, colour As Color)
      If pipeline Is Nothing OrElse String.IsNullOrEmpty(text) OrElse Not point.IsValid Then Return
      Dim dot As New TextDot(text, point)
      If fontHeight > 0 Then dot.FontHeight = fontHeight
      If Not String.IsNullOrEmpty(fontFace) Then dot.FontFace = fontFace
      pipeline.DrawDot(dot, colour, Color.White, colour)
    End Sub

  End Class
End Namespace
