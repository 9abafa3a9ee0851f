' Rebuilds the input tree branch by branch. A branch moves to a new path when its path matches one
' of the search masks, and keeps its own path otherwise. Masks and replacement paths arrive as two
' parallel lists: GetMasksAndPaths parses the mask strings into patterns and collects the paths,
' and SolveInstance requires both lists to have equal length before pairing them by index. The
' first matching mask wins. Branches sent to the same path are appended together, which merges
' them. HelpDescription explains the mask syntax with an HTML table and examples.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Kernel.Components

  Public Class EH_ReplacePathComponent : Inherits EH_Component

#Region " Constructors "

    Public Sub New()
      MyBase.New("Replace Branches", _
                 "Replace", _
                 "Find/Replace branch paths on a tree structure", _
                 "Logic", _
                 "Tree")
    End Sub

#End Region

#Region " Registration "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
      pManager.Register_GenericParam("Data", "D", "Data stream to process", False)
      ' The default search mask is the wildcard "*".
      pManager.Register_StringParam("Search", "S", "Search masks", "*", True)
      pManager.Register_PathParam("Replace", "R", "Respective replacement paths", True)
      ' Tree access gives SolveInstance the whole data tree at once. Masks and paths are fetched
      ' as lists with GetDataList.
      pManager(0).Access = EH_ParamAccess.tree
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
      pManager.Register_GenericParam("Data", "D", "Processed tree data")
    End Sub
#End Region

#Region " Methods "
#Region " Help "
    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        ' The base description is extended with the mask syntax. The text is HTML, and <BR> tags
        ' mark the line breaks.
        Dim sHelp As String = MyBase.HelpDescription &
                              ". This component support Path Masks, which are lines of text that represent allowed and disallowed path indices. " &
                              "Masks can support both single digits, " + ASSERT_Util.lf + "digit ranges and wildcards. " &
                              "Masks consists of alternating index qualifiers and index separators. " &
                              "Separators can be colons, semi-colons, commas, " + ASSERT_Util.lf + "vertical bars or spaces. " &
                              "I'll be using colons in this help-topic. <BR><BR>" + ASSERT_Util.lf &
                              "Index qualifiers denote which digits are allowed or disallowed at each index in the path. " &
                              "There are several kinds of qualifiers: <BR><BR>"

        ' The table has 5 rows and 3 columns: a header row and one row for each of the four
        ' qualifier kinds.
        Dim mytable As EH_HtmlTable = New EH_HtmlTable(5, 3, True)
        mytable.Border = 1
        mytable.SetAllTextSizes(2)
        mytable.ColumnWidth(0) = 20
        mytable.ColumnWidth(1) = 40
        mytable.ColumnWidth(2) = 40
        mytable.Content(0, 0) = "Qualifier"
        mytable.Content(0, 1) = "Symbol"
        mytable.Content(0, 2) = "Meaning"

        mytable.Content(1, 0) = "Wildcard"
        mytable.Content(1, 1) = "* (Asterisk)"
        mytable.Content(1, 2) = "Represents any amount of allowed digits"

        mytable.Content(2, 0) = "Placeholder"
        mytable.Content(2, 1) = "? (Question mark)"
        mytable.Content(2, 2) = "Represents any single digit"

        mytable.Content(3, 0) = "Digit"
        mytable.Content(3, 1) = "N (Integer)"
        mytable.Content(3, 2) = "Represents a specific single digit"

        mytable.Content(4, 0) = "Range"
        mytable.Content(4, 1) = "[A-B] (Brackets)"
        mytable.Content(4, 2) = "Represents a specific digit range between two extremes."

        ' The table's HTML is wrapped in font tags and followed by worked examples in which
        ' several branches are merged under one replacement path.
        sHelp &= "<font size=2><BR>" &
                 mytable.FormatHtml() &
                 "</font><BR><BR>" + ASSERT_Util.lf &
                 "In addition, you can prepend an exclamation mark to digits to negate the matching. <BR><BR>" + ASSERT_Util.lf &
                 "For example, let's assume we have a Tree with the following paths: <BR>" + ASSERT_Util.lf &
                 "A) {0;0;0;0} <BR>" + ASSERT_Util.lf &
                 "B) {0;0;0;1} <BR>" + ASSERT_Util.lf &
                 "C) {0;0;1;0} <BR>" + ASSERT_Util.lf &
                 "D) {0;0;1;1} <BR>" + ASSERT_Util.lf &
                 "E) {0;0;1;2} <BR><BR>" + ASSERT_Util.lf &
                 "If we process this tree with the following Mask/Path combo:<BR>" + ASSERT_Util.lf &
                 "Mask = ""0:0:1:?"" <BR>" + ASSERT_Util.lf &
                 "Path = {0;0;1;0} <BR><BR>" + ASSERT_Util.lf &
                 "We'll merge branches C, D and E into a single branch with a similar path to C. Or, if we use the following two Mask/Paths combos:<BR>" + ASSERT_Util.lf &
                 "Mask 1 = ""0:0:0:?"" <BR>" + ASSERT_Util.lf &
                 "Path 1 = {0} <BR>" + ASSERT_Util.lf &
                 "Mask 2 = ""0:0:1:?"" <BR>" + ASSERT_Util.lf &
                 "Path 2 = {1} <BR><BR>" + ASSERT_Util.lf &
                 "We'll merge branches A and B into a new branch with path {0}, " &
                 "and branches C, D and E will be merged into a new branch with path {1}."


        Return sHelp
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Reads the search strings and replacement paths, parses each non-null string into an
    ''' EH_Pattern, and takes the path value of each non-null structure path. If either input can't
    ''' be read, it returns False before the ByRef lists are assigned. If a mask fails to parse, it
    ''' adds an error carrying the parser's message and returns False with only part of the masks
    ''' collected.
    ''' </summary>
    Protected Function GetMasksAndPaths(ByVal DA As IEH_DataAccess,
                                      ByRef masks As List(Of EH_Pattern),
                                      ByRef paths As List(Of EH_Path)) As Boolean

      '-- get the input masks and paths
      Dim inm As New List(Of EH_String)
      If Not DA.GetDataList(Of EH_String)(1, inm) Then Return False
      Dim inp As New List(Of EH_StructurePath)
      If Not DA.GetDataList(Of EH_StructurePath)(2, inp) Then Return False

      masks = New List(Of EH_Pattern)
      paths = New List(Of EH_Path)

      ' Null entries are skipped in each list on its own, which can shift the pairing. With masks
      ' [A, Nothing, B] and paths [P, Q], the mask list becomes [A, B], so B is paired with Q.
      For i As Integer = 0 To inm.Count - 1
        If inm(i) Is Nothing Then
          Continue For
        Else
          Dim pattern As New EH_Pattern
          Dim [error] As String = Nothing
          ' FromString reports its failure text through [error]. The first mask that doesn't parse
          ' ends the whole read.
          If Not pattern.FromString(inm(i).Value, [error]) Then
            AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Search mask was not valid: " & [error])
            Return False
          Else
            masks.Add(pattern)
          End If
        End If
      Next

      For i As Integer = 0 To inp.Count - 1
        If inp(i) Is Nothing Then
          Continue For
        Else
          ' The structure path's value is cast to a plain EH_Path so it can serve directly as an
          ' AppendRange target.
          paths.Add(CType(inp(i).Value, EH_Path))
        End If
      Next

      Return True
    End Function


    Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
      Dim ms As List(Of EH_Pattern) = Nothing
      Dim ps As List(Of EH_Path) = Nothing
      ' If reading fails, the solve stops before the output tree is cleared or filled.
      If Not GetMasksAndPaths(DA, ms, ps) Then Exit Sub
      ' This adds an error message and stops the solve.
      If ms.Count <> ps.Count Then
        AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Path search/replace requires equal numbers of search masks and paths.")
        Exit Sub
      End If

      '-- Start processing
      DA.DisableGapLogic()

      ' Both trees are the parameters' volatile data, so the output is filled directly instead of
      ' through DA.
      Dim old_tree As EH_Structure(Of IEH_Goo) = Params.Input(0).VolatileData
      Dim new_tree As EH_Structure(Of IEH_Goo) = Params.Output(0).VolatileData

      '-- Then process the contents
      new_tree.Clear()

      ' The flag records whether any mask took the current branch, so an unmatched branch falls
      ' through and keeps its own path.
      Dim replaced As Boolean
      For i As Integer = 0 To old_tree.PathCount - 1
        Dim path As EH_Path = old_tree.Path(i)
        Dim branch As List(Of IEH_Goo) = CType(old_tree.Branches(i), List(Of IEH_Goo))

        '-- Go over the masks and see if it matches one
        replaced = False
        ' Masks are tried in input order, and the loop stops at the first match, so an earlier
        ' mask takes priority. For example, with "0:0:0:?" paired with {0} and "0:0:1:?" paired
        ' with {1}, the path {0;0;1;2} fails the first mask and is appended to {1}.
        For m As Integer = 0 To ms.Count - 1

          '-- Do Search/Replace if we have a match
          If path = ms(m) Then

            ' AppendRange adds to whatever the target branch already holds. Several matched
            ' branches sent to one path therefore merge in the order the input paths are visited.
            new_tree.AppendRange(branch, ps(m))

            '-- flag as replaced and exit inner loop
            replaced = True
            Exit For

          End If
        Next

        If Not replaced Then
          ' An unmatched branch keeps its path. If a replacement has already targeted that same
          ' path, the items end up together in one branch.
          new_tree.AppendRange(branch, path)
        End If
      Next

    End Sub
#End Region


#Region " Properties "

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{BFAAF799-77DC-4f31-9AD8-2F7D1A80AEB0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Custom_24x24_FindReplacePath
      End Get
    End Property
#End Region

  End Class

End Namespace
