' Orders render contents by ChildSlotName using the culture-sensitive, case-sensitive
' String.Compare, under which a Nothing name sorts first.
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
Public Class ChildSlotNameComparer
    Implements IComparer(Of RenderContent)

    Public Function Compare(x As RenderContent, y As RenderContent) As Integer Implements IComparer(Of RenderContent).Compare
        Return String.Compare(x.ChildSlotName, y.ChildSlotName)
    End Function
End Class
End Namespace
