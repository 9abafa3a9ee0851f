Imports System.Drawing
Imports System.IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

''' <summary>The kernel of part 005: data tree paths and the settings tables.</summary>
Public Class GrasshopperKernelTests

  ''' <summary>
  ''' FromString accepts ";" between elements, and ToString writes ":". Reading back the written
  ''' form later shows the parser takes both.
  ''' </summary>
  <Fact>
  Public Sub PathsParseGrowAndSortLikeTreeBranches()
    Dim path As New GH_Path()
    Assert.True(path.FromString("{0;2;5}"))
    Assert.Equal(3, path.Length)

    ' A grafted branch is a child of the branch it came from.
    Dim child As GH_Path = path.AppendElement(7)
    ' The out argument counts levels between the two paths: {0;2;5;7} is one element longer than
    ' {0;2;5}, so 1.
    Dim generations As Integer
    Assert.True(child.IsAncestor(path, generations))
    Assert.Equal(1, generations)
    ' CullElement drops the last element and gives back the parent path. IsCoincident compares
    ' element by element.
    Assert.True(child.CullElement().IsCoincident(path))
    ' IsAncestor is directional: the parent asked about its child returns False.
    Assert.False(path.IsAncestor(child, generations))

    ' The written form reads back to the same path.
    Dim again As New GH_Path()
    Assert.True(again.FromString(child.ToString()))
    Assert.Equal(0, again.CompareTo(child))

    ' Branches sort element by element, a parent before its children.
    Dim paths As New List(Of GH_Path) From {New GH_Path(1), New GH_Path(0, 3), New GH_Path(0), New GH_Path(0, 1)}
    ' Sorting uses GH_Path.CompareTo. {0:1} comes before {0:3} by their second element, and {1}
    ' comes last despite being shorter, because the first element decides.
    paths.Sort()
    Assert.Equal(New String() {"{0}", "{0:1}", "{0:3}", "{1}"}, paths.Select(Function(p) p.ToString()).ToArray())
  End Sub

  <Fact>
  Public Sub SettingsTablesKeepTypedValuesInArchivesAndFiles()
    Dim folder As String = Path.Combine(Path.GetTempPath(), "gh_settings_" & Guid.NewGuid().ToString("N"))
    Dim oldFolder As String = GH_SettingsServer.SettingsFolder
    ' The folder redirect and its restore follow the same pattern as the GUI preset test, so no
    ' real settings file is touched.
    GH_SettingsServer.SettingsFolder = folder
    Try
      Dim table As New GH_SettingsServer("kernel_test")
      table.SetValue("flag", True)
      table.SetValue("count", 42)
      table.SetValue("ratio", 0.1 + 0.2)
      table.SetValue("colour", Color.FromArgb(10, 20, 30, 40))
      table.SetValue("window", New Rectangle(1, 2, 300, 400))
      ' Five typed values are written to the table's file. The table reopened below has to parse
      ' each one back to its type.
      table.WritePersistentSettings()

      Dim reopened As New GH_SettingsServer("kernel_test")
      Assert.True(reopened.GetValue("flag", False))
      Assert.Equal(42, reopened.GetValue("count", 0))
      ' 0.1 + 0.2 is not the double nearest 0.3. Equality therefore needs the stored form to keep
      ' every significant digit of the double.
      Assert.Equal(0.1 + 0.2, reopened.GetValue("ratio", 0.0))
      Assert.Equal(Color.FromArgb(10, 20, 30, 40).ToArgb(), reopened.GetValue("colour", Color.Black).ToArgb())
      Assert.Equal(New Rectangle(1, 2, 300, 400), reopened.GetValue("window", Rectangle.Empty))
      ' Missing or unreadable values give the default.
      Assert.Equal("none", reopened.GetValue("missing", "none"))
      ' "abc" cannot be read as an integer, so the integer default −1 comes back instead of an
      ' error.
      reopened.SetValue("text", "abc")
      Assert.Equal(-1, reopened.GetValue("text", -1))

      ' A table that is not persistent writes no file, but travels inside an archive.
      Dim memory As New GH_SettingsServer("kernel_test_memory", False)
      ' The False argument makes this table non-persistent, so writing its persistent settings
      ' must create no kernel_test_memory.xml.
      memory.SetValue("count", 7)
      memory.WritePersistentSettings()
      Assert.False(File.Exists(Path.Combine(folder, "kernel_test_memory.xml")))
      Dim archive As New GH_Archive()
      memory.Write(archive.GetRootNode)
      Dim copy As New GH_SettingsServer("other", False)
      Dim xml As New GH_Archive()
      ' The values travel through XML text, not just an in-memory node. Reading them into a table
      ' with another name shows the name does not have to match.
      Assert.True(xml.Deserialize_Xml(archive.Serialize_Xml()))
      copy.Read(xml.GetRootNode)
      Assert.Equal(7, copy.GetValue("count", 0))
    Finally
      GH_SettingsServer.SettingsFolder = oldFolder
      If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Try
  End Sub

  <Fact>
  Public Sub EmptyTreeReadsBackFromItsChunk()
    Dim chunk As New GH_LooseChunk("Tree")
    Assert.True(New GH_Structure(Of Grasshopper.Kernel.Types.GH_Integer)().Write(chunk))
    Dim tree As New GH_Structure(Of Grasshopper.Kernel.Types.GH_Integer)()
    ' An empty tree written to a chunk reads back as empty and still reports success from both
    ' calls.
    Assert.True(tree.Read(chunk))
    Assert.True(tree.IsEmpty)
  End Sub

  <Fact>
  Public Sub PathOffsetMovesTheGivenItemIndex()
    Dim offset As GH_PathOffset = GH_PathOffset.ParseString("{1}[2]")
    Dim moved As GH_Path = Nothing
    Dim index As Integer
    ' The offset "{1}[2]" adds 1 to the path element and 2 to the index: {0} becomes {1}, and
    ' index 3 becomes 3 + 2 = 5.
    Assert.True(offset.OffsetPath(New GH_Path(0), 3, moved, index))
    Assert.Equal("{1}", moved.ToString())
    Assert.Equal(5, index)
  End Sub

  <Fact>
  Public Sub PatternWithNegativeRangeBoundReadsBack()
    Dim pattern As New GH_Pattern()
    Assert.True(pattern.FromString("<5"))
    Dim again As New GH_Pattern()
    Assert.True(again.FromString(pattern.ToString()))
    ' The patterns are compared by their written text. Writing, parsing and writing again must be
    ' stable for a range bound like "<5".
    Assert.Equal(pattern.ToString(), again.ToString())
  End Sub

  <Fact>
  Public Sub TreeRuleWithNonNumeralIsRefused()
    Dim message As String = Nothing
    ' ".." is not accepted inside a rule. The rule comes back Nothing and the out message explains
    ' why.
    Assert.Null(GH_TreeRules.FromString("{2..5}", message))
    Assert.False(String.IsNullOrEmpty(message))
  End Sub

  <Fact>
  Public Sub EmptyPathReadsBackFromItsChunk()
    Dim chunk As New GH_LooseChunk("Path")
    Assert.True(New GH_Path().Write(chunk))
    ' The path starts with one element. Reading the empty chunk must replace it, not append to it,
    ' leaving length 0.
    Dim path As New GH_Path(4)
    Assert.True(path.Read(chunk))
    Assert.Equal(0, path.Length)
  End Sub
End Class
