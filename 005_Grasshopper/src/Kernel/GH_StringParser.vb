' Abstract parser base: subclasses turn a string plus GH_ParseOptions into an object.
Imports System.ComponentModel

Namespace Grasshopper.Kernel
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public MustInherit Class GH_StringParser
    Public MustOverride Function Parse(ByVal data As String, ByVal options As GH_ParseOptions) As Object
  End Class
End Namespace
