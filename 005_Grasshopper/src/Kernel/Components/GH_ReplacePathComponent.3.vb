' Moves whole branches of a data tree to new paths. Each input path is tested against a list of
' mask rules, and the first mask that accepts it sends the branch to the replacement path at the
' same list index. GetMasksAndPaths parses the mask text into GH_TreeRules and collects the
' replacement paths. SolveInstance goes on only when both lists are read and equal in length.
' Branches that no mask accepts keep their path, and branches that end on the same path are
' appended into one. HelpDescription builds an HTML help page explaining the mask syntax.
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Provides a component to find and replace tree paths.
  ''' </summary>
  Public Class GH_ReplacePathComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_ReplacePathComponent component class.
    ''' </summary>
    Public Sub New()
      MyBase.New("替换路径", "替换路径", "查找并替换树的路径", "集合", "树")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要替换的树", "D", "要替换的树", GH_ParamAccess.tree)
      ' The default mask * is the wildcard listed in the help table.
      pManager.AddTextParameter("查找关键字", "S", "查找关键字，格式{A;B;C;D...}", GH_ParamAccess.list, "*")
      ' There is no default for the replacement paths; the i-th path pairs with the i-th parsed
      ' mask.
      pManager.AddPathParameter("替换关键字", "R", "替换关键字，格式{A;B;C;D...}，与查找的关键字格式相同", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("替换后的树", "D", "替换后的树", GH_ParamAccess.tree)
    End Sub

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        ' The help is HTML: <BR> tags break lines, and two GH_HtmlTable grids are appended, one
        ' listing the qualifier kinds and one explaining a sample mask.
        Dim HelpDesc = MyBase.HelpDescription & ". This component support Path Masks, which are lines of text that represent allowed and disallowed path indices. " &
            "Masks can support both single digits, " & Environment.NewLine &
            "digit ranges, digits groups and wildcards. Masks consists of alternating index qualifiers and index separators. Separators must be commas or semi-colons." &
            "<BR><BR>" & Environment.NewLine &
            "Index qualifiers denote which digits are allowed or disallowed at each index in the path. There are several kinds of qualifiers: " & "<BR><BR>"

        ' Six rows hold a header plus five qualifier kinds, in three columns whose widths 20, 40
        ' and 40 sum to 100.
        Dim Table1 As New GH_HtmlTable(6, 3, True)
        Table1.Border = 1
        Table1.SetAllTextSizes(2)
        Table1.ColumnWidth(0) = 20
        Table1.ColumnWidth(1) = 40
        Table1.ColumnWidth(2) = 40
        Table1.Content(0, 0) = "Qualifier"
        Table1.Content(0, 1) = "Symbol"
        Table1.Content(0, 2) = "Meaning"
        Table1.Content(1, 0) = "Wildcard"
        Table1.Content(1, 1) = "* (Asterisk)"
        Table1.Content(1, 2) = "Represents any amount of allowed digits"
        Table1.Content(2, 0) = "Placeholder"
        Table1.Content(2, 1) = "? (Question mark)"
        Table1.Content(2, 2) = "Represents any single digit"
        Table1.Content(3, 0) = "Digit"
        Table1.Content(3, 1) = "N (Integer)"
        Table1.Content(3, 2) = "Represents a specific single digit"
        Table1.Content(4, 0) = "Range"
        Table1.Content(4, 1) = "[A-B] (Brackets)"
        Table1.Content(4, 2) = "Represents a specific digit range between two extremes."
        Table1.Content(5, 0) = "Group"
        Table1.Content(5, 1) = "[A,B,C,D] (Brackets)"
        Table1.Content(5, 2) = "Represents a specific set of (dis)allowed digits."
        HelpDesc &= "<font size=2><BR>" & Table1.FormatHtml() & "</font><BR><BR>" & Environment.NewLine &
            "You can prepend equality operators (<, >, <=, >=) to Digit masks." & Environment.NewLine &
            "In addition, you can also prepend an exclamation mark to negate the matching. " &
            "<BR><BR>" & Environment.NewLine &
            "For example, let's assume we have a Tree with the following paths: " & "<BR>" & Environment.NewLine &
            "A) {0;0;0;0} " & "<BR>" & Environment.NewLine &
            "B) {0;0;0;1} " & "<BR>" & Environment.NewLine &
            "C) {0;0;1;0} " & "<BR>" & Environment.NewLine &
            "D) {0;0;1;1} " & "<BR>" & Environment.NewLine &
            "E) {0;0;1;2} " & "<BR><BR>" & Environment.NewLine &
            "If we process this tree with the following Mask/Path combo:" & "<BR>" & Environment.NewLine &
            "Mask = ""{0:0:1:?}"" " & "<BR>" & Environment.NewLine &
            "Path = {0;0;1;0} " & "<BR><BR>" & Environment.NewLine &
            "We'll merge branches C, D and E into a single branch with a similar path to C. Or, if we use the following two Mask/Paths combos:" & "<BR>" & Environment.NewLine &
            "Mask 1 = ""{0:0:0:?}"" " & "<BR>" & Environment.NewLine &
            "Path 1 = {0} " & "<BR>" & Environment.NewLine &
            "Mask 2 = ""{0:0:1:?}"" " & "<BR>" & Environment.NewLine &
            "Path 2 = {1} " & "<BR><BR>" & Environment.NewLine &
            "We'll merge branches A and B into a new branch with path {0}, and branches C, D and E will be merged into a new branch with path {1}. " &
            "<BR><BR>Given the following Mask: <BR><BR>" & Environment.NewLine &
            "{[0-3];>=4;![0,2,5];?} " & "<BR><BR>" & Environment.NewLine &
            "the individual mask elements are explained by:" & Environment.NewLine
        ' A header row plus one row for each of the four elements of the sample mask
        ' {[0-3];>=4;![0,2,5];?}.
        Dim Table2 As New GH_HtmlTable(5, 2, True)
        Table2.Border = 1
        Table2.SetAllTextSizes(2)
        Table2.ColumnWidth(0) = 30
        Table2.ColumnWidth(1) = 70
        Table2.Content(0, 0) = "Element"
        Table2.Content(0, 1) = "Meaning"
        Table2.Content(1, 0) = "[0-3]"
        Table2.Content(1, 1) = "Any number between and including zero and three."
        Table2.Content(2, 0) = ">=4"
        Table2.Content(2, 1) = "Any number larger than or equal to four."
        Table2.Content(3, 0) = "![0,2,5]"
        Table2.Content(3, 1) = "Any number not equal to zero, two or five."
        Table2.Content(4, 0) = "?"
        Table2.Content(4, 1) = "Any single number"
        HelpDesc &= "<font size=2><BR>" & Table2.FormatHtml() & "</font><BR><BR>"
        Return HelpDesc
      End Get
    End Property


    ''' <summary>
    ''' Fills the ByRef lists from inputs 1 and 2 and returns False if either list can't be read or
    ''' a mask yields no rule; the caller then ends the solve.
    ''' </summary>
    Protected Function GetMasksAndPaths(ByVal DA As IGH_DataAccess, ByRef masks As List(Of GH_TreeRules), ByRef paths As List(Of GH_Path)) As Boolean
      Dim input_masks = New List(Of GH_String)()
      Dim input_paths = New List(Of GH_StructurePath)()

      If Not DA.GetDataList(1, input_masks) Then Return False
      If Not DA.GetDataList(2, input_paths) Then Return False

      masks = New List(Of GH_TreeRules)()
      paths = New List(Of GH_Path)()

      ' Null mask entries are skipped, so masks can end up shorter than the raw input list.
      For i = 0 To input_masks.Count - 1
        If input_masks(i) Is Nothing Then
          Continue For
        End If

        Dim mask_parse_error As String = Nothing
        Dim m = GH_TreeRules.FromString(input_masks(i).Value, mask_parse_error)

        ' A parse message is reported whenever one is produced, even if a rule object came back;
        ' only a null rule ends the read.
        If mask_parse_error IsNot Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], mask_parse_error)
        End If

        If m Is Nothing Then
          ' One unparsable mask aborts the whole read, and SolveInstance does nothing.
          Return False
        End If

        masks.Add(m)
      Next

      ' Null path entries are likewise skipped before pairing.
      For i = 0 To input_paths.Count - 1
        If input_paths(i) Is Nothing Then
          Continue For
        End If

        paths.Add(input_paths(i).Value)
      Next

      Return True
    End Function


    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim masks As List(Of GH_TreeRules) = Nothing
      Dim paths As List(Of GH_Path) = Nothing
      If Not GetMasksAndPaths(DA, masks, paths) Then
        Return
      End If

      ' The count check adds an error message and stops the solve.
      If masks.Count <> paths.Count Then
        ' Both counts are taken after nulls were skipped; three masks, one of them null, against
        ' two paths pass this check.
        AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "Path search/replace requires equal numbers of search masks and paths.")
        Return
      End If


      'Prepare

      DA.DisableGapLogic()

      ' Both trees are used directly through VolatileData, so the output is cleared first and no
      ' data from an earlier solve is carried over.
      Dim InputStructure = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim OutStructure = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      OutStructure.Clear()

      ' Branches are handled once each, in input path order, which sets the order in which items
      ' are appended on the output.
      For i = 0 To InputStructure.PathCount - 1
        Dim path = InputStructure.Path(i)
        Dim branch = InputStructure.Branches(i)
        Dim is_placed = False

        ' Masks are tried in list order and the first match wins; with {0;0;0;?}→{0} and
        ' {0;0;1;?}→{1}, path {0;0;1;2} fails the first and is moved to {1}.
        For p = 0 To masks.Count - 1
          'Not transposing!
          If Not masks(p).Apply(path) Then
            Continue For
          End If

          ' AppendRange adds to any branch already at paths(p), so several matched branches merge,
          ' as C, D and E do under {1} in the help example.
          OutStructure.AppendRange(branch, paths(p))
          is_placed = True
          Exit For
        Next

        ' A branch that matches no mask keeps its original path, which can also merge it with a
        ' branch moved there earlier.
        If is_placed Then
          Continue For
        End If

        OutStructure.AppendRange(branch, path)
      Next
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{BFAAF799-77DC-4f31-9AD8-2F7D1A80AEB0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_FindReplacePath_24x24
      End Get
    End Property
  End Class
End Namespace
