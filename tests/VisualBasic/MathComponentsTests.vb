Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

''' <summary>
''' The math components of parts 011 and 027 (MathComponents.gha): the component server loads the
''' library from the folder of Grasshopper.dll, each component is placed in a document, given its
''' inputs as stored values and solved, and its outputs are read back.
''' </summary>
Public Class MathComponentsTests

  Private Shared ReadOnly s_loaded As Boolean = Grasshopper.Instances.ComponentServer.LoadExternalFiles(False)

  ''' <summary>Places the component with this id in a new document, sets its inputs and solves it.</summary>
  Private Shared Function Solve(ByVal id As String, ParamArray inputs As Object()) As IGH_Component
    Assert.True(s_loaded)
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid(id)), IGH_Component)
    Assert.NotNull(component)
    Dim document As New GH_Document()
    document.AddObject(component, False)
    For i As Integer = 0 To inputs.Length - 1
      If inputs(i) Is Nothing Then Continue For
      Dim param As Object = component.Params.Input(i)
      param.PersistentData.Clear()
      If TypeOf inputs(i) Is Array Then
        param.SetPersistentData(DirectCast(inputs(i), Object()))
      Else
        param.SetPersistentData(New Object() {inputs(i)})
      End If
    Next
    document.NewSolution(False)
    Return component
  End Function

  ''' <summary>The items of an output, as their plain values.</summary>
  Private Shared Function Values(ByVal component As IGH_Component, ByVal output As Integer) As List(Of Object)
    Return component.Params.Output(output).VolatileData.AllData(True).Select(Function(g As IGH_Goo) g.ScriptVariable()).ToList()
  End Function

  Private Shared Function Messages(ByVal component As IGH_Component, ByVal level As GH_RuntimeMessageLevel) As String
    Return String.Join("|", component.RuntimeMessages(level))
  End Function

  <Fact>
  Public Sub SequencesAndListsGiveSeriesAndItems()
    ' Series: start 2, step 0.5, count 4.
    Dim series As IGH_Component = Solve("{E64C5FB1-845C-4ab1-8911-5F338516BA67}", 2.0, 0.5, 4)
    Assert.Equal(New Object() {2.0, 2.5, 3.0, 3.5}, Values(series, 0).ToArray())

    ' List Item wraps index 5 into a list of three: item 2.
    Dim item As IGH_Component = Solve("{285DDD8A-5398-4a3e-B3C2-361025711A51}", New Object() {"a", "b", "c"}, 5, True)
    Assert.Equal(New Object() {"c"}, Values(item, 0).ToArray())
    ' Without wrapping the same index is out of range: a warning and no item.
    Dim outOfRange As IGH_Component = Solve("{285DDD8A-5398-4a3e-B3C2-361025711A51}", New Object() {"a", "b", "c"}, 5, False)
    Assert.Empty(Values(outOfRange, 0))
    Assert.Contains("index too high", Messages(outOfRange, GH_RuntimeMessageLevel.Warning))
  End Sub

  <Fact>
  Public Sub OperatorsWorkOnNumbersPointsAndExpressions()
    Dim add As IGH_Component = Solve("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}", 2, 3.5)
    Assert.Equal(New Object() {5.5}, Values(add, 0).ToArray())
    ' Text is evaluated as an expression first.
    Dim text As IGH_Component = Solve("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}", "2*3", 1)
    Assert.Equal(New Object() {7}, Values(text, 0).ToArray())
    ' A complex number and a point cannot be added: an error and no result.
    Dim mixed As IGH_Component = Solve("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}", New GH_ComplexNumber(New Complex(1, 1)), New GH_Point(New Rhino.Geometry.Point3d(1, 2, 3)))
    Assert.Empty(Values(mixed, 0))
    Assert.Contains("not defined for [Complex] and [Point]", Messages(mixed, GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub FunctionsMapEveryKindOfValue()
    ' Cosine of a point maps each coordinate.
    Dim cosine As IGH_Component = Solve("{D2D2A900-780C-4d58-9A35-1F9D8D35DF6F}", New GH_Point(New Rhino.Geometry.Point3d(0, Math.PI, 0)))
    Dim p As Rhino.Geometry.Point3d = CType(Values(cosine, 0).Single(), Rhino.Geometry.Point3d)
    Assert.Equal(1.0, p.X, 12) : Assert.Equal(-1.0, p.Y, 12) : Assert.Equal(1.0, p.Z, 12)
    ' One over zero: an error, and infinity as the result.
    Dim oneOver As IGH_Component = Solve("{797D922F-3A1D-46fe-9155-358B009B5997}", 0.0)
    Assert.Contains("Division by zero", Messages(oneOver, GH_RuntimeMessageLevel.Error))
    ' Log10 of 1000 is 3; of a negative number NaN, so no output.
    Assert.Equal(3.0, CDbl(Values(Solve("{D0787F37-D976-48c9-A4B0-29D6C4059CF3}", 1000.0), 0).Single()), 12)
    Assert.Empty(Values(Solve("{D0787F37-D976-48c9-A4B0-29D6C4059CF3}", -1.0), 0))
  End Sub

  <Fact>
  Public Sub EquationsEvaluateTheirExpression()
    ' F(x) with "x^2+1" at x = 3.
    Dim f As IGH_Component = Solve("{0B7D1129-7B88-4322-AAD3-56FD1036A8F6}", "x^2+1", 3.0)
    Assert.Equal(10.0, CDbl(Values(f, 0).Single()), 12)
    ' An expression that does not parse gives an error naming the input values.
    Dim bad As IGH_Component = Solve("{0B7D1129-7B88-4322-AAD3-56FD1036A8F6}", "x+*", 3.0)
    Assert.Empty(Values(bad, 0))
    Assert.Contains("Expression generated an error", Messages(bad, GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub DomainsAndRemapping()
    Dim domain As IGH_Component = Solve("{D1A28E95-CF96-4936-BF34-8BF142D731BF}", 10.0, 2.0)
    Dim i As Rhino.Geometry.Interval = CType(Values(domain, 0).Single(), Rhino.Geometry.Interval)
    Assert.Equal(10.0, i.T0) : Assert.Equal(2.0, i.T1)
    ' 5 in [0,10] remapped to [100,200] is 150.
    Dim remap As IGH_Component = Solve("{FA314286-867B-41fa-A7F6-3F474197BB81}", 5.0, New Rhino.Geometry.Interval(0, 10), New Rhino.Geometry.Interval(100, 200))
    Assert.Equal(150.0, CDbl(Values(remap, 0).Single()), 12)
  End Sub

  <Fact>
  Public Sub BooleansColoursComplexAndMatrices()
    Assert.Equal(New Object() {False}, Values(Solve("{28F35E12-CD50-4bce-B036-695C2A3D04DA}", True, False), 0).ToArray())
    Dim colour As Color = CType(Values(Solve("{49D2E200-B34E-4e1c-82A3-07FEB4CB9378}", 255, 10, 20, 30), 0).Single(), Color)
    Assert.Equal(Color.FromArgb(255, 10, 20, 30).ToArgb(), colour.ToArgb())
    ' (1+2i)² = -3+4i
    Dim z As IGH_Component = Solve("{63D12974-2915-4ccf-AC26-5D566C3BAC92}", 1.0, 2.0)
    Dim square As IGH_Component = Solve("{0B0F1203-2EA8-4250-A45A-CCA7AD2E5B76}", z.Params.Output(0).VolatileData.AllData(True).Single())
    Dim c As Complex = CType(Values(square, 0).Single(), Complex)
    Assert.Equal(-3.0, c.Real, 12) : Assert.Equal(4.0, c.Imaginary, 12)
    ' A 2x2 matrix of four values.
    Dim matrix As IGH_Component = Solve("{54AC80CF-74F3-43f7-834C-0E3FE94632C6}", 2, 2, New Object() {1.0, 2.0, 3.0, 4.0})
    Dim m As Rhino.Geometry.Matrix = CType(Values(matrix, 0).Single(), Rhino.Geometry.Matrix)
    Assert.Equal(3.0, m(1, 0))
  End Sub

  <Fact>
  Public Sub SetsAndStrings()
    Dim setMap As IGH_Component = Solve("{2CB4BF85-A282-464c-B42C-8E735D2A0A74}", New Object() {"a", "b", "a", "c"})
    Assert.Equal(New Object() {"a", "b", "c"}, Values(setMap, 0).ToArray())
    Assert.Equal(New Object() {"ab"}, Values(Solve("{01CBD6E3-CCBE-4c24-BAEB-46E10553E18B}", "a", "b"), 0).ToArray())
    Assert.Equal(New Object() {"x", "y", "z"}, Values(Solve("{04887D01-504C-480e-B2A2-01EA19CC5922}", "x,y,z", ","), 0).ToArray())
  End Sub
End Class
