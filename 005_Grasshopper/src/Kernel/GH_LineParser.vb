' Abstract base whose subclasses turn one text line into an object and set a GH_LineParserAction
' by reference.
Namespace Grasshopper.Kernel
  Public MustInherit Class GH_LineParser
    Public MustOverride Function ParseLine(line As String, ByRef action As GH_LineParserAction) As Object
  End Class
End Namespace
