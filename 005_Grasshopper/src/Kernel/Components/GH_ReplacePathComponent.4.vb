' Moves each branch of a data tree to a new path, chosen by the first of several path masks that
' its path satisfies, and leaves branches that match no mask where they were. SolveInstance first
' calls GetMasksAndPaths, which parses the Search texts into GH_TreeRules and collects the Replace
' paths. The two lists are paired by position. SolveInstance then tests every input branch's path
' against the masks in order. A matched branch is appended under the paired replacement path, so
' several branches that map to one path merge into a single branch. The result is written straight
' into the output parameter's volatile data rather than through the data access object.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components
  Public Class GH_ReplacePathComponent
    Inherits GH_Component

#Region " Constructor "
    Public Sub New()
      ' The last two arguments list the component under the Sets category and the Tree
      ' subcategory.
      MyBase.New("Replace Paths", "Replace", "Find & replace paths in a data tree", "Sets", "Tree")
    End Sub
#End Region

#Region " Registration "

    ''' <summary>
    ''' GetMasksAndPaths and SolveInstance read inputs by the indices fixed here: 0 is the tree, 1
    ''' the mask texts and 2 the replacement paths.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data stream to process", GH_ParamAccess.tree)
      ' With nothing connected, Search falls back to the single mask "*", which the help text
      ' describes as a wildcard over any number of indices.
      pManager.AddTextParameter("Search", "S", "Search masks", GH_ParamAccess.list, "*")
      pManager.AddPathParameter("Replace", "R", "Respective replacement paths", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Processed tree data", GH_ParamAccess.tree)
    End Sub

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        ' Builds the help page as HTML. It joins the base description, a qualifier table, worked
        ' merge examples and a breakdown of one sample mask with <BR> tags and newlines.
        Dim sDesc As String = MyBase.HelpDescription & ". This component support Path Masks, which are lines of text that represent allowed and disallowed path indices. Masks can support both single digits, " & Environment.NewLine & "digit ranges, digits groups and wildcards. Masks consists of alternating index qualifiers and index separators. Separators must be commas or semi-colons.<BR><BR>" & Environment.NewLine & "Index qualifiers denote which digits are allowed or disallowed at each index in the path. There are several kinds of qualifiers: <BR><BR>"

        ' Six rows by three columns, with row 0 as the header; the widths 20, 40 and 40 add up to
        ' 100.
        Dim tabIndex As New GH_HtmlTable(6, 3, True)
        tabIndex.Border = 1
        tabIndex.SetAllTextSizes(2)
        tabIndex.ColumnWidth(0) = 20
        tabIndex.ColumnWidth(1) = 40
        tabIndex.ColumnWidth(2) = 40
        tabIndex.Content(0, 0) = "Qualifier"
        tabIndex.Content(0, 1) = "Symbol"
        tabIndex.Content(0, 2) = "Meaning"
        tabIndex.Content(1, 0) = "Wildcard"
        tabIndex.Content(1, 1) = "* (Asterisk)"
        tabIndex.Content(1, 2) = "Represents any amount of allowed digits"
        tabIndex.Content(2, 0) = "Placeholder"
        tabIndex.Content(2, 1) = "? (Question mark)"
        tabIndex.Content(2, 2) = "Represents any single digit"
        tabIndex.Content(3, 0) = "Digit"
        tabIndex.Content(3, 1) = "N (Integer)"
        tabIndex.Content(3, 2) = "Represents a specific single digit"
        tabIndex.Content(4, 0) = "Range"
        tabIndex.Content(4, 1) = "[A-B] (Brackets)"
        tabIndex.Content(4, 2) = "Represents a specific digit range between two extremes."
        tabIndex.Content(5, 0) = "Group"
        tabIndex.Content(5, 1) = "[A,B,C,D] (Brackets)"
        tabIndex.Content(5, 2) = "Represents a specific set of (dis)allowed digits."


        sDesc &= "<font size=2><BR>" & tabIndex.FormatHtml & "</font><BR><BR>" & Environment.NewLine
        sDesc &= "You can prepend equality operators (<, >, <=, >=) to Digit masks." & Environment.NewLine
        sDesc &= "In addition, you can also prepend an exclamation mark to negate the matching. <BR><BR>" & Environment.NewLine
        sDesc &= "For example, let's assume we have a Tree with the following paths: <BR>" & Environment.NewLine
        sDesc &= "A) {0;0;0;0} <BR>" & Environment.NewLine
        sDesc &= "B) {0;0;0;1} <BR>" & Environment.NewLine
        sDesc &= "C) {0;0;1;0} <BR>" & Environment.NewLine
        sDesc &= "D) {0;0;1;1} <BR>" & Environment.NewLine
        sDesc &= "E) {0;0;1;2} <BR><BR>" & Environment.NewLine
        sDesc &= "If we process this tree with the following Mask/Path combo:<BR>" & Environment.NewLine
        sDesc &= "Mask = ""{0:0:1:?}"" <BR>" & Environment.NewLine
        sDesc &= "Path = {0;0;1;0} <BR><BR>" & Environment.NewLine
        sDesc &= "We'll merge branches C, D and E into a single branch with a similar path to C. Or, if we use the following two Mask/Paths combos:<BR>" & Environment.NewLine
        sDesc &= "Mask 1 = ""{0:0:0:?}"" <BR>" & Environment.NewLine
        sDesc &= "Path 1 = {0} <BR>" & Environment.NewLine
        sDesc &= "Mask 2 = ""{0:0:1:?}"" <BR>" & Environment.NewLine
        sDesc &= "Path 2 = {1} <BR><BR>" & Environment.NewLine
        sDesc &= "We'll merge branches A and B into a new branch with path {0}, and branches C, D and E will be merged into a new branch with path {1}. <BR><BR>"
        sDesc &= "Given the following Mask: <BR><BR>" & Environment.NewLine
        sDesc &= "{[0-3];>=4;![0,2,5];?} <BR><BR>" & Environment.NewLine
        sDesc &= "the individual mask elements are explained by:" & Environment.NewLine

        ' Five rows by two columns: one header row, then one row for each element of the sample
        ' mask printed just above.
        Dim tabMask As New GH_HtmlTable(5, 2, True)
        tabMask.Border = 1
        tabMask.SetAllTextSizes(2)
        tabMask.ColumnWidth(0) = 30
        tabMask.ColumnWidth(1) = 70
        tabMask.Content(0, 0) = "Element"
        tabMask.Content(0, 1) = "Meaning"
        tabMask.Content(1, 0) = "[0-3]"
        tabMask.Content(1, 1) = "Any number between and including zero and three."
        tabMask.Content(2, 0) = ">=4"
        tabMask.Content(2, 1) = "Any number larger than or equal to four."
        tabMask.Content(3, 0) = "![0,2,5]"
        tabMask.Content(3, 1) = "Any number not equal to zero, two or five."
        tabMask.Content(4, 0) = "?"
        tabMask.Content(4, 1) = "Any single number"

        sDesc &= "<font size=2><BR>" & tabMask.FormatHtml & "</font><BR><BR>"

        Return sDesc
      End Get
    End Property

#End Region

#Region " Input Methods "
    ''' <summary>
    ''' Both list inputs are read before anything is assigned, so a failed read returns False with
    ''' masks and paths untouched. The Out attributes mark both ByRef arguments as output-only for
    ''' callers in other .NET languages. Null items are skipped in each list on its own, and the
    ''' remaining masks and paths are paired by position.
    ''' </summary>
    Protected Function GetMasksAndPaths(ByVal DA As IGH_DataAccess, <System.Runtime.InteropServices.Out()> ByRef masks As List(Of GH_TreeRules), <System.Runtime.InteropServices.Out()> ByRef paths As List(Of GH_Path)) As Boolean
      Dim localMasks As New List(Of GH_String)()
      If Not DA.GetDataList(1, localMasks) Then Return False
      Dim localPaths As New List(Of GH_StructurePath)()
      If Not DA.GetDataList(2, localPaths) Then Return False

      masks = New List(Of GH_TreeRules)()
      paths = New List(Of GH_Path)()

      For i As Integer = 0 To localMasks.Count - 1
        If localMasks(i) Is Nothing Then Continue For
        Dim errMsg As String = Nothing
        Dim mask As GH_TreeRules = GH_TreeRules.FromString(localMasks(i).Value, errMsg)
        ' A message from FromString becomes an error message whether or not a mask came back. Only
        ' a Nothing mask ends the method with False, and the masks parsed before it are then not
        ' used by SolveInstance.
        If errMsg IsNot Nothing Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, errMsg)
        If mask Is Nothing Then Return False
        masks.Add(mask)
      Next

      For i As Integer = 0 To localPaths.Count - 1
        If localPaths(i) Is Nothing Then Continue For
        paths.Add(localPaths(i).Value)
      Next

      Return True
    End Function
#End Region

#Region " Solution Methods "

    ''' <summary>
    ''' Example: one mask accepts {0;0;0;n} paths and is paired with {0}; a second accepts {0;0;1;n}
    ''' and is paired with {1}. Branch {0;0;1;2} fails the first mask, matches the second and lands
    ''' under {1}, while a branch {1;0} matches neither and keeps its own path.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      'Get incoming data
      Dim masks As List(Of GH_TreeRules) = Nothing
      Dim paths As List(Of GH_Path) = Nothing
      If Not GetMasksAndPaths(DA, masks, paths) Then Exit Sub

      ' This is reported as an error and stops the solve.
      If masks.Count <> paths.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Path search/replace requires equal numbers of search masks and paths.")
        Exit Sub
      End If

      DA.DisableGapLogic()
      ' Input and output are taken from the parameters' volatile data directly. Branches are
      ' walked by index, so Path(bid) and Branches(bid) always refer to the same branch.
      Dim initTree As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim resultTree As GH_Structure(Of IGH_Goo) = CType(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))
      ' Clearing first ensures the output holds only the branches appended during this solve.
      resultTree.Clear()

      For bid As Integer = 0 To initTree.PathCount - 1
        Dim p As GH_Path = initTree.Path(bid)
        Dim b As List(Of IGH_Goo) = initTree.Branches.Item(bid)

        Dim replaced As Boolean = False
        ' Masks are tried in input order, and Exit For stops at the first match, so when two masks
        ' accept the same path the earlier one decides where the branch goes.
        For m As Integer = 0 To masks.Count - 1
          If masks(m).Apply(p) Then
            ' AppendRange adds to any branch already stored at that path, which is how several
            ' source branches merge into one.
            resultTree.AppendRange(b, paths(m))
            replaced = True
            Exit For
          End If
        Next

        ' A branch that no mask accepts is copied under its original path.
        If (Not replaced) Then
          resultTree.AppendRange(b, p)
        End If
      Next
    End Sub

#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_FindReplacePath_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{BFAAF799-77DC-4f31-9AD8-2F7D1A80AEB0}")
      End Get
    End Property
#End Region

  End Class
End Namespace
