Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

''' <summary>
''' The math components of parts 011 and 027 (MathComponents.gha): the component server loads the
''' library from the folder of Grasshopper.dll, each component is placed in a document with its
''' inputs wired to parameters that hold the values, the document is solved, and the outputs are
''' read back.
''' </summary>
Public Class MathComponentsTests


  ''' <summary>
  ''' Places the component with this id in a new document, wires each input to a parameter that
  ''' holds the given value (an array gives a list), and solves the document.
  ''' </summary>
  Private Shared Function Solve(ByVal id As String, ParamArray inputs As Object()) As IGH_Component
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid(id)), IGH_Component)
    Assert.NotNull(component)
    ' The editor enables a document when it shows it; only an enabled document solves.
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(component, False)
    For i As Integer = 0 To inputs.Length - 1
      If inputs(i) Is Nothing Then Continue For
      Dim source As New Parameters.Param_GenericObject()
      If TypeOf inputs(i) Is Array Then
        source.SetPersistentData(DirectCast(inputs(i), Object()))
      Else
        source.SetPersistentData(New Object() {inputs(i)})
      End If
      document.AddObject(source, False)
      component.Params.Input(i).AddSource(source)
    Next
    document.NewSolution(False)
    Return component
  End Function

  ''' <summary>The items of an output, as their plain values.</summary>
  Private Shared Function Values(ByVal component As IGH_Component, ByVal output As Integer) As List(Of Object)
    Return component.Params.Output(output).VolatileData.AllData(True).Select(Function(g As IGH_Goo) g.ScriptVariable()).ToList()
  End Function

  Private Shared Function Strings(ParamArray texts As String()) As Object()
    Return texts.Select(Function(t) CObj(New GH_String(t))).ToArray()
  End Function

  Private Shared Function Messages(ByVal component As IGH_Component, ByVal level As GH_RuntimeMessageLevel) As String
    Return String.Join("|", component.RuntimeMessages(level))
  End Function

  <Fact>
  Public Sub SequencesAndListsGiveSeriesAndItems()
    ' Series: start 2, step 0.5, count 4.
    Dim series As IGH_Component = Solve("{E64C5FB1-845C-4ab1-8911-5F338516BA67}", New GH_Number(2.0), New GH_Number(0.5), New GH_Integer(4))
    Assert.Equal(New Object() {2.0, 2.5, 3.0, 3.5}, Values(series, 0).ToArray())

    ' List Item wraps index 5 into a list of three: item 2.
    Dim item As IGH_Component = Solve("{285DDD8A-5398-4a3e-B3C2-361025711A51}", Strings("a", "b", "c"), New GH_Integer(5), New GH_Boolean(True))
    Assert.Equal(New Object() {"c"}, Values(item, 0).ToArray())
    ' Without wrapping the same index is out of range: a warning and no item.
    Dim outOfRange As IGH_Component = Solve("{285DDD8A-5398-4a3e-B3C2-361025711A51}", Strings("a", "b", "c"), New GH_Integer(5), New GH_Boolean(False))
    Assert.Empty(Values(outOfRange, 0))
    Assert.Contains("index too high", Messages(outOfRange, GH_RuntimeMessageLevel.Warning))
    ' Null Item: a text is neither null nor invalid.
    Dim nullItem As IGH_Component = Solve("{C74EFD0E-7FE3-4c2d-8C9D-295C5672FB13}", New GH_String("a"))
    Assert.Equal(New Object() {False, False}, {Values(nullItem, 0).Single(), Values(nullItem, 1).Single()})
    ' Wrap left unconnected takes its default, False.
    Assert.Equal(New Object() {"b"}, Values(Solve("{285DDD8A-5398-4a3e-B3C2-361025711A51}", Strings("a", "b", "c"), New GH_Integer(1)), 0).ToArray())
  End Sub

  <Fact>
  Public Sub OperatorsWorkOnNumbersPointsAndExpressions()
    Dim add As IGH_Component = Solve("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}", New GH_Integer(2), New GH_Number(3.5))
    Assert.Equal(New Object() {5.5}, Values(add, 0).ToArray())
    ' Text is evaluated as an expression first.
    Dim text As IGH_Component = Solve("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}", New GH_String("2*3"), New GH_Integer(1))
    Assert.Equal(7.0, CDbl(Values(text, 0).Single()))
    ' A complex number and a point cannot be added: an error and no result.
    Dim mixed As IGH_Component = Solve("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}", New GH_ComplexNumber(New Complex(1, 1)), New GH_Point(New Rhino.Geometry.Point3d(1, 2, 3)))
    Assert.Empty(Values(mixed, 0))
    Assert.Contains("not defined for [Complex] and [Point]", Messages(mixed, GH_RuntimeMessageLevel.Error))
    ' True counts as 1 when added to a complex number.
    Dim boolCpx As IGH_Component = Solve("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}", New GH_Boolean(True), New GH_ComplexNumber(New Complex(2, 3)))
    Assert.Equal(New Complex(3, 3), CType(Values(boolCpx, 0).Single(), Complex))
  End Sub

  <Fact>
  Public Sub FunctionsMapEveryKindOfValue()
    ' Cosine of a point maps each coordinate.
    Dim cosine As IGH_Component = Solve("{D2D2A900-780C-4d58-9A35-1F9D8D35DF6F}", New GH_Point(New Rhino.Geometry.Point3d(0, Math.PI, 0)))
    Dim p As Rhino.Geometry.Point3d = CType(Values(cosine, 0).Single(), Rhino.Geometry.Point3d)
    Assert.Equal(1.0, p.X, 12) : Assert.Equal(-1.0, p.Y, 12) : Assert.Equal(1.0, p.Z, 12)
    ' One over zero: an error, and infinity as the result.
    Dim oneOver As IGH_Component = Solve("{797D922F-3A1D-46fe-9155-358B009B5997}", New GH_Number(0.0))
    Assert.Contains("Division by zero", Messages(oneOver, GH_RuntimeMessageLevel.Error))
    ' Log10 of 1000 is 3; of a negative number NaN, so no output.
    Assert.Equal(3.0, CDbl(Values(Solve("{D0787F37-D976-48c9-A4B0-29D6C4059CF3}", New GH_Number(1000.0)), 0).Single()), 12)
    Assert.Empty(Values(Solve("{D0787F37-D976-48c9-A4B0-29D6C4059CF3}", New GH_Number(-1.0)), 0))
  End Sub

  <Fact>
  Public Sub EquationsEvaluateTheirExpression()
    ' F(x) with "x^2+1" at x = 3.
    Dim f As IGH_Component = Solve("{0B7D1129-7B88-4322-AAD3-56FD1036A8F6}", New GH_String("x^2+1"), New GH_Number(3.0))
    Assert.Equal(10.0, CDbl(Values(f, 0).Single()), 12)
    ' An expression that does not parse gives an error and no result.
    Dim bad As IGH_Component = Solve("{0B7D1129-7B88-4322-AAD3-56FD1036A8F6}", New GH_String("x+*"), New GH_Number(3.0))
    Assert.Empty(Values(bad, 0))
    Assert.NotEmpty(bad.RuntimeMessages(GH_RuntimeMessageLevel.Error))
  End Sub

  ''' <summary>
  ''' The component as it stands in its document once the editor opened it from its saved form:
  ''' written to a .ghx file through the kernel's archive, read back and solved.
  ''' </summary>
  Private Shared Function Reopened(ByVal component As IGH_Component) As IGH_Component
    Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "math_" & Guid.NewGuid().ToString("N") & ".ghx")
    Try
      Assert.True(New GH_DocumentIO(component.OnPingDocument()).Save(file))
      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      io.Document.Enabled = True
      io.Document.NewSolution(False)
      Return DirectCast(io.Document.FindObject(component.InstanceGuid, True), IGH_Component)
    Finally
      IO.File.Delete(file)
    End Try
  End Function

  <Fact>
  Public Sub ExpressionOfASavedDocumentEvaluatesItsFormulaWithItsVariables()
    Const Expression As String = "{B3874450-B6E1-4fb9-9ABB-C22C61D6E9F8}"
    Dim opened As IGH_Component = Reopened(Solve(Expression, New GH_String("a*b+1"), New GH_Number(3.0), New GH_Number(4.0)))
    Assert.Equal(13.0, CDbl(Values(opened, 0).Single()), 12)
    ' Each variable is named by its input's nickname.
    opened.Params.Input(2).NickName = "c"
    opened.ExpireSolution(False)
    opened.OnPingDocument().NewSolution(False)
    Assert.Contains("Expression generated an error", Messages(opened, GH_RuntimeMessageLevel.Error))
    Assert.Empty(Values(opened, 0))
    ' A formula that does not parse is reported on the component.
    Dim bad As IGH_Component = Reopened(Solve(Expression, New GH_String("a*+"), New GH_Number(3.0), New GH_Number(4.0)))
    Assert.Empty(Values(bad, 0))
    Assert.NotEmpty(bad.RuntimeMessages(GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub DomainsAndRemapping()
    Dim domain As IGH_Component = Solve("{D1A28E95-CF96-4936-BF34-8BF142D731BF}", New GH_Number(10.0), New GH_Number(2.0))
    Dim i As Rhino.Geometry.Interval = CType(Values(domain, 0).Single(), Rhino.Geometry.Interval)
    Assert.Equal(10.0, i.T0) : Assert.Equal(2.0, i.T1)
    ' 5 in [0,10] remapped to [100,200] is 150.
    Dim remap As IGH_Component = Solve("{FA314286-867B-41fa-A7F6-3F474197BB81}", New GH_Number(5.0), New GH_Interval(New Rhino.Geometry.Interval(0, 10)), New GH_Interval(New Rhino.Geometry.Interval(100, 200)))
    Assert.Equal(150.0, CDbl(Values(remap, 0).Single()), 12)
  End Sub

  <Fact>
  Public Sub BooleansColoursComplexAndMatrices()
    Assert.Equal(New Object() {False}, Values(Solve("{28F35E12-CD50-4bce-B036-695C2A3D04DA}", New GH_Boolean(True), New GH_Boolean(False)), 0).ToArray())
    Dim colour As Color = CType(Values(Solve("{49D2E200-B34E-4e1c-82A3-07FEB4CB9378}", New GH_Integer(255), New GH_Integer(10), New GH_Integer(20), New GH_Integer(30)), 0).Single(), Color)
    Assert.Equal(Color.FromArgb(255, 10, 20, 30).ToArgb(), colour.ToArgb())
    ' Complex 1+2i, and its square (1+2i)² = -3+4i
    Dim z As Complex = CType(Values(Solve("{63D12974-2915-4ccf-AC26-5D566C3BAC92}", New GH_Number(1.0), New GH_Number(2.0)), 0).Single(), Complex)
    Assert.Equal(2.0, z.Imaginary)
    Dim square As IGH_Component = Solve("{0B0F1203-2EA8-4250-A45A-CCA7AD2E5B76}", New GH_ComplexNumber(z))
    Dim c As Complex = CType(Values(square, 0).Single(), Complex)
    Assert.Equal(-3.0, c.Real, 12) : Assert.Equal(4.0, c.Imaginary, 12)
    ' A 2x2 matrix of four values.
    Dim matrix As IGH_Component = Solve("{54AC80CF-74F3-43f7-834C-0E3FE94632C6}", New GH_Integer(2), New GH_Integer(2), New Object() {New GH_Number(1.0), New GH_Number(2.0), New GH_Number(3.0), New GH_Number(4.0)})
    Dim m As Rhino.Geometry.Matrix = CType(Values(matrix, 0).Single(), Rhino.Geometry.Matrix)
    Assert.Equal(3.0, m(1, 0))
  End Sub

  <Fact>
  Public Sub SetsAndStrings()
    Dim setMap As IGH_Component = Solve("{2CB4BF85-A282-464c-B42C-8E735D2A0A74}", New Object() {Strings("a", "b", "a", "c")})
    Assert.Equal(New Object() {"a", "b", "c"}, Values(setMap, 0).ToArray())
    Assert.Equal(New Object() {"ab"}, Values(Solve("{01CBD6E3-CCBE-4c24-BAEB-46E10553E18B}", New GH_String("a"), New GH_String("b")), 0).ToArray())
    Assert.Equal(New Object() {"x", "y", "z"}, Values(Solve("{04887D01-504C-480e-B2A2-01EA19CC5922}", New GH_String("x,y,z"), New GH_String(",")), 0).ToArray())
    ' String Trim's Start and End left unconnected take their default, True: both ends are trimmed.
    Assert.Equal(New Object() {"x"}, Values(Solve("{E4CB7168-5E32-4c54-B425-5A31C6FD685A}", New GH_String("  x  ")), 0).ToArray())
  End Sub

  <Fact>
  Public Sub MatchIgnoringCaseKeepsTheWordAndDigitClassesOfTheRegEx()
    Dim match As IGH_Component = Solve("{3756C55F-95C3-442c-A027-6B3AB0455A94}", New GH_String("abc1"), Nothing, New GH_String("^\w+\d$"), New GH_Boolean(False))
    Assert.Equal(New Object() {True}, Values(match, 0).ToArray())
  End Sub

  <Fact>
  Public Sub ItemIndexFindsTheItemListItemTookFromTheList()
    ' One list {1,2,3,4} goes to Item Index and to List Item, whose item 2 is the item searched for.
    Dim document As New GH_Document() With {.Enabled = True}
    Dim list As New Parameters.Param_Number()
    list.SetPersistentData(New Object() {1.0, 2.0, 3.0, 4.0})
    Dim at As New Parameters.Param_Integer()
    at.SetPersistentData(New Object() {2})
    Dim pick As IGH_Component = CType(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{285DDD8A-5398-4a3e-B3C2-361025711A51}")), IGH_Component)
    Dim index As IGH_Component = CType(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{A759FD55-E6BE-4673-8365-C28D5B52C6C0}")), IGH_Component)
    For Each obj As IGH_DocumentObject In New IGH_DocumentObject() {list, at, pick, index}
      document.AddObject(obj, False)
    Next
    pick.Params.Input(0).AddSource(list) : pick.Params.Input(1).AddSource(at)
    index.Params.Input(0).AddSource(list) : index.Params.Input(1).AddSource(pick.Params.Output(0))
    document.NewSolution(False)
    Assert.Equal(New Object() {2}, Values(index, 0).ToArray())
    ' An item the list does not hold gives -1.
    Dim missing As IGH_Component = Solve("{A759FD55-E6BE-4673-8365-C28D5B52C6C0}", New Object() {New GH_Number(1.0), New GH_Number(2.0)}, New GH_Number(7.0))
    Assert.Equal(New Object() {-1}, Values(missing, 0).ToArray())
  End Sub

  <Fact>
  Public Sub ObsoleteTruncateSortsTheNumbersBeforeDroppingTheEnds()
    ' Five numbers, t = 0.4: one dropped at each end of the sorted list; the three kept numbers are
    ' the truncated set.
    Dim truncate As IGH_Component = Solve("{A8DE2000-073D-412d-A0B2-3A4894BA71F8}", New Object() {New GH_Number(5.0), New GH_Number(1.0), New GH_Number(4.0), New GH_Number(2.0), New GH_Number(3.0)}, New GH_Number(0.4))
    Assert.Empty(truncate.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    Assert.Equal(New Object() {2.0, 3.0, 4.0}, Values(truncate, 0).ToArray())
  End Sub

  <Fact>
  Public Sub ObsoleteSplitSendsTheWholeListToTheOutputItsFlagNames()
    Dim split As IGH_Component = Solve("{FBCF0D42-C9A5-4ca5-8D5B-567FB54ABC43}", Strings("a", "b", "c"), New GH_Boolean(True))
    Assert.Equal(New Object() {"a", "b", "c"}, Values(split, 1).ToArray())
    Assert.Empty(Values(split, 0))
  End Sub

  <Fact>
  Public Sub TripleMajorityKeepsOnlyValuesOfAtLeastTwoSets()
    ' "b" stands twice in B alone, so it is in one set only; "c" is in B and C, "a" in A and C.
    Dim majority As IGH_Component = Solve("{D4136A7B-7422-4660-9404-640474BD2725}", Strings("a"), Strings("b", "b", "c"), Strings("c", "a"))
    Assert.Equal(New Object() {"c", "a"}, Values(majority, 0).ToArray())
  End Sub

  <Fact>
  Public Sub ListAndTextComponentsReportOutOfRangeInputInsteadOfFailing()
    ' A negative index among several, without Wrap, is a warning rather than a failed insert.
    Dim insert As IGH_Component = Solve("{E2039B07-D3F3-40f8-AF88-D74FED238727}", Strings("a", "b"), Strings("x", "y"), New Object() {New GH_Integer(1), New GH_Integer(-1)}, New GH_Boolean(False))
    Assert.Contains("Negative indices are not allowed", Messages(insert, GH_RuntimeMessageLevel.Warning))
    Assert.Empty(insert.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    ' SubString with a count past the end gives the rest of the text.
    Assert.Equal(New Object() {"ello"}, Values(Solve("{07E0811F-034A-4504-BCA0-2D03B2C46217}", New GH_String("Hello"), New GH_Integer(1), New GH_Integer(10)), 0).ToArray())
    ' Format: a data input with nothing on it keeps its placeholder, so the next value fills {1}.
    Dim format As IGH_Component = Solve("{C8203C3C-6BCD-4f8c-A906-BEFD92EBF0CB}", New GH_String("[{0}|{1}]"), Nothing, New GH_String("b"))
    Assert.Equal(New Object() {"[|b]"}, Values(format, 0).ToArray())
  End Sub

  <Fact>
  Public Sub FindSimilarMemberMeasuresVectorsAgainstTheSet()
    Dim v As Func(Of Double, Double, Double, Object) = Function(x, y, z) New GH_Vector(New Rhino.Geometry.Vector3d(x, y, z))
    Dim similar As IGH_Component = Solve("{B4D4235F-14FF-4d4e-A29A-B358DCD2BAF4}", v(0, 0, 1), New Object() {v(5, 0, 0), v(0, 0, 2)})
    Assert.Equal(New Object() {1}, Values(similar, 1).ToArray())
  End Sub

  <Fact>
  Public Sub SimilarityGivesTheAbsoluteDifference()
    ' 199 and 200 are within 1% of each other, and their difference is 1 whichever comes first.
    Dim similarity As IGH_Component = Solve("{40177D8A-A35C-4622-BCA7-D150031FE427}", New GH_Number(199.0), New GH_Number(200.0))
    Assert.Equal(New Object() {True}, Values(similarity, 0).ToArray())
    Assert.Equal(New Object() {1.0}, Values(similarity, 1).ToArray())
  End Sub

End Class
