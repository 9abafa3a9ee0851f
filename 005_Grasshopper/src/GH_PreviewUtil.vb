Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Shows the geometry picked so far in the host viewports while a getter runs. Dispose takes
  ''' the preview away again.
  ''' </summary>
  Public Class GH_PreviewUtil
    Inherits Rhino.Display.DisplayConduit
    Implements IDisposable

    Private ReadOnly m_vectors As New List(Of Rhino.Geometry.Line)

    Public Sub New(ByVal enabled As Boolean)
      Me.Enabled = enabled
    End Sub

    ''' <summary>Adds a vector, drawn as an arrow along the line.</summary>
    Public Sub AddVector(ByVal vector As Rhino.Geometry.Line)
      m_vectors.Add(vector)
    End Sub

    Public Sub Redraw()
      Dim doc As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc
      If doc IsNot Nothing Then doc.Views.Redraw()
    End Sub

    Protected Overrides Sub CalculateBoundingBox(ByVal e As Rhino.Display.CalculateBoundingBoxEventArgs)
      For Each vector As Rhino.Geometry.Line In m_vectors
        e.IncludeBoundingBox(vector.BoundingBox)
      Next
    End Sub

    Protected Overrides Sub PostDrawObjects(ByVal e As Rhino.Display.DrawEventArgs)
      For Each vector As Rhino.Geometry.Line In m_vectors
        e.Display.DrawArrow(vector, Color.DarkRed)
      Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Enabled = False
      m_vectors.Clear()
      Redraw()
    End Sub
  End Class
End Namespace
