Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports M = Tests.GrasshopperEditorMenuTests

''' <summary>
''' The editor's jobs on the objects of a document (part 005), in the editor the host command
''' opens: clusters, user objects, the colour swatch.
''' </summary>
Public Class GrasshopperEditorObjectsTests

  ''' <summary>A new document holding sliders a = 2.5 and b = 4 wired into Addition, and its sum in a number param.</summary>
  Private Shared Function NewSum(ByVal ed As GH_DocumentEditor) As IGH_Component
    M.Click(ed, "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    Dim add As IGH_Component = DirectCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}")), IGH_Component)
    add.Attributes.Pivot = New PointF(300, 130)
    doc.AddObject(add, False)
    For i As Integer = 0 To 1
      Dim slider As New GH_NumberSlider() With {.NickName = "ab"(i)}
      slider.CreateAttributes()
      slider.Attributes.Pivot = New PointF(50, 100 + 60 * i)
      slider.Slider.Maximum = 10D
      slider.Slider.DecimalPlaces = 1
      slider.SetSliderValue(If(i = 0, 2.5D, 4D))
      doc.AddObject(slider, False)
      add.Params.Input(i).AddSource(slider)
    Next
    Dim sum As New Param_Number() With {.NickName = "sum"}
    sum.CreateAttributes()
    sum.Attributes.Pivot = New PointF(450, 130)
    doc.AddObject(sum, False)
    sum.AddSource(add.Params.Output(0))
    doc.Enabled = True
    doc.NewSolution(False)
    Return add
  End Function
  Private Shared Function Sum(ByVal doc As GH_Document) As String
    Dim param As IGH_Param = doc.Objects.OfType(Of Param_Number)().Single(Function(p) p.NickName = "sum")
    Return String.Join(",", param.VolatileData.AllData(True).Select(Function(g) g.ToString()))
  End Function

  <Fact>
  Public Sub ClusterKeepsTheWiresAcrossItsEdgeAndOpensItsInsideOnDoubleClick()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim add As IGH_Component = NewSum(ed)
    Dim doc As GH_Document = M.Canvas.Document
    Assert.Equal("6.5", Sum(doc))
    M.SelectOnly(doc, add)
    M.Click(ed, "mnuClusterSelection")
    Dim cluster As GH_Cluster = doc.Objects.OfType(Of GH_Cluster)().Single()
    Assert.Equal({"a", "b"}, cluster.Params.Input.Select(Function(p) p.Sources.Single().NickName).ToArray())
    Assert.Same(cluster.Params.Output.Single(), doc.Objects.OfType(Of Param_Number)().Single().Sources.Single())
    Assert.Equal("6.5", Sum(doc))

    Dim file As String = Path.Combine(Path.GetTempPath(), "cluster_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      Assert.True(New GH_DocumentIO(doc).Save(file))
      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      io.Document.Enabled = True
      io.Document.NewSolution(False)
      Assert.Equal("6.5", Sum(io.Document))
    Finally
      System.IO.File.Delete(file)
    End Try

    ' A double click opens the inside; an edit there (both inputs of Addition fed by b) reaches
    ' the cluster once the inside is closed.
    cluster.Attributes.ExpireLayout()
    cluster.Attributes.PerformLayout()
    Dim box As RectangleF = cluster.Attributes.Bounds
    Dim at As PointF = M.Canvas.Viewport.ProjectPoint(New PointF(box.X + 0.5F * box.Width, box.Y + 0.5F * box.Height))
    Dim args As New MouseEventArgs(MouseButtons.Left, 2, CInt(at.X), CInt(at.Y), 0)
    GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(M.Canvas, {args})
    Assert.Same(cluster.InternalDocument, M.Canvas.Document)
    Dim inner As IGH_Component = M.Canvas.Document.Objects.OfType(Of IGH_Component)().Single()
    inner.Params.Input(0).RemoveAllSources()
    inner.Params.Input(0).AddSource(inner.Params.Input(1).Sources.Single())
    M.Canvas.Document.Modified()
    M.WhenShown("Close document", Sub(box2) M.ControlOf(Of Button)(box2, Function(b) b.Text.Replace("&", "") = "No").PerformClick())
    M.Click(ed, "mnuClose")
    ' Back on the outer document, as picked from the open documents.
    M.Canvas.Document = doc
    Assert.Equal("8", Sum(doc))
  End Sub
End Class
