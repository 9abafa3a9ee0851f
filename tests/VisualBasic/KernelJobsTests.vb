Imports System.Drawing
Imports System.IO
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' The kernel jobs of part 005 as the program joins them: objects made by the component server,
''' wired in a document and solved; the .gha libraries the server finds; the data-tree tools of
''' Kernel/Components; the special objects; expressions, undo and redo, .ghx files.
''' </summary>
Public Class KernelJobsTests

  ' The component server loads its libraries once per process.
  Private Shared ReadOnly s_server As GH_ComponentServer = Grasshopper.Instances.ComponentServer

  ''' <summary>An object of type T made by the component server from its proxy and added to the document.</summary>
  Private Shared Function Place(Of T As IGH_DocumentObject)(ByVal document As GH_Document) As T
    ' Single throws unless exactly one registered proxy makes type T, so Place only works for
    ' types the server registers once, and the object is built the way the server builds it.
    Dim proxy As IGH_ObjectProxy = s_server.ObjectProxies.Single(Function(p) p.Type Is GetType(T))
    Dim obj As T = DirectCast(proxy.CreateInstance(), T)
    document.AddObject(obj, False)
    Return obj
  End Function

  ''' <summary>A generic param holding a tree written as "0;0=a,b|0;1=c" (numbers become numbers).</summary>
  Private Shared Function Tree(ByVal document As GH_Document, ByVal spec As String) As Param_GenericObject
    ' The spec is split on "|" into branches and each branch on "=" into a path and an item list.
    ' For example "0;0=1,null,2" gives branch {0;0} holding 1, a null and 2.
    Dim param As New Param_GenericObject()
    For Each part As String In spec.Split("|"c)
      Dim halves As String() = part.Split("="c)
      Dim path As New GH_Path()
      ' The path text has its indices separated by ";" and gets braces added so FromString can
      ' read it, so "0;1" is read as {0;1}.
      path.FromString("{" & halves(0) & "}")
      ' The branch is created before any item is added, so a spec like "0;1=" still yields an
      ' empty branch {0;1} rather than no branch at all.
      param.PersistentData.EnsurePath(path)
      If halves(1).Length = 0 Then Continue For
      For Each item As String In halves(1).Split(","c)
        Dim number As Double
        ' The word null stores a real null entry. A number written with invariant culture becomes
        ' a GH_Number, and anything else, such as "true", "#FF0000" or "{0;*}", stays text for the
        ' receiving input to convert.
        If item = "null" Then
          param.PersistentData.Append(Nothing, path)
        ElseIf Double.TryParse(item, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
          param.PersistentData.Append(New GH_Number(number), path)
        Else
          param.PersistentData.Append(New GH_String(item), path)
        End If
      Next
    Next
    document.AddObject(param, False)
    Return param
  End Function

  ''' <summary>A tree written back in the form Tree reads, e.g. "0;0=1,2|0;1=3".</summary>
  Private Shared Function Spec(ByVal tree As IGH_Structure) As String
    ' Spec walks the tree's paths in order and is the inverse of Tree. A null entry is written as
    ' null, an empty branch as "path=", and a tree with no paths gives the empty string.
    Dim parts As New List(Of String)
    For i As Integer = 0 To tree.PathCount - 1
      Dim items As New List(Of String)
      For Each goo As IGH_Goo In tree.Branch(i)
        items.Add(If(goo Is Nothing, "null", goo.ToString()))
      Next
      ' Format joins the path's indices with ";" and no braces, so {0;2} is written as "0;2",
      ' matching the form Tree reads.
      parts.Add(tree.Paths(i).Format("{0}", ";") & "=" & String.Join(",", items))
    Next
    Return String.Join("|", parts)
  End Function

  ''' <summary>
  ''' Existing sources are removed first, so calling Wire on an input that is already wired replaces
  ''' the wire instead of adding a second one. The second half of the tree-tools test depends on
  ''' this.
  ''' </summary>
  Private Shared Sub Wire(ByVal target As IGH_Param, ByVal source As IGH_Param)
    target.RemoveAllSources()
    target.AddSource(source)
  End Sub

  ''' <summary>
  ''' Every active object is expired before the solve, so each one recomputes whatever the earlier
  ''' changes did or did not expire on their own.
  ''' </summary>
  Private Shared Sub Resolve(ByVal document As GH_Document)
    For Each obj As IGH_ActiveObject In document.ActiveObjects()
      obj.ExpireSolution(False)
    Next
    document.NewSolution(False)
  End Sub

  <Fact>
  Public Sub ComponentServerLoadsTheGhaLibrariesBesideTheKernel()
    ' The folder of the assembly that defines GH_Document is the kernel's folder, which the math
    ' library is expected to share.
    Dim kernelFolder As String = Path.GetDirectoryName(GetType(GH_Document).Assembly.Location)
    ' Single fails if the library is missing or was loaded twice under that file name.
    Dim math As GH_AssemblyInfo = s_server.Libraries.Single(Function(l) Path.GetFileName(l.Location) = "MathComponents.gha")
    Assert.Equal(kernelFolder, Path.GetDirectoryName(math.Location))

    ' Every object of the library is registered, made from its own assembly.
    Dim proxies As List(Of IGH_ObjectProxy) = s_server.FindObjects(math.Id)
    ' FindObjects returns the proxies registered under the library's id. The list must not be
    ' empty so that the loop and the emit below have something to check.
    Assert.NotEmpty(proxies)
    For Each proxy As IGH_ObjectProxy In proxies
      Assert.Equal(math.Location, proxy.Location)
      Assert.Same(math.Assembly, proxy.Type.Assembly)
    Next
    ' Emitting by the first proxy's guid has to create an instance of exactly that proxy's type,
    ' and the server has to map the instance back to the same library object.
    Dim emitted As IGH_DocumentObject = s_server.EmitObject(proxies(0).Guid)
    Assert.Same(proxies(0).Type, emitted.GetType())
    Assert.Same(math, s_server.FindAssemblyByObject(emitted))

    ' The kernel's own objects are registered beside them.
    Assert.Contains(s_server.ObjectProxies, Function(p) p.Type Is GetType(GH_GraftTreeComponent))
    Assert.Contains(s_server.ObjectProxies, Function(p) p.Type Is GetType(GH_NumberSlider))
  End Sub

  <Fact>
  Public Sub TreeToolsReshapeTreesInASolvedDocument()
    ' The document is enabled so that NewSolution actually computes its objects.
    Dim document As New GH_Document() With {.Enabled = True}
    ' The source has four branches: {0;0} holds 1, a null and 2; {0;1} is empty; {0;2} holds four
    ' numbers; and {1;0} holds a single number. Each tool below shows how it treats nulls, empty
    ' branches or path depth.
    Dim source As Param_GenericObject = Tree(document, "0;0=1,null,2|0;1=|0;2=3,4,5,6|1;0=7")

    Dim clean As GH_CleanTreeComponent = Place(Of GH_CleanTreeComponent)(document)
    ' Only input 3 of the clean component is wired here. Input 2 (remove empty branches) is wired
    ' later, in the second part of the test.
    Wire(clean.Params.Input(3), source)
    Dim prune As GH_PruneTreeComponent = Place(Of GH_PruneTreeComponent)(document)
    Wire(prune.Params.Input(0), source)
    Dim minimum As Param_GenericObject = Tree(document, "0=2")
    ' With a minimum of 2, prune keeps {0;0} with three entries (the null counts) and {0;2} with
    ' four, and drops the empty {0;1} and the one-item {1;0}.
    Wire(prune.Params.Input(1), minimum)
    Dim trim As GH_TrimTreeComponent = Place(Of GH_TrimTreeComponent)(document)
    Wire(trim.Params.Input(0), source)
    Dim shift As GH_ShiftDataPathComponent = Place(Of GH_ShiftDataPathComponent)(document)
    Wire(shift.Params.Input(0), source)
    Dim flip As GH_FlipDataMatrixComponent = Place(Of GH_FlipDataMatrixComponent)(document)
    ' The matrix has two rows of unequal length, {0;0}=a,b and {0;1}=c,d,e. Flip, explode,
    ' unflatten and match all read it.
    Dim matrix As Param_GenericObject = Tree(document, "0;0=a,b|0;1=c,d,e")
    Wire(flip.Params.Input(0), matrix)
    Dim explode As GH_ExplodeTreeComponent = Place(Of GH_ExplodeTreeComponent)(document)
    Wire(explode.Params.Input(0), matrix)
    Dim unflatten As GH_UnflattenTreeComponent = Place(Of GH_UnflattenTreeComponent)(document)
    ' Unflatten pours the five flat items into the matrix's layout, two then three, giving 1,2 and
    ' 3,4,5.
    Dim flat As Param_GenericObject = Tree(document, "0=1,2,3,4,5")
    Wire(unflatten.Params.Input(0), flat)
    Wire(unflatten.Params.Input(1), matrix)
    Dim match As GH_MatchTreeComponent = Place(Of GH_MatchTreeComponent)(document)
    ' Match puts the pair's items onto the matrix's paths branch by branch: {5} goes to {0;0} and
    ' {6} goes to {0;1}, while the items themselves stay x,y and z.
    Dim pair As Param_GenericObject = Tree(document, "5=x,y|6=z")
    Wire(match.Params.Input(0), pair)
    Wire(match.Params.Input(1), matrix)

    ' One solve computes every tool, because all of them were placed and wired before it.
    document.NewSolution(False)

    ' Nulls go; the empty branch stays unless asked.
    Assert.Equal("0;0=1,2|0;1=|0;2=3,4,5,6|1;0=7", Spec(clean.Params.Output(0).VolatileData))
    ' Branches under two items go.
    Assert.Equal("0;0=1,null,2|0;2=3,4,5,6", Spec(prune.Params.Output(0).VolatileData))
    ' The outermost level merges: {0;*} into {0}.
    Assert.Equal("0=1,null,2,3,4,5,6|1=7", Spec(trim.Params.Output(0).VolatileData))
    ' The default offset -1 drops the last index, merging like trim.
    Assert.Equal("0=1,null,2,3,4,5,6|1=7", Spec(shift.Params.Output(0).VolatileData))
    ' Rows become columns; the short column is padded.
    Assert.Equal("0;0=a,c|0;1=b,d|0;2=null,e", Spec(flip.Params.Output(0).VolatileData))
    ' One output per branch.
    Assert.Equal("0;0=a,b", Spec(explode.Params.Output(0).VolatileData))
    ' Each branch of the matrix gets its own output, in branch order.
    Assert.Equal("0;1=c,d,e", Spec(explode.Params.Output(1).VolatileData))
    ' The guide's layout, the flat tree's items.
    Assert.Equal("0;0=1,2|0;1=3,4,5", Spec(unflatten.Params.Output(0).VolatileData))
    ' Only the paths change here: the items come from the pair, and the layout comes from the
    ' matrix's two branches.
    Assert.Equal("0;0=x,y|0;1=z", Spec(match.Params.Output(0).VolatileData))

    ' The rules they rest on: empty branches removed on request, a depth below zero, a path
    ' shifted away, paths of different lengths, too many items, unequal branch counts.
    Dim removeEmpty As Param_GenericObject = Tree(document, "0=true")
    ' The flag arrives as the text "true", because Tree only makes numbers. The output below shows
    ' the clean component reads it as true and drops the empty branch.
    Wire(clean.Params.Input(2), removeEmpty)
    Dim depth As Param_GenericObject = Tree(document, "0=-1")
    ' Any depth below zero is rejected with the error asserted below.
    Wire(trim.Params.Input(1), depth)
    Dim offset As Param_GenericObject = Tree(document, "0=-2")
    ' An offset of -2 removes both indices of the two-level paths, leaving no path, so the output
    ' is empty and an error is raised.
    Wire(shift.Params.Input(1), offset)
    ' Flip now gets the four-branch source, whose paths {0;0} and {1;0} differ at the first index
    ' while {0;0} and {0;1} differ at the second, so no single locus varies.
    Wire(flip.Params.Input(0), source)
    ' A sixth item is added against the guide's five slots (two plus three).
    flat.PersistentData.Append(New GH_Number(6), New GH_Path(0))
    ' Match now gets the source's four paths against the pair's two.
    Wire(match.Params.Input(1), source)
    ' The rewiring and the data change each expire only part of the graph, so Resolve recomputes
    ' everything.
    Resolve(document)
    Assert.Equal("0;0=1,2|0;2=3,4,5,6|1;0=7", Spec(clean.Params.Output(0).VolatileData))
    Assert.Contains("Depth has to be a positive integer", KernelTests.Messages(trim, GH_RuntimeMessageLevel.Error))
    ' The empty Spec means the shift output holds no paths at all, not one empty branch.
    Assert.Equal("", Spec(shift.Params.Output(0).VolatileData))
    Assert.Contains("Path {0:0} was shifted out of existence", KernelTests.Messages(shift, GH_RuntimeMessageLevel.Error))
    Assert.Contains("All paths may only differ at a single locus", KernelTests.Messages(flip, GH_RuntimeMessageLevel.Error))
    Assert.Contains("Flattened tree has more items than guide tree.", KernelTests.Messages(unflatten, GH_RuntimeMessageLevel.Error))
    Assert.Contains("Input trees must have equal number of paths", KernelTests.Messages(match, GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub PathToolsCompareSplitReplaceAndExtractPaths()
    ' Only the component server's objects and explicit params are used here, so the expected
    ' results follow from the three paths and single masks below.
    Dim document As New GH_Document() With {.Enabled = True}
    ' Branches {0;0}, {0;1} and {1;0} serve split, replace and extract. The three path items below
    ' are the same three paths for compare.
    Dim source As Param_GenericObject = Tree(document, "0;0=a,b|0;1=c|1;0=d")
    Dim paths As New Param_StructurePath()
    For Each text As String In New String() {"{0;0}", "{0;1}", "{1;0}"}
      Dim p As New GH_Path()
      p.FromString(text)
      paths.PersistentData.Append(New GH_StructurePath(p))
    Next
    document.AddObject(paths, False)

    ' Item access: three paths against one mask, the mask repeated (longest list).
    Dim compare As GH_PathCompareComponent = Place(Of GH_PathCompareComponent)(document)
    Wire(compare.Params.Input(0), paths)
    ' The mask is stored as text. Against {0;0}, {0;1} and {1;0} it matches the first two only,
    ' which gives the True,True,False asserted below.
    Dim mask As Param_GenericObject = Tree(document, "0={0;*}")
    Wire(compare.Params.Input(1), mask)
    Dim split As GH_TreeSplitComponent = Place(Of GH_TreeSplitComponent)(document)
    Wire(split.Params.Input(0), source)
    ' Split sends the branches whose paths match the mask to output 0 and the rest to output 1.
    Wire(split.Params.Input(1), mask)
    Dim replace As GH_ReplacePathComponent = Place(Of GH_ReplacePathComponent)(document)
    Wire(replace.Params.Input(0), source)
    Dim search As Param_GenericObject = Tree(document, "0={1;0}")
    Wire(replace.Params.Input(1), search)
    Dim replacement As Param_GenericObject = Tree(document, "0={7}")
    ' Every branch path equal to {1;0} becomes {7}, so d moves to branch {7} while the other
    ' branches keep their paths.
    Wire(replace.Params.Input(2), replacement)
    ' With three branches in the source, this component has fewer outputs than paths and warns.
    ' Its first output's single item reads as "{0:0}".
    Dim extract As GH_ExampleComponent_VarOutput = Place(Of GH_ExampleComponent_VarOutput)(document)
    Wire(extract.Params.Input(0), source)

    ' All four components compute in one solve.
    document.NewSolution(False)

    Assert.Equal("0=True,True,False", Spec(compare.Params.Output(0).VolatileData))
    Assert.Equal("0;0=a,b|0;1=c", Spec(split.Params.Output(0).VolatileData))
    Assert.Equal("1;0=d", Spec(split.Params.Output(1).VolatileData))
    Assert.Equal("0;0=a,b|0;1=c|7=d", Spec(replace.Params.Output(0).VolatileData))
    Assert.Equal("{0:0}", extract.Params.Output(0).VolatileData.AllData(True).Single().ToString())
    Assert.Contains("There are fewer outputs than paths in the tree.", KernelTests.Messages(extract, GH_RuntimeMessageLevel.Warning))

    ' A mask that does not parse is an error and gives no comparison.
    mask.PersistentData.Clear()
    ' An unclosed brace makes the mask text unreadable as a path.
    mask.PersistentData.Append(New GH_String("{0;"))
    Resolve(document)
    Assert.NotEmpty(KernelTests.Messages(compare, GH_RuntimeMessageLevel.Error))
    ' The failed mask leaves the compare output with no items at all, not false values.
    Assert.True(compare.Params.Output(0).VolatileData.AllData(True).Count() = 0)

    ' Two masks and one replacement path: that error alone, the solve stops there.
    search.PersistentData.Append(New GH_String("{0;0}"), New GH_Path(0))
    ' The search input's data changed, so everything is expired and solved again.
    Resolve(document)
    Assert.Equal("Path search/replace requires equal numbers of search masks and paths.", KernelTests.Messages(replace, GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub GroupToolsGroupNameMergeSplitAndUngroupGeometry()
    ' Four points at x = 0, 1, 2, 3 feed the whole chain of group tools.
    Dim document As New GH_Document() With {.Enabled = True}
    Dim points As New Param_Point()
    For i As Integer = 0 To 3
      points.PersistentData.Append(New GH_Point(New Point3d(i, 0, 0)))
    Next
    document.AddObject(points, False)

    ' The group component wraps all four points into one group.
    Dim group As GH_GroupGeometryComponent = Place(Of GH_GroupGeometryComponent)(document)
    Wire(group.Params.Input(0), points)
    Dim named As GH_NamedGroupComponent = Place(Of GH_NamedGroupComponent)(document)
    Wire(named.Params.Input(0), group.Params.Output(0))
    Dim name As Param_GenericObject = Tree(document, "0=walls")
    ' The name is given on input 2 of the named-group component. The name can later be read from
    ' its output 2.
    Wire(named.Params.Input(2), name)
    Dim merge As GH_MergeGroupComponent = Place(Of GH_MergeGroupComponent)(document)
    Wire(merge.Params.Input(0), named.Params.Output(0))
    ' Merging the named group with the plain group gives 8 objects, the four points twice. The
    ' merged group carries the name walls from its first input.
    Wire(merge.Params.Input(1), group.Params.Output(0))
    Dim split As GH_SplitGroupComponent = Place(Of GH_SplitGroupComponent)(document)
    Wire(split.Params.Input(0), merge.Params.Output(0))
    Dim indices As Param_GenericObject = Tree(document, "0=1,-1")
    ' The indices are 1 and -1. With wrap on, -1 wraps to 7, the last of the eight objects. Index
    ' 1 is the point at x=1 and index 7 is the second copy of the point at x=3.
    Wire(split.Params.Input(1), indices)
    Dim wrap As Param_GenericObject = Tree(document, "0=true")
    ' Wrap arrives as text, like the other flags made by Tree.
    Wire(split.Params.Input(2), wrap)
    Dim ungroup As GH_UngroupGeometryComponent = Place(Of GH_UngroupGeometryComponent)(document)
    ' Ungroup takes output 0, the two picked objects, and gives their points back. Output 1 keeps
    ' the six that were not picked.
    Wire(ungroup.Params.Input(0), split.Params.Output(0))

    ' The chain runs from group to named, merge, split and ungroup, all solved at once.
    document.NewSolution(False)

    Assert.Equal(4, DirectCast(group.Params.Output(0).VolatileData.AllData(True).Single(), GH_GeometryGroup).Objects.Count)
    Assert.Equal("walls", named.Params.Output(2).VolatileData.AllData(True).Single().ToString())
    Dim merged = DirectCast(merge.Params.Output(0).VolatileData.AllData(True).Single(), GH_GeometryGroup)
    Assert.Equal(8, merged.Objects.Count)
    Assert.Equal("walls", merged.Name)
    ' Index -1 wraps to the last of the eight objects.
    Dim xs As String = String.Join(",", ungroup.Params.Output(0).VolatileData.AllData(True).Select(Function(g) DirectCast(g, GH_Point).Value.X.ToString()))
    Assert.Equal("1,3", xs)
    Assert.Equal(6, DirectCast(split.Params.Output(1).VolatileData.AllData(True).Single(), GH_GeometryGroup).Objects.Count)
  End Sub

  <Fact>
  Public Sub ItemAccessMatchesTheLongestListBranchByBranch()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim paths As New Param_StructurePath()
    ' Three paths go into branch {0} and one into branch {1}. The data branch each path item sits
    ' in matters, not the path it holds.
    For Each item As String() In New String()() {New String() {"0", "{0;1}"}, New String() {"0", "{1;1}"}, New String() {"0", "{0;2}"}, New String() {"1", "{0;5}"}}
      Dim p As New GH_Path()
      p.FromString(item(1))
      paths.PersistentData.Append(New GH_StructurePath(p), New GH_Path(Integer.Parse(item(0))))
    Next
    document.AddObject(paths, False)
    ' Branch {0} holds the masks {0;*} and {*;1}, and branch {1} holds {1;*}. The masks are
    ' matched branch by branch against the paths.
    Dim masks As Param_GenericObject = Tree(document, "0={0;*},{*;1}|1={1;*}")
    Dim compare As GH_PathCompareComponent = Place(Of GH_PathCompareComponent)(document)
    Wire(compare.Params.Input(0), paths)
    Wire(compare.Params.Input(1), masks)

    ' Trace: {0;1} with {0;*} is True, {1;1} with {*;1} is True, {0;2} with the repeated {*;1} is
    ' False, and {0;5} with {1;*} is False.
    document.NewSolution(False)
    ' Branch {0}: three paths against two masks, the last mask repeated for the third path.
    ' Branch {1}: one path against its own branch's mask.
    Assert.Equal("0=True,True,False|1=False", Spec(compare.Params.Output(0).VolatileData))

    ' Grafting an input gives every item a branch of its own; flattening puts them in one.
    compare.Params.Input(0).DataMapping = GH_DataMapping.Graft
    ' A change of data mapping does not recompute by itself, so Resolve expires and solves again.
    Resolve(document)
    ' Grafting the paths input puts each of the four path items in its own branch, so the output
    ' has four branches.
    Assert.Equal(4, compare.Params.Output(0).VolatileData.PathCount)
    compare.Params.Input(0).DataMapping = GH_DataMapping.Flatten
    ' Flattening both inputs pairs the lists as one: {0;1}/{0;*} True, {1;1}/{*;1} True,
    ' {0;2}/{1;*} False, and {0;5} with the repeated {1;*} False.
    compare.Params.Input(1).DataMapping = GH_DataMapping.Flatten
    Resolve(document)
    Assert.Equal("0=True,True,False,False", Spec(compare.Params.Output(0).VolatileData))
  End Sub

  <Fact>
  Public Sub BuiltInParamsConvertWhatTheyAreGiven()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim panel As GH_Panel = Place(Of GH_Panel)(document)
    ' The panel's three lines are "3", the point text "{1,2,3}" and "abc".
    panel.UserText = "3" & vbLf & "{1,2,3}" & vbLf & "abc"
    ' With Multiline off, the panel gives each line as its own item, so each param receives three
    ' texts and converts what it can.
    panel.Properties.Multiline = False
    Dim integers As Param_Integer = Place(Of Param_Integer)(document)
    Dim points As Param_Point = Place(Of Param_Point)(document)
    Dim booleans As Param_Boolean = Place(Of Param_Boolean)(document)
    For Each param As IGH_Param In New IGH_Param() {integers, points, booleans}
      ' The integer, point and boolean params share the one panel as their source.
      param.AddSource(panel)
    Next
    ' The colour arrives as hex text, which the colour param turns into opaque red.
    Dim colourText As Param_GenericObject = Tree(document, "0=#FF0000")
    Dim colours As Param_Colour = Place(Of Param_Colour)(document)
    colours.AddSource(colourText)
    document.NewSolution(False)

    ' First is used because more than one of the three lines may convert for integers and
    ' booleans. For points only "{1,2,3}" converts, so Single holds.
    Assert.Equal("3", integers.VolatileData.AllData(True).First().ToString())
    Assert.Equal(New Point3d(1, 2, 3), DirectCast(points.VolatileData.AllData(True).Single(), GH_Point).Value)
    Assert.Equal("True", booleans.VolatileData.AllData(True).First().ToString())
    Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), DirectCast(colours.VolatileData.AllData(True).Single(), GH_Colour).Value.ToArgb())
    ' Each param reports the items it could not read.
    For Each param As IGH_Param In New IGH_Param() {integers, points, booleans}
      ' Lines a param cannot read still give the conversion error, even though other lines
      ' succeeded.
      Assert.Contains("Data conversion failed from Text to", KernelTests.Messages(param, GH_RuntimeMessageLevel.Error))
    Next

    ' Params convert what other params give them.
    Dim numbers As Param_Number = Place(Of Param_Number)(document)
    ' Integers give numbers and points give vectors, so the integer 3 arrives as 3 and (1,2,3)
    ' arrives as the vector (1,2,3).
    numbers.AddSource(integers)
    Dim vectors As Param_Vector = Place(Of Param_Vector)(document)
    vectors.AddSource(points)
    ' Only the new params needed computing. The earlier ones keep their solved data from the
    ' previous solve.
    document.NewSolution(False)
    Assert.Equal("3", numbers.VolatileData.AllData(True).First().ToString())
    Assert.Equal(New Vector3d(1, 2, 3), DirectCast(vectors.VolatileData.AllData(True).Single(), GH_Vector).Value)
  End Sub

  <Fact>
  Public Sub AnnotationParamMenusOfferNoCollectionManager()
    ' No solve is needed because only menus are built, so the document stays disabled.
    Dim document As New GH_Document()
    Dim params As IGH_Param() = {Place(Of Param_TextDot)(document), Place(Of Param_TextEntity)(document), Place(Of Param_OrdinateDimension)(document), Place(Of Param_RadialDimension)(document)}
    For Each param As IGH_Param In params
      Using menu As New System.Windows.Forms.ContextMenuStrip()
        ' AppendMenuItems builds the full object menu, and its top-level item texts are compared
        ' below.
        param.AppendMenuItems(menu)
        Dim texts As String() = menu.Items.Cast(Of System.Windows.Forms.ToolStripItem)().Select(Function(i) i.Text).ToArray()
        Assert.Contains("Extract parameter", texts)
        ' No top-level item may begin with "Manage".
        Assert.DoesNotContain(texts, Function(t) t.StartsWith("Manage"))
      End Using
    Next
  End Sub

  <Fact>
  Public Sub SpecialObjectsGiveTheirValues()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim slider As GH_NumberSlider = Place(Of GH_NumberSlider)(document)
    ' Decimal places are set to one before the init code gives the value, and the solved value
    ' reads 3.1 rather than 3.14.
    slider.Slider.DecimalPlaces = 1
    ' The init code is written as min<value<max, here 0 < 3.14 < 10.
    slider.SetInitCode("0<3.14<10")
    Dim toggle As GH_BooleanToggle = Place(Of GH_BooleanToggle)(document)
    Dim button As GH_ButtonObject = Place(Of GH_ButtonObject)(document)
    ' A new value list gives "1" by default, as asserted after the first solve.
    Dim list As GH_ValueList = Place(Of GH_ValueList)(document)
    Dim swatch As GH_ColourSwatch = Place(Of GH_ColourSwatch)(document)
    swatch.SwatchColour = Color.FromArgb(255, 10, 20, 30)
    Dim panel As GH_Panel = Place(Of GH_Panel)(document)
    ' The panel is wired to the slider, so it shows the slider's value instead of its own text.
    panel.AddSource(slider)

    document.NewSolution(False)
    Assert.Equal("3.1", slider.VolatileData.AllData(True).Single().ToString())
    Assert.Equal("False", toggle.VolatileData.AllData(True).Single().ToString())
    Assert.Equal("False", button.VolatileData.AllData(True).Single().ToString())
    Assert.Equal("1", list.VolatileData.AllData(True).Single().ToString())
    Assert.Equal(Color.FromArgb(255, 10, 20, 30).ToArgb(), DirectCast(swatch.VolatileData.AllData(True).Single(), GH_Colour).Value.ToArgb())
    ' A panel with a source shows the source's data.
    Assert.Equal("3.1", panel.VolatileData.AllData(True).Single().ToString())

    ' New values: the slider through an expression, the toggle on, the button pressed, two
    ' items of a check list, the panel's own text once its source is gone.
    slider.Expression = "x*2"
    toggle.Value = True
    button.ButtonDown = True
    list.ListMode = GH_ValueListMode.CheckList
    ' In check-list mode, selecting index 2 adds the third item to the first, which stays
    ' selected, giving the values 1 and 3.
    list.SelectItem(2)
    panel.RemoveAllSources()
    ' In Visual Basic, "\n" is a backslash and an n, not a line break. SpecialCodes makes the
    ' panel read it as one.
    panel.UserText = "a\nb"
    panel.Properties.SpecialCodes = True
    ' With Multiline off, the break splits the text into the two items a and b.
    panel.Properties.Multiline = False
    Resolve(document)
    Assert.Equal("6.2", slider.VolatileData.AllData(True).Single().ToString())
    Assert.Equal("True", toggle.VolatileData.AllData(True).Single().ToString())
    Assert.Equal("True", button.VolatileData.AllData(True).Single().ToString())
    Assert.Equal("1,3", String.Join(",", list.VolatileData.AllData(True).Select(Function(g) g.ToString())))
    Assert.Equal("a,b", String.Join(",", panel.VolatileData.AllData(True).Select(Function(g) g.ToString())))
    ' With Multiline on, the panel keeps one item whose text holds the line break.
    panel.Properties.Multiline = True
    Resolve(document)
    Assert.Equal("a" & vbLf & "b", panel.VolatileData.AllData(True).Single().ToString())

    ' Bad expressions are errors on the object that holds them.
    slider.Expression = "x*"
    button.ExpressionPressed = "1+"
    ' The button's expressions are evaluated here explicitly, before the solve.
    button.EvaluateExpressions()
    list.ListItems.Add(New GH_ValueListItem("Bad", "2*"))
    ' The new item is the fifth, at index 4. Selecting it in check-list mode makes its expression
    ' part of the solve.
    list.SelectItem(4)
    Resolve(document)
    Assert.NotEmpty(KernelTests.Messages(slider, GH_RuntimeMessageLevel.Error))
    Assert.Contains("could not be evaluated", KernelTests.Messages(button, GH_RuntimeMessageLevel.Error))
    Assert.Contains("The expression of item 'Bad' could not be evaluated", KernelTests.Messages(list, GH_RuntimeMessageLevel.Error))

    ' A pressed value typed into the button's menu is taken by the next solution.
    TypeExpression(button, "7", "Pressed state")
    document.NewSolution(False)
    Assert.Equal("7", String.Join(",", button.VolatileData.AllData(True).Select(Function(g) g.ToString())))
  End Sub

  <Fact>
  Public Sub DocumentSavedAsGhxKeepsItsSpecialObjectsAndTheirValues()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim slider As GH_NumberSlider = Place(Of GH_NumberSlider)(document)
    ' Slider range -5 to 5 with value 2. The saved expression x+1 makes the reopened slider give
    ' 3.
    slider.SetInitCode("-5<2<5")
    slider.Expression = "x+1"
    Dim toggle As GH_BooleanToggle = Place(Of GH_BooleanToggle)(document)
    toggle.Value = True
    Dim list As GH_ValueList = Place(Of GH_ValueList)(document)
    ' Index 3 is the fourth item, which gives "4" after the file is reopened.
    list.SelectItem(3)
    Dim swatch As GH_ColourSwatch = Place(Of GH_ColourSwatch)(document)
    ' The alpha of 200 must survive the file, not only the RGB values.
    swatch.SwatchColour = Color.FromArgb(200, 1, 2, 3)
    Dim panel As GH_Panel = Place(Of GH_Panel)(document)
    panel.UserText = "note"
    Dim scribble As GH_Scribble = Place(Of GH_Scribble)(document)
    scribble.Text = "Title"
    Dim group As GH_Group = Place(Of GH_Group)(document)
    group.Colour = Color.FromArgb(120, 0, 200, 0)
    ' Membership is kept as instance guids. After reopening, the group must list the reopened
    ' slider and toggle, in the order they were added.
    group.AddObject(slider.InstanceGuid)
    group.AddObject(toggle.InstanceGuid)
    Dim timer As GH_Timer = Place(Of GH_Timer)(document)
    timer.Interval = 250
    ' The timer targets the slider. The reopened timer must point at the reopened slider, not at a
    ' stale object.
    timer.AddTarget(slider)

    ' A guid in the name keeps each run's temp file unique, and the Finally block deletes it.
    Dim file As String = Path.Combine(Path.GetTempPath(), "kernel_" & Guid.NewGuid().ToString("N") & ".ghx")
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))
      ' The .ghx form is XML text, so the file starts with an XML declaration.
      Assert.StartsWith("<?xml", IO.File.ReadAllText(file))
      Dim reader As New GH_DocumentIO()
      Assert.True(reader.Open(file))
      Dim opened As GH_Document = reader.Document
      Assert.Equal(document.ObjectCount, opened.ObjectCount)
      ' The reopened document is enabled before solving, so that the objects compute at all.
      opened.Enabled = True
      opened.NewSolution(False)

      ' Instance guids are kept through the file, so each original object finds its reopened
      ' counterpart.
      Dim find = Function(obj As IGH_DocumentObject) opened.FindObject(obj.InstanceGuid, True)
      Assert.Equal("3", DirectCast(find(slider), GH_NumberSlider).VolatileData.AllData(True).Single().ToString())
      Assert.Equal("True", DirectCast(find(toggle), GH_BooleanToggle).VolatileData.AllData(True).Single().ToString())
      Assert.Equal("4", DirectCast(find(list), GH_ValueList).VolatileData.AllData(True).Single().ToString())
      Assert.Equal(Color.FromArgb(200, 1, 2, 3).ToArgb(), DirectCast(find(swatch), GH_ColourSwatch).SwatchColour.ToArgb())
      Assert.Equal("note", DirectCast(find(panel), GH_Panel).VolatileData.AllData(True).Single().ToString())
      Assert.Equal("Title", DirectCast(find(scribble), GH_Scribble).Text)
      Dim openedGroup As GH_Group = DirectCast(find(group), GH_Group)
      Assert.Equal(Color.FromArgb(120, 0, 200, 0).ToArgb(), openedGroup.Colour.ToArgb())
      Assert.Equal(New IGH_DocumentObject() {find(slider), find(toggle)}, openedGroup.Objects().ToArray())
      Dim openedTimer As GH_Timer = DirectCast(find(timer), GH_Timer)
      Assert.Equal(250, openedTimer.Interval)
      ' A 250 ms interval is above the 10 ms minimum, so the reopened timer must have no error.
      Assert.Empty(KernelTests.Messages(openedTimer, GH_RuntimeMessageLevel.Error))
      Assert.Same(find(slider), openedTimer.Target(0))
    Finally
      ' The temp file is removed whether or not an assert failed.
      If IO.File.Exists(file) Then IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub DomainsTypedIntoParamsAreSavedAndLoadedBack()
    Dim document As New GH_Document()
    Dim domain As Param_Interval = Place(Of Param_Interval)(document)
    ' The interval runs from 2.5 down to -4. The test expects it to keep that order through the
    ' file rather than be turned round.
    domain.PersistentData.Append(New GH_Interval(New Interval(2.5, -4)))
    Dim file As String = Path.Combine(Path.GetTempPath(), "kernel_" & Guid.NewGuid().ToString("N") & ".ghx")
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))
      Dim reader As New GH_DocumentIO()
      Assert.True(reader.Open(file))
      ' Only persistent data is compared, so the document is never enabled or solved.
      Dim opened As Param_Interval = DirectCast(reader.Document.FindObject(domain.InstanceGuid, True), Param_Interval)
      Assert.Equal(New Interval(2.5, -4), opened.PersistentData.FirstItem(False).Value)
    Finally
      If IO.File.Exists(file) Then IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub TimerExpiresItsTargetsForTheNextSolution()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As Param_GenericObject = Tree(document, "0=1")
    Dim graft As GH_GraftTreeComponent = Place(Of GH_GraftTreeComponent)(document)
    ' Graft turns the single item into branch {0;0}, which shows whether the source's new data
    ' reached it.
    Wire(graft.Params.Input(0), source)
    Dim timer As GH_Timer = Place(Of GH_Timer)(document)
    ' New timers are off (locked), and stay off here: a running timer ticks only with the editor
    ' shown, and a locked one collects no interval.
    Assert.True(timer.Locked)
    timer.AddTarget(source)
    ' Adding the same target twice keeps one entry, so TargetCount is 1.
    timer.AddTarget(source)
    Assert.Equal(1, timer.TargetCount)
    document.NewSolution(False)
    Assert.Equal("0;0=1", Spec(graft.Params.Output(0).VolatileData))

    ' A tick expires the targets; the next solution computes them again with the new data.
    source.PersistentData.Clear()
    source.PersistentData.Append(New GH_Number(2))
    ' Expiring the source also leaves the downstream graft blank, so the next solution recomputes
    ' it with 2.
    timer.ExpireTargets()
    Assert.Equal(GH_SolutionPhase.Blank, graft.Phase)
    document.NewSolution(False)
    Assert.Equal("0;0=2", Spec(graft.Params.Output(0).VolatileData))

    ' Too short an interval is raised to 10 with an error; deleted targets are cleaned away.
    timer.Interval = 5
    ' Setting 5 clamps the interval to 10 and records the error asserted next.
    Assert.Equal(10, timer.Interval)
    Assert.Contains("Interval cannot be less than 10 milliseconds", KernelTests.Messages(timer, GH_RuntimeMessageLevel.Error))
    document.RemoveObject(source, False)
    ' The source was removed from the document. CleanTargetList drops targets that are no longer
    ' there, leaving a count of 0.
    timer.CleanTargetList()
    Assert.Equal(0, timer.TargetCount)
  End Sub

  <Fact>
  Public Sub ExpressionsInParamsChangeTheirValuesAndUndo()
    Dim document As New GH_Document() With {.Enabled = True}
    ' The numbers 1, 2 and 3 feed both a number param and an integer param.
    Dim source As Param_GenericObject = Tree(document, "0=1,2,3")
    Dim numbers As Param_Number = Place(Of Param_Number)(document)
    numbers.AddSource(source)
    Dim integers As Param_Integer = Place(Of Param_Integer)(document)
    integers.AddSource(source)
    ' Typed into the Expression box of each param's menu, Enter commits.
    TypeExpression(numbers, "x*2+1")
    ' x*2+1 gives 3, 5, 7 and x^2 gives 1, 4, 9 for the inputs 1, 2, 3.
    TypeExpression(integers, "x^2")
    document.NewSolution(False)
    Assert.Equal("0=3,5,7", Spec(numbers.VolatileData))
    Assert.Equal("0=1,4,9", Spec(integers.VolatileData))

    ' A broken expression is an error; the menu recorded the old one for undo.
    TypeExpression(numbers, "sqrt(x")
    Assert.Contains("Expression generated an error", KernelTests.Messages(numbers, GH_RuntimeMessageLevel.Error))
    ' Undo restores x*2+1, and Resolve recomputes with it.
    document.UndoServer.PerformUndo()
    Resolve(document)
    Assert.Equal("0=3,5,7", Spec(numbers.VolatileData))

    ' 0! is 1, as any non-negative whole number has a factorial.
    Dim factorial As Param_Integer = Place(Of Param_Integer)(document)
    ' 0! is 1 and 3! is 6.
    factorial.AddSource(Tree(document, "0=0,3"))
    TypeExpression(factorial, "x!")
    Resolve(document)
    Assert.Equal("0=1,6", Spec(factorial.VolatileData))

    ' Fix keeps the whole part of a number beyond the Int32 range.
    Dim fixed As Param_Number = Place(Of Param_Number)(document)
    ' 10000000000.5 is far above the Int32 maximum of 2147483647, so the whole part cannot come
    ' from an Int32 conversion.
    fixed.AddSource(Tree(document, "0=10000000000.5"))
    TypeExpression(fixed, "Fix(x)")
    Resolve(document)
    Assert.Equal(10000000000.0, DirectCast(fixed.VolatileData.AllData(True).Single(), GH_Number).Value)

    ' A vector pulled into a plane is given in that plane's coordinates.
    Dim pulled As Param_Vector = Place(Of Param_Vector)(document)
    pulled.PersistentData.Append(New GH_Vector(New Vector3d(6, 2, 0)))
    ' The plane has origin (5,0,0), x axis (1,0,0) and y axis (0,1,0). (6,2,0) is 1 along x from
    ' the origin and 2 along y, which gives (1,2,0).
    TypeExpression(pulled, "x<pull>{{5,0,0},{1,0,0},{0,1,0}}")
    Resolve(document)
    Assert.Equal(New Vector3d(1, 2, 0), DirectCast(pulled.VolatileData.AllData(True).Single(), GH_Vector).Value)

    ' .imaginary and .real name the parts of a complex number.
    Dim swapped As Param_Complex = Place(Of Param_Complex)(document)
    swapped.PersistentData.Append(New GH_ComplexNumber(New Complex(3, 4)))
    ' For 3+4i the expression gives {4, 3}, so the complex param holds 4+3i.
    TypeExpression(swapped, "{x.imaginary, x.real}")
    Resolve(document)
    Assert.Equal(New Complex(4, 3), DirectCast(swapped.VolatileData.AllData(True).Single(), GH_ComplexNumber).Value)

    ' A real result is kept as a complex number with no imaginary part.
    Dim real As Param_Complex = Place(Of Param_Complex)(document)
    real.PersistentData.Append(New GH_ComplexNumber(New Complex(3, 4)))
    ' The real part of 3+4i is 3, held as 3+0i.
    TypeExpression(real, "x.real")
    Resolve(document)
    Assert.Equal(New Complex(3, 0), DirectCast(real.VolatileData.AllData(True).Single(), GH_ComplexNumber).Value)

    ' Round to 16 places, more than a double keeps, leaves the number as it is.
    Dim rounded As Param_Number = Place(Of Param_Number)(document)
    rounded.AddSource(Tree(document, "0=0.1"))
    ' 0.1 rounded to 16 places stays 0.1, and doubling it must equal the double 0.2.
    TypeExpression(rounded, "Round(x, 16)*2")
    Resolve(document)
    Assert.Equal(0.2, DirectCast(rounded.VolatileData.AllData(True).Single(), GH_Number).Value)
  End Sub

  ''' <summary>
  ''' Builds a fresh menu each call, finds the single top-level item with the given text, and types
  ''' into the only text box of its drop-down. Single throws if the item or the box is missing or
  ''' duplicated.
  ''' </summary>
  Private Shared Sub TypeExpression(ByVal param As IGH_Param, ByVal expression As String, Optional ByVal itemText As String = "Expression")
    Using menu As New System.Windows.Forms.ContextMenuStrip()
      param.AppendMenuItems(menu)
      Dim item = menu.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = itemText)
      Dim box As System.Windows.Forms.ToolStripTextBox = item.DropDown.Items.OfType(Of System.Windows.Forms.ToolStripTextBox)().Single()
      box.Text = expression
      ' Enter in the box commits the text.
      Dim onKeyDown = GetType(System.Windows.Forms.ToolStripControlHost).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
      ' OnKeyDown is protected on ToolStripControlHost, so reflection raises the Enter key the way
      ' a user's key press would, and that commits the text.
      onKeyDown.Invoke(box, New Object() {New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Enter)})
    End Using
  End Sub

  <Fact>
  Public Sub AnEmptyQuotedLiteralHasAnEmptyInterior()
    ' The Visual Basic literal holds the expression text x & "" & "a""b". Segment 1 is the empty
    ' literal, and segment 3 reads its doubled quote as one quote character.
    Dim code As New Grasshopper.Kernel.Expressions.GH_CodeString("x & """" & ""a""""b""")
    Assert.Equal("", code.Segments(1).StringValue)
    Assert.Equal("a""b", code.Segments(3).StringValue)
  End Sub

  <Fact>
  Public Sub CultureMenuReplacesAnEmptyItemAndATypedCultureUndoes()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim culture As Param_Culture = Place(Of Param_Culture)(document)
    ' lcid reads the single stored item each time it is called, so it reflects every change the
    ' menu makes.
    Dim lcid As Func(Of Integer) = Function() DirectCast(culture.PersistentData.AllData(True).Single(), GH_Culture).Value.LCID
    ' The one stored item is empty, as internalised from a source that gave none.
    culture.PersistentData.Append(Nothing)
    ' Click is the shared helper of the host test class. It also asserts that the item exists and
    ' is enabled.
    KernelJobsHostTests.Click(culture, "Set Invariant Culture")
    Assert.Equal(Globalization.CultureInfo.InvariantCulture.LCID, lcid())

    ' A culture typed in the menu box replaces it; undo brings the invariant one back.
    TypeExpression(culture, "fr-FR", "Set Culture")
    Assert.Equal(New Globalization.CultureInfo("fr-FR").LCID, lcid())
    ' Undo goes back to the invariant culture set by the click before, not to the empty item.
    document.UndoServer.PerformUndo()
    Assert.Equal(Globalization.CultureInfo.InvariantCulture.LCID, lcid())
  End Sub

  <Fact>
  Public Sub AngleParamSliderStartsAtTheAngleTheParamHolds()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim angle As Param_Number = Place(Of Param_Number)(document)
    ' AngleParameter marks the number as an angle, which is what makes the menu's slider work in
    ' degrees.
    angle.AngleParameter = True
    angle.PersistentData.Append(New GH_Number(Math.PI / 2))
    ' The solve comes before the menu is used, so that the param holds its angle when the slider
    ' is made.
    document.NewSolution(False)

    ' The menu's slider runs in degrees and gives radians through its expression, so it starts at 90.
    KernelJobsHostTests.Click(angle, "Number Slider")
    ' The slider made by the menu is the only slider in the document.
    Dim slider As GH_NumberSlider = document.Objects.OfType(Of GH_NumberSlider)().Single()
    Assert.Equal(90D, slider.Slider.Value)
    Resolve(document)
    ' The slider's 90 degrees go back through its expression to π/2 radians, compared to 6 places.
    Assert.Equal(Math.PI / 2, DirectCast(angle.VolatileData.AllData(True).Single(), GH_Number).Value, 6)
  End Sub

  <Fact>
  Public Sub NumberParamValueListGivesItsPresetsUnderADecimalComma()
    ' The thread culture is saved here and restored in the Finally block, so that the decimal
    ' comma affects this test only.
    Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    Try
      Dim document As New GH_Document() With {.Enabled = True}
      Dim numbers As Param_Number = Place(Of Param_Number)(document)
      ' The named value "Half" is the preset the value list will offer.
      numbers.AddNamedValue("Half", 0.5)
      ' The menu's value list holds the presets; the first one is selected.
      KernelJobsHostTests.Click(numbers, "Value List")
      Resolve(document)
      Assert.Equal(0.5, DirectCast(numbers.VolatileData.AllData(True).Single(), GH_Number).Value)
    Finally
      Threading.Thread.CurrentThread.CurrentCulture = culture
    End Try
  End Sub

  <Fact>
  Public Sub PointCloudParamTakesItsGumballsAwayWhenDeleted()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim clouds As Param_PointCloud = Place(Of Param_PointCloud)(document)
    ' The cloud has two points, so selecting the param shows two gumballs.
    clouds.PersistentData.Append(New GH_PointCloud(New PointCloud({New Point3d(0, 0, 0), New Point3d(1, 0, 0)})))
    ' GumballCount is not on the attributes' declared type, so it is read through reflection on
    ' the runtime type.
    Dim gumballs As Func(Of Integer) = Function() CInt(clouds.Attributes.GetType().GetProperty("GumballCount").GetValue(clouds.Attributes))

    ' Selected, the param shows a gumball on each of its points; deleted, it shows none.
    clouds.Attributes.Selected = True
    Assert.Equal(2, gumballs())
    document.RemoveObject(clouds, False)
    Assert.Equal(0, gumballs())
  End Sub

  <Fact>
  Public Sub UndoAndRedoTakeBackAndRepeatEdits()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim panel As GH_Panel = Place(Of GH_Panel)(document)
    ' This text is set without recording, so it is not one of the undo records.
    panel.UserText = "1"
    Dim numbers As Param_Number = Place(Of Param_Number)(document)
    document.NewSolution(False)

    ' A wire, a new panel text and a removed object, each recorded as the editor records them.
    document.UndoUtil.RecordWireEvent("Wire", numbers)
    numbers.AddSource(panel)
    ' SetUserText records its own undo step. Together with the wire and the delete, that gives
    ' three records.
    panel.SetUserText("2")
    Dim other As Param_Number = Place(Of Param_Number)(document)
    ' The removal is recorded before the object is removed, while it is still in the document.
    document.UndoUtil.RecordRemoveObjectEvent("Delete", other)
    document.RemoveObject(other, False)
    Resolve(document)
    Assert.Equal("0=2", Spec(numbers.VolatileData))
    Assert.Equal(3, document.UndoServer.UndoCount)

    ' Undo runs newest first: the delete is undone first, bringing the object back.
    document.UndoServer.PerformUndo()
    Assert.NotNull(document.FindObject(other.InstanceGuid, True))
    ' The second undo restores the text "1", which the solve then passes on as 0=1.
    document.UndoServer.PerformUndo()
    Resolve(document)
    Assert.Equal("1", panel.UserText)
    Assert.Equal("0=1", Spec(numbers.VolatileData))
    ' The third undo removes the wire. All three steps are now on the redo stack.
    document.UndoServer.PerformUndo()
    Assert.Equal(0, numbers.SourceCount)
    Assert.Equal(3, document.UndoServer.RedoCount)

    document.UndoServer.PerformRedo()
    ' Redo reapplies in the original order: the wire first, then the text "2".
    document.UndoServer.PerformRedo()
    Resolve(document)
    Assert.Equal("2", panel.UserText)
    Assert.Same(panel, numbers.Sources.Single())
    Assert.Equal("0=2", Spec(numbers.VolatileData))
    ' The last redo removes the object again and empties the redo stack.
    document.UndoServer.PerformRedo()
    Assert.Null(document.FindObject(other.InstanceGuid, True))
    Assert.Equal(0, document.UndoServer.RedoCount)
  End Sub

  <Fact>
  Public Sub DataDamReadFileSmoothNumbersAndHashWorkOnRealData()
    Dim document As New GH_Document() With {.Enabled = True}
    ' The numbers 1 and 2 feed the dam, the smoother and the hash component.
    Dim source As Param_GenericObject = Tree(document, "0=1,2")

    ' The dam holds new data back until it is released (its button expires it with recompute).
    Dim dam As GH_DataDamComponent = Place(Of GH_DataDamComponent)(document)
    Wire(dam.Params.Input(0), source)
    Dim smooth As GH_SmoothNumbersComponent = Place(Of GH_SmoothNumbersComponent)(document)
    Wire(smooth.Params.Input(0), source)
    Dim hash As GH_HashComponent = Place(Of GH_HashComponent)(document)
    Wire(hash.Params.Input(0), source)
    ' The first solution passes through the dam as well as the smoother.
    document.NewSolution(False)
    Assert.Equal("0=1,2", Spec(dam.Params.Output(0).VolatileData))
    ' The first numbers pass through unsmoothed.
    Assert.Equal("0=1,2", Spec(smooth.Params.Output(0).VolatileData))
    Dim firstHash As String = hash.Params.Output(0).VolatileData.AllData(True).Single().ToString()

    source.PersistentData.Clear()
    ' The source's data becomes a single 3, which changes the branch's item count.
    source.PersistentData.Append(New GH_Number(3), New GH_Path(0))
    source.ExpireSolution(False)
    document.NewSolution(False)
    ' TransferPossible means the dam is holding newer data than its output shows.
    Assert.True(dam.TransferPossible)
    Assert.Equal("0=1,2", Spec(dam.Params.Output(0).VolatileData))
    ' A new layout is not smoothed either.
    Assert.Equal("0=3", Spec(smooth.Params.Output(0).VolatileData))
    ' The hash is of the component's params (their names, access, types, data), not of the wired data.
    Assert.Equal(firstHash, hash.Params.Output(0).VolatileData.AllData(True).Single().ToString())
    ' Renaming input 1 changes one of the params the hash is built from, so the hash must change.
    hash.Params.Input(1).NickName = "T"
    hash.ExpireSolution(False)
    document.NewSolution(False)
    Assert.NotEqual(firstHash, hash.Params.Output(0).VolatileData.AllData(True).Single().ToString())
    ' ExpireSolution(True) expires the dam and solves again, so the held 3 is passed on and
    ' nothing is left waiting.
    dam.ExpireSolution(True)
    Assert.Equal("0=3", Spec(dam.Params.Output(0).VolatileData))
    Assert.False(dam.TransferPossible)

    ' The file reader gives one item per line, and an error for a missing file.
    Dim file As String = Path.Combine(Path.GetTempPath(), "kernel_" & Guid.NewGuid().ToString("N") & ".txt")
    Dim reader As GH_ReadFileComponent = Place(Of GH_ReadFileComponent)(document)
    Try
      ' Two lines are written, and the reader gives them as two items of one branch.
      IO.File.WriteAllLines(file, New String() {"alpha", "beta"})
      Dim name As New Param_String()
      name.PersistentData.Append(New GH_String(file))
      document.AddObject(name, False)
      Wire(reader.Params.Input(0), name)
      document.NewSolution(False)
      Assert.Equal("0;0=alpha,beta", Spec(reader.Params.Output(0).VolatileData))
      name.PersistentData.Clear()
      ' The name now points at a file that does not exist, so reading it fails.
      name.PersistentData.Append(New GH_String(file & ".missing"))
      Resolve(document)
      Assert.Contains("File content parsing failed", KernelTests.Messages(reader, GH_RuntimeMessageLevel.Error))
    Finally
      ' The reader is taken out of the document before the temp file is deleted.
      document.RemoveObject(reader, False)
      If IO.File.Exists(file) Then IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub ObsoleteTreeComponentsUpgradeToTheCurrentOnesKeepingTheirWires()
    ' Only upgraders defined in the kernel's components namespace are counted.
    Dim upgraders As List(Of IGH_UpgradeObject) = s_server.Upgraders.Where(Function(u) u.GetType().Namespace = "Grasshopper.Kernel.Components").ToList()
    ' Clean, flatten, simplify, explode (the tree tools), the 3D text tag and the stream gate.
    Assert.True(upgraders.Count >= 5)
    ' The old components are emitted to read their category. The ones in Sets are the tree tools,
    ' and each gets the wiring round trip below.
    Dim treeUpgraders = upgraders.Where(Function(u) TypeOf s_server.EmitObject(u.UpgradeFrom) Is GH_Component AndAlso DirectCast(s_server.EmitObject(u.UpgradeFrom), GH_Component).Category = "Sets").ToList()
    Assert.Equal(4, treeUpgraders.Count)
    For Each upgrader As IGH_UpgradeObject In treeUpgraders
      Dim document As New GH_Document() With {.Enabled = True}
      Dim source As Param_GenericObject = Tree(document, "0=1,2")
      ' The obsolete component is made from the upgrader's source guid, wired to one source and
      ' one target, and then upgraded.
      Dim old As IGH_Component = DirectCast(s_server.EmitObject(upgrader.UpgradeFrom), IGH_Component)
      document.AddObject(old, False)
      old.Params.Input(0).AddSource(source)
      Dim target As New Param_GenericObject()
      document.AddObject(target, False)
      target.AddSource(old.Params.Output(0))

      ' Upgrade replaces the old object in the document: the old instance is gone and the upgraded
      ' one is found under its own instance guid.
      Dim upgraded As IGH_DocumentObject = upgrader.Upgrade(old, document)
      Assert.Equal(upgrader.UpgradeTo, upgraded.ComponentGuid)
      Assert.Null(document.FindObject(old.InstanceGuid, True))
      Assert.Same(upgraded, document.FindObject(upgraded.InstanceGuid, True))
      Dim current As IGH_Component = DirectCast(upgraded, IGH_Component)
      ' The upgraded component may take the source on a different input, so the test looks for
      ' whichever input has a source.
      Assert.Same(source, current.Params.Input.Single(Function(p) p.SourceCount > 0).Sources.Single())
      ' The target's wire now starts at an output of the upgraded component, found through the
      ' top-level object of the output's attributes.
      Assert.Same(current, target.Sources.Single().Attributes.GetTopLevel.DocObject)
      document.NewSolution(False)
      ' The numbers 1 and 2 reach the target as two items after the upgrade.
      Assert.Equal(2, target.VolatileData.DataCount)
    Next
  End Sub

  <Fact>
  Public Sub UnknownObjectsOpenAsPlaceholdersAndSaveBackUnchanged()
    Dim document As New GH_Document()
    Dim source As Param_GenericObject = Tree(document, "0=1")
    Dim graft As GH_GraftTreeComponent = Place(Of GH_GraftTreeComponent)(document)
    Wire(graft.Params.Input(0), source)
    Dim file As String = Path.Combine(Path.GetTempPath(), "kernel_" & Guid.NewGuid().ToString("N") & ".ghx")
    ' A fresh guid stands for a component type that no loaded library provides.
    Dim unknown As Guid = Guid.NewGuid()
    ' The global setting is saved here and restored in the Finally block.
    Dim download As Boolean = Grasshopper.CentralSettings.TryDownloadMissingPlugins
    ' No search for the missing library (it would ask in a window).
    Grasshopper.CentralSettings.TryDownloadMissingPlugins = False
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))
      ' The file as another machine sees it: the graft component is of a library it lacks.
      IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace(graft.ComponentGuid.ToString(), unknown.ToString()))

      Dim reader As New GH_DocumentIO()
      Assert.True(reader.Open(file))
      Dim placeholder As IGH_DocumentObject = reader.Document.FindObject(graft.InstanceGuid, True)
      ' The placeholder type is checked by name. It keeps the unknown component guid it was read
      ' with.
      Assert.Equal("GH_PlaceholderComponent", placeholder.GetType().Name)
      Assert.Equal(unknown, placeholder.ComponentGuid)
      ' The source and the placeholder are both read, so nothing is dropped.
      Assert.Equal(2, reader.Document.ObjectCount)

      ' Saved again, the placeholder writes the object back as it was read.
      Assert.True(New GH_DocumentIO(reader.Document).Save(file))
      IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace(unknown.ToString(), graft.ComponentGuid.ToString()))
      Dim again As New GH_DocumentIO()
      Assert.True(again.Open(file))
      Dim restored = DirectCast(again.Document.FindObject(graft.InstanceGuid, True), GH_GraftTreeComponent)
      ' The restored graft's input must still point at the original source's instance guid.
      Assert.Equal(source.InstanceGuid, restored.Params.Input(0).Sources.Single().InstanceGuid)
    Finally
      Grasshopper.CentralSettings.TryDownloadMissingPlugins = download
      If IO.File.Exists(file) Then IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub HiddenObsoleteTreeComponentsStillComputeForOldFiles()
    Dim document As New GH_Document() With {.Enabled = True}
    ' The null in the middle shows how each obsolete tool treats empty entries.
    Dim source As Param_GenericObject = Tree(document, "0=1,null,2")
    Dim isNull As GH_IsNullDataComponent_OBSOLETE = Place(Of GH_IsNullDataComponent_OBSOLETE)(document)
    Wire(isNull.Params.Input(0), source)
    Dim graft As GH_GraftTreeComponent_OBSOLETE = Place(Of GH_GraftTreeComponent_OBSOLETE)(document)
    Wire(graft.Params.Input(0), source)
    document.NewSolution(False)
    ' IsNull gives one boolean per item: only the middle entry is null.
    Assert.Equal("0=False,True,False", Spec(isNull.Params.Output(0).VolatileData))
    ' Nulls are grafted too, unless S strips them.
    Assert.Equal("0;0=1|0;1=null|0;2=2", Spec(graft.Params.Output(0).VolatileData))
    ' S is given the text "true", which makes the obsolete graft drop the null branch {0;1}.
    Wire(graft.Params.Input(1), Tree(document, "0=true"))
    Resolve(document)
    Assert.Equal("0;0=1|0;2=2", Spec(graft.Params.Output(0).VolatileData))
  End Sub

  <Fact>
  Public Sub GenericDataUnwrapsAPointHandedOnInAnObjectWrapper()
    ' A point handed on in an object wrapper is collected as a point.
    Dim document As New GH_Document() With {.Enabled = True}
    Dim data As New Param_GenericObject()
    data.PersistentData.Append(New GH_ObjectWrapper(New Point3d(1, 2, 3)))
    document.AddObject(data, False)
    document.NewSolution(False)
    Assert.Equal("1,2,3", DirectCast(data.VolatileData.AllData(True).Single(), GH_Point).Value.ToString())
  End Sub

End Class

''' <summary>
''' The kernel's parts that read and write the host document: text tag, custom preview and curvature
''' graph components, and the getters behind the params' Set one/Set many menu items.
''' </summary>
<Collection("Host document")>
Public Class KernelJobsHostTests

  ''' <summary>
  ''' The same component server as in KernelJobsTests makes each object below.
  ''' </summary>
  Private Shared ReadOnly s_server As GH_ComponentServer = Grasshopper.Instances.ComponentServer

  <Fact>
  Public Sub TextTagsPreviewAndBakeTheirText()
    Dim host As New Rhino.RhinoDoc()
    ' ActiveDoc is process-wide state. The class sits in an xUnit collection, so its tests run one
    ' at a time rather than in parallel with each other.
    Rhino.RhinoDoc.ActiveDoc = host
    Dim document As New GH_Document() With {.Enabled = True}
    Dim planes As New Param_Plane()
    ' The two planes sit at (10,0,0) and (0,20,0), so a clipping box holding both tags reaches at
    ' least y = 20.
    planes.PersistentData.Append(New GH_Plane(New Plane(New Point3d(10, 0, 0), Vector3d.ZAxis)))
    planes.PersistentData.Append(New GH_Plane(New Plane(New Point3d(0, 20, 0), Vector3d.ZAxis)))
    document.AddObject(planes, False)
    Dim text As New Param_String()
    text.PersistentData.Append(New GH_String("Tag"))
    document.AddObject(text, False)
    ' A throwaway instance supplies the component guid, and the server emits the object placed in
    ' the document.
    Dim tag3d As GH_TextTag3DComponent = DirectCast(s_server.EmitObject(New GH_TextTag3DComponent().ComponentGuid), GH_TextTag3DComponent)
    document.AddObject(tag3d, False)
    tag3d.Params.Input(0).AddSource(planes)
    tag3d.Params.Input(1).AddSource(text)
    Dim tag As GH_TextTagComponent = DirectCast(s_server.EmitObject(New GH_TextTagComponent().ComponentGuid), GH_TextTagComponent)
    document.AddObject(tag, False)
    tag.Params.Input(0).AddSource(planes)
    tag.Params.Input(1).AddSource(text)
    document.NewSolution(False)

    ' Both tags lie in the preview box; one text per location is baked.
    Assert.True(tag3d.ClippingBox.Contains(New Point3d(10, 0, 0)) AndAlso tag3d.ClippingBox.Max.Y >= 20)
    Assert.True(tag.ClippingBox.Contains(New Point3d(0, 20, 0)))
    Dim ids As New List(Of Guid)
    ' Bake writes one text object per plane into the host and adds their ids to the list.
    tag3d.BakeGeometry(host, Nothing, ids)
    Assert.Equal(2, ids.Count)
    ' The second baked object is a text entity holding the string "Tag".
    Assert.Equal("Tag", DirectCast(host.Objects.Find(ids(1)).Geometry, TextEntity).PlainText)
  End Sub

  <Fact>
  Public Sub CustomPreviewAndCurvatureGraphTakeTheirGeometry()
    Dim host As New Rhino.RhinoDoc()
    Rhino.RhinoDoc.ActiveDoc = host
    Dim document As New GH_Document() With {.Enabled = True}
    Dim curves As New Param_Curve()
    ' The circle has centre (5,5) and radius 2, so its box runs from 3 to 7 in x and y.
    curves.PersistentData.Append(New GH_Curve(New ArcCurve(New Circle(New Point3d(5, 5, 0), 2))))
    document.AddObject(curves, False)
    Dim colour As New Param_Colour()
    colour.PersistentData.Append(New GH_Colour(Color.FromArgb(255, 200, 0, 0)))
    document.AddObject(colour, False)

    Dim preview As GH_CustomPreviewComponent = DirectCast(s_server.EmitObject(New GH_CustomPreviewComponent().ComponentGuid), GH_CustomPreviewComponent)
    document.AddObject(preview, False)
    preview.Params.Input(0).AddSource(curves)
    preview.Params.Input(1).AddSource(colour)
    Dim graph As GH_CurvatureGraphComponent = DirectCast(s_server.EmitObject(New GH_CurvatureGraphComponent().ComponentGuid), GH_CurvatureGraphComponent)
    document.AddObject(graph, False)
    graph.Params.Input(0).AddSource(curves)
    Dim density As New Param_Integer()
    ' A density of 0 is below the allowed minimum. It is raised to one, with the warning asserted
    ' at the end.
    density.PersistentData.Append(New GH_Integer(0))
    document.AddObject(density, False)
    graph.Params.Input(1).AddSource(density)
    document.NewSolution(False)

    ' The preview box is the circle's; its bake keeps the colour of the material.
    Assert.Equal(3.0, preview.ClippingBox.Min.X, 6)
    Assert.Equal(7.0, preview.ClippingBox.Max.Y, 6)
    Dim ids As New List(Of Guid)
    preview.BakeGeometry(host, Nothing, ids)
    Dim baked As Rhino.DocObjects.RhinoObject = host.Objects.Find(ids.Single())
    ' The baked object's render material keeps the preview colour as its diffuse colour.
    Assert.Equal(Color.FromArgb(255, 200, 0, 0).ToArgb(), baked.RenderMaterial.ToMaterial(Rhino.Render.RenderTexture.TextureGeneration.Skip).DiffuseColor.ToArgb())
    ' A density below one is raised to one, with a warning.
    Assert.Contains("The Density of a curvature graph must be larger than zero.", KernelTests.Messages(graph, GH_RuntimeMessageLevel.Warning))
  End Sub

  <Fact>
  Public Sub ParamMenusSetTheirDataFromTheHostObjectsPicked()
    Dim host As New Rhino.RhinoDoc()
    Rhino.RhinoDoc.ActiveDoc = host
    ' The line is 6 units long. The two points are the host objects to be picked later.
    Dim lineId As Guid = host.Objects.AddLine(New Line(0, 0, 0, 6, 0, 0))
    Dim pointIds As Guid() = {host.Objects.AddPoint(New Point3d(1, 2, 3)), host.Objects.AddPoint(New Point3d(4, 5, 6))}
    Dim document As New GH_Document() With {.Enabled = True}
    Dim curves As Param_Curve = DirectCast(s_server.EmitObject(New Param_Curve().ComponentGuid), Param_Curve)
    document.AddObject(curves, False)
    Dim geometry As Param_Geometry = DirectCast(s_server.EmitObject(New Param_Geometry().ComponentGuid), Param_Geometry)
    document.AddObject(geometry, False)

    ' A vector typed at the prompt runs from the base point (the origin) to the typed point.
    Dim vectors As Param_Vector = DirectCast(s_server.EmitObject(New Param_Vector().ComponentGuid), Param_Vector)
    document.AddObject(vectors, False)
    ' Console.In is replaced with the typed answers: a point, then an empty line. The Finally
    ' block puts the original reader back.
    Dim typed As IO.TextReader = Console.In
    ' With the base point at the origin, the typed point 3,4,0 becomes the vector (3,4,0).
    Console.SetIn(New IO.StringReader("3,4,0" & vbLf & vbLf))
    Try
      Click(vectors, "Set many Vectors")
    Finally
      Console.SetIn(typed)
    End Try
    Assert.Equal("3,4,0", DirectCast(vectors.PersistentData.AllData(True).Single(), GH_Vector).Value.ToString())

    ' A light typed at the prompt becomes the light param's data.
    Dim lights As Param_Light = DirectCast(s_server.EmitObject(New Param_Light().ComponentGuid), Param_Light)
    document.AddObject(lights, False)
    ' A light is added to the host, and its id is typed at the prompt as the pick.
    Console.SetIn(New IO.StringReader(host.Objects.Add(New Rhino.Geometry.Light()).ToString() & vbLf & vbLf))
    Try
      Click(lights, "Set many Lights")
    Finally
      Console.SetIn(typed)
    End Try
    Assert.Equal(1, lights.PersistentData.DataCount)

    ' The picks are the host's selected objects.
    host.Objects.Find(lineId).Select(True)
    Click(curves, "Set one Curve")
    host.Objects.UnselectAll()
    For Each id As Guid In pointIds
      host.Objects.Find(id).Select(True)
    Next
    ' Both points are selected, so Set many Geometries takes the two of them in selection order.
    Click(geometry, "Set many Geometries")
    host.Objects.UnselectAll()
    document.NewSolution(False)

    ' The picked line gives a curve of length 6.
    Assert.Equal(6.0, DirectCast(curves.VolatileData.AllData(True).Single(), GH_Curve).Value.GetLength(), 6)
    Assert.Equal("1,2,3 4,5,6", String.Join(" ", geometry.VolatileData.AllData(True).Select(Function(g) DirectCast(g, GH_Point).Value.ToString())))
    ' The curve param holds a reference to the host object; the pick is undone as one step.
    Assert.Equal(lineId, DirectCast(curves.PersistentData.AllData(True).Single(), GH_Curve).ReferenceID)
    ' The last pick, the geometries, is undone as one step, which leaves that param empty.
    document.UndoServer.PerformUndo()
    Assert.Equal(0, geometry.PersistentData.DataCount)
  End Sub

  <Fact>
  Public Sub ParamMenuPreviewsAndBakesItsPointsIntoTheHostDocument()
    Dim host As New Rhino.RhinoDoc()
    Rhino.RhinoDoc.ActiveDoc = host
    Dim lineId As Guid = host.Objects.AddLine(New Line(0, 0, 0, 6, 0, 0))
    Dim document As New GH_Document() With {.Enabled = True}
    Dim points As Param_Point = DirectCast(s_server.EmitObject(New Param_Point().ComponentGuid), Param_Point)
    points.PersistentData.Append(New GH_Point(New Point3d(4, 5, 6)))
    document.AddObject(points, False)
    ' The param is solved before its menu is used, so the bake has a point to write.
    document.NewSolution(False)

    ' Preview is on; its item hides the param's preview.
    Click(points, "Preview")
    ' Clicking Preview while preview is on turns it off, which marks the param hidden.
    Assert.True(points.Hidden)
    ' Bake asks the attributes of the new objects first.
    GrasshopperEditorMenuTests.WhenShown("Attributes", Sub(dlg) GrasshopperEditorMenuTests.ControlOf(Of System.Windows.Forms.Button)(dlg, Function(b) b.Name = "btnOK").PerformClick())
    Click(points, "Bake…")
    Dim file As String = Path.Combine(Path.GetTempPath(), "bake-" & Guid.NewGuid().ToString("N") & ".3dm")
    Try
      ' The host's Export command writes the document to a .3dm file, which is read back to count
      ' its objects.
      Assert.True(GrasshopperPluginTests.Registry.RunLine("Export " & file))
      Dim model As Rhino.FileIO.File3dm = Rhino.FileIO.File3dm.Read(file)
      ' The host holds the original line and the baked point at (4,5,6), and nothing else.
      Assert.Equal(2, model.Objects.Count)
      Assert.Contains(model.Objects, Function(o) o.Id = lineId)
      Assert.Contains(model.Objects, Function(o) TypeOf o.Geometry Is Rhino.Geometry.Point AndAlso DirectCast(o.Geometry, Rhino.Geometry.Point).Location = New Point3d(4, 5, 6))
    Finally
      ' The exported file is deleted even when an assert fails.
      System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub ComponentMenuPreviewsAndBakesItsOutputPointsIntoTheHostDocument()
    Dim host As New Rhino.RhinoDoc()
    Rhino.RhinoDoc.ActiveDoc = host
    Dim document As New GH_Document() With {.Enabled = True}
    ' Pull Point: (2,1,0) pulled onto the x axis gives (2,0,0).
    Dim pull As IGH_Component = DirectCast(s_server.EmitObject(New Guid("{902289DA-28DC-454B-98D4-B8F8AA234516}")), IGH_Component)
    document.AddObject(pull, False)
    DirectCast(pull.Params.Input(0), Param_Point).PersistentData.Append(New GH_Point(New Point3d(2, 1, 0)))
    DirectCast(pull.Params.Input(1), Param_Geometry).PersistentData.Append(New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(10, 0, 0))))
    document.NewSolution(False)

    ' Preview is on; its item hides the component's preview.
    Click(pull, "Preview")
    Assert.True(DirectCast(pull, IGH_PreviewObject).Hidden)
    ' Bake writes the output point alone, not the input.
    GrasshopperEditorMenuTests.WhenShown("Attributes", Sub(dlg) GrasshopperEditorMenuTests.ControlOf(Of System.Windows.Forms.Button)(dlg, Function(b) b.Name = "btnOK").PerformClick())
    Click(pull, "Bake…")
    ' Single shows the host received exactly one object, the output point, and not the input point
    ' or curve.
    Dim baked As Rhino.DocObjects.RhinoObject = host.Objects.Single()
    Assert.Equal(New Point3d(2, 0, 0), DirectCast(baked.Geometry, Rhino.Geometry.Point).Location)
  End Sub

  ''' <summary>
  ''' Builds a fresh menu for the object and clicks the one top-level item whose text matches. If
  ''' the item is missing, the failure message lists all the item texts joined by "|". The item must
  ''' also be enabled before it is clicked.
  ''' </summary>
  Friend Shared Sub Click(ByVal obj As IGH_DocumentObject, ByVal text As String)
    Using menu As New System.Windows.Forms.ContextMenuStrip()
      obj.AppendMenuItems(menu)
      Dim item = menu.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().SingleOrDefault(Function(i) i.Text = text)
      Assert.True(item IsNot Nothing, String.Join("|", menu.Items.OfType(Of System.Windows.Forms.ToolStripItem)().Select(Function(i) i.Text)))
      Assert.True(item.Enabled)
      item.PerformClick()
    End Using
  End Sub

End Class
