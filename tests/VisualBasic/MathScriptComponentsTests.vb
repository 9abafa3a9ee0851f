Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

''' <summary>
''' The script components of parts 011 and 027 (MathComponents.gha): a script component is placed
''' in a document, its inputs wired, its code written in its source editor and confirmed with OK,
''' and the document solved.
''' </summary>
Public Class MathScriptComponentsTests

  ''' <summary>
  ''' Place turns one of these ids into a Guid and asks the component server to emit a new instance.
  ''' A test chooses the C# or the VB script component only by which constant it passes.
  ''' </summary>
  Private Const CSharpScript As String = "{88C3F2B5-27F7-48a2-9528-1397FAD62B93}"
  Private Const VBScript As String = "{FB6ABA99-FEAD-4e42-B5D8-C6DE5FF90EA6}"

  ''' <summary>Places the script component with its inputs x and y wired to these values.</summary>
  Private Shared Function Place(ByVal id As String, ByVal document As GH_Document, ByVal x As IGH_Goo, ByVal y As IGH_Goo) As IGH_Component
    ' TryCast gives Nothing if the emitted object is not an IGH_Component, and the assert then
    ' stops the test before any wiring is tried.
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid(id)), IGH_Component)
    Assert.NotNull(component)
    document.AddObject(component, False)
    Dim inputs As IGH_Goo() = {x, y}
    ' Inputs 0 and 1 receive x and y in that order, so the component must offer at least two
    ' inputs before this loop runs.
    For i As Integer = 0 To 1
      ' Each value gets its own generic param holding it as persistent data, so solving that param
      ' feeds exactly this one item into the wired input.
      Dim source As New Param_GenericObject()
      source.SetPersistentData(New Object() {inputs(i)})
      document.AddObject(source, False)
      component.Params.Input(i).AddSource(source)
    Next
    Return component
  End Function

  ''' <summary>Gives an input the type hint of this name from the hints the component offers.</summary>
  Private Shared Sub Hint(ByVal component As IGH_Component, ByVal input As Integer, ByVal typeName As String)
    Dim param As Param_ScriptVariable = DirectCast(component.Params.Input(input), Param_ScriptVariable)
    ' First throws when no offered hint has exactly this TypeName, so a misspelt or unavailable
    ' hint fails the test here rather than later during solving.
    param.TypeHint = param.Hints.First(Function(h) h.TypeName = typeName)
  End Sub

  ''' <summary>
  ''' Opens the component's source editor (as a double click on it does), writes the code into its
  ''' editable lines and confirms.
  ''' </summary>
  Private Shared Sub EditSource(ByVal component As IGH_Component, ByVal code As String)
    ' The call is late-bound through CObj because DisplaySourceEditor is not a member of
    ' IGH_Component, so it resolves at run time on the concrete script component.
    CObj(component).DisplaySourceEditor()
    ' The editor is found among the open forms by its type name, and Last takes the final matching
    ' entry when more than one editor form is open.
    Dim editor As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.GetType().Name = "ScriptEditor")
    Dim source As QWhale.Editor.SyntaxEdit = DirectCast(editor.Controls.Find("srcScript", True).Single(), QWhale.Editor.SyntaxEdit)
    ' Only the first line that is not read-only is replaced, so the whole code string lands on
    ' that single line even when it holds several statements. First throws if every line is
    ' read-only.
    source.Lines(Enumerable.Range(0, source.Lines.Count).First(Function(i) Not source.LineIsReadonly(i))) = code
    ' The code reaches the component only when OK is pressed, so each test solves the document
    ' after this call for the code to compile and run.
    DirectCast(editor.Controls.Find("btnOK", True).Single(), Button).PerformClick()
  End Sub

  ''' <summary>
  ''' All branches of the output are flattened and each item is unwrapped with ScriptVariable, so
  ''' the asserts compare plain values such as Double and String instead of goo wrappers.
  ''' </summary>
  Private Shared Function Values(ByVal component As IGH_Component, ByVal output As Integer) As List(Of Object)
    Return component.Params.Output(output).VolatileData.AllData(True).Select(Function(g As IGH_Goo) g.ScriptVariable()).ToList()
  End Function

  <Fact>
  Public Sub CSharpScriptCompilesItsCodeAndGivesOutputs()
    Dim document As New GH_Document() With {.Enabled = True}
    ' The point (3,4,0) lies 5 from the origin, and y arrives as the text "2", which the double
    ' hint turns into 2. A is therefore expected to be 5 * 2 = 10.
    Dim script As IGH_Component = Place(CSharpScript, document, New GH_Point(New Rhino.Geometry.Point3d(3, 4, 0)), New GH_String("2"))
    ' The code reads x as the older host's point and y as a number.
    Hint(script, 0, "On3dPoint")
    Hint(script, 1, "double")
    EditSource(script, "A = x.DistanceTo(On3dPoint.Origin) * y; Print(""{0} at {1}"", x, y);")
    document.NewSolution(False)
    Assert.Empty(script.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    ' Output 1 holds A, which is 10.0 by the trace above. Output 0 holds the printed line.
    Assert.Equal(New Object() {10.0}, Values(script, 1).ToArray())
    ' Print writes x as its three comma-separated coordinates and y as 2.
    Assert.Equal(New Object() {"3,4,0 at 2"}, Values(script, 0).ToArray())
  End Sub

  <Fact>
  Public Sub CSharpScriptSavedInADocumentOpensWithItsCodeAndHints()
    Dim document As New GH_Document() With {.Enabled = True}
    ' Unlike the first test, y is already a number here, so the saved data needs no text
    ' conversion when the file is reopened.
    Dim script As IGH_Component = Place(CSharpScript, document, New GH_Point(New Rhino.Geometry.Point3d(3, 4, 0)), New GH_Number(2))
    Hint(script, 0, "On3dPoint")
    Hint(script, 1, "double")
    EditSource(script, "A = x.DistanceTo(On3dPoint.Origin) * y;")
    ' A unique temp name keeps repeated or parallel runs from sharing a file, and the Finally
    ' removes the file whatever the asserts do.
    Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "script_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))
      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      ' The reopened component is looked up by the original InstanceGuid, which the save and open
      ' keep.
      Dim opened As IGH_Component = DirectCast(io.Document.FindObject(script.InstanceGuid, True), IGH_Component)
      Assert.Equal("On3dPoint", DirectCast(opened.Params.Input(0), Param_ScriptVariable).TypeHint.TypeName)
      ' The opened document is enabled before it is solved. The same 10.0 then shows that both the
      ' code and the hints came back from the file.
      io.Document.Enabled = True
      io.Document.NewSolution(False)
      Assert.Equal(New Object() {10.0}, Values(opened, 1).ToArray())
    Finally
      If IO.File.Exists(file) Then IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub AValueItsHintCannotConvertIsAnErrorAndReachesTheScriptEmpty()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim line As New Rhino.Geometry.LineCurve(New Rhino.Geometry.Point3d(0, 0, 0), New Rhino.Geometry.Point3d(3, 4, 0))
    ' The line from (0,0,0) to (3,4,0) is 5 long, while "abc" cannot become a double.
    Dim script As IGH_Component = Place(CSharpScript, document, New GH_Curve(line), New GH_String("abc"))
    Hint(script, 0, "OnCurve")
    Hint(script, 1, "double")
    EditSource(script, "double length = 0; x.GetLength(ref length); A = length + y;")
    document.NewSolution(False)
    ' The conversion error is attached to input 1 itself, with the target type at the end of its
    ' text.
    Assert.Contains(script.Params.Input(1).RuntimeMessages(GH_RuntimeMessageLevel.Error), Function(e) e.StartsWith("Type conversion failed from") AndAlso e.EndsWith("to double"))
    ' A is 5, the length plus y. Since y reaches the script empty, the double hint adds nothing: 5
    ' + 0 = 5.
    Assert.Equal(New Object() {5.0}, Values(script, 1).ToArray())
  End Sub

  <Fact>
  Public Sub CSharpCompileErrorsGoToTheOutStream()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim script As IGH_Component = Place(CSharpScript, document, New GH_Number(1), New GH_Number(2))
    ' Without a hint x is an object, which cannot be multiplied.
    EditSource(script, "A = x * y;")
    document.NewSolution(False)
    Dim errors As String() = script.RuntimeMessages(GH_RuntimeMessageLevel.Error).ToArray()
    Assert.NotEmpty(errors)
    ' Every compile message has the form "Error: <text> (line N)".
    Assert.All(errors, Sub(e) Assert.Matches("^Error: .* \(line \d+\)$", e))
    ' Output 0 repeats exactly the same error texts in the same order.
    Assert.Equal(errors, Values(script, 0).Cast(Of String)().ToArray())
    ' A failed compile produces no value on A.
    Assert.Empty(Values(script, 1))
  End Sub

  <Fact>
  Public Sub CSharpRuntimeExceptionIsAnError()
    Dim document As New GH_Document() With {.Enabled = True}
    ' Because y is 0 and both hints are int, x / y is integer division, which throws at run time
    ' instead of giving infinity as a double would.
    Dim script As IGH_Component = Place(CSharpScript, document, New GH_Number(1), New GH_Number(0))
    Hint(script, 0, "int")
    Hint(script, 1, "int")
    EditSource(script, "A = x / y;")
    document.NewSolution(False)
    Assert.Contains(script.RuntimeMessages(GH_RuntimeMessageLevel.Error), Function(e) e.StartsWith("Attempted to divide by zero"))
    ' The out stream holds a single entry starting with a lowercase "error:", unlike the compile
    ' case, which gives one entry per message.
    Assert.StartsWith("error: Attempted to divide by zero", CStr(Values(script, 0).Single()))
  End Sub

  <Fact>
  Public Sub VBScriptOfASavedDocumentOpenedInTheEditorCompilesAndReportsItsSyntaxErrors()
    Dim document As New GH_Document() With {.Enabled = True}
    ' The expected product after reopening is 6 * 7 = 42.
    Dim script As IGH_Component = Place(VBScript, document, New GH_Number(6), New GH_Number(7))
    EditSource(script, "A = x * y")
    Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "vbscript_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))
      ' The opened component is read from the editor's canvas document, so the editor is brought
      ' up before the open command runs.
      GrasshopperEditorMenuTests.Editor()
      ' The file is opened through a typed command line, and RunLine must report True for the open
      ' to count.
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Open " & file))
      Dim opened As IGH_Component = DirectCast(GrasshopperEditorMenuTests.Canvas.Document.FindObject(script.InstanceGuid, True), IGH_Component)
      Assert.Empty(opened.RuntimeMessages(GH_RuntimeMessageLevel.Error))
      Assert.Equal(New Object() {42.0}, Values(opened, 1).ToArray())
      ' A line that does not parse is reported on the component with the compiler's message.
      EditSource(opened, "A = x *")
      ' The component's own document is solved, because the edited component lives in the canvas
      ' document and not in the one saved above.
      opened.OnPingDocument().NewSolution(False)
      Assert.Contains(opened.RuntimeMessages(GH_RuntimeMessageLevel.Error), Function(e) e.StartsWith("Error: Expression expected."))
      ' A line that does not parse leaves A without values.
      Assert.Empty(Values(opened, 1))
    Finally
      IO.File.Delete(file)
    End Try
  End Sub
End Class
