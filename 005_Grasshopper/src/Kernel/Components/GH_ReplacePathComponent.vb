' Remaps the paths of a data tree. Each branch is filed under the replacement path paired with the
' first search mask its path satisfies, or under its own path when no mask applies.
' GetMasksAndPaths turns the Search texts into GH_TreeRules and gathers the Replace paths.
' SolveInstance refuses to run unless the two lists end up the same length. Branches sent to one
' path are appended under it one after another and so merge, and the result is built in the output
' parameter's volatile data after it has been cleared.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Summary of GH_ReplacePathComponent
  ''' </summary>
  Public Class GH_ReplacePathComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_ReplacePathComponent class.
    ''' </summary>
    Public Sub New()
      ' Name, nickname and description come first, then the Sets category and Tree subcategory the
      ' component is listed under.
      MyBase.New("Replace Paths", "Replace", "Find & replace paths in a data tree", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      ' Input 0 is the tree, 1 the mask texts and 2 the replacement paths; GetMasksAndPaths and
      ' SolveInstance read them by these indices.
      pManager.AddGenericParameter("Data", "D", "Data stream to process", GH_ParamAccess.tree)
      ' If nothing is connected, the search list falls back to one "*" mask.
      pManager.AddTextParameter("Search", "S", "Search masks", GH_ParamAccess.list, "*")
      pManager.AddPathParameter("Replace", "R", "Respective replacement paths", GH_ParamAccess.list)
    End Sub


    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Processed tree data", GH_ParamAccess.tree)
    End Sub

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        ' Returns the base description extended into an HTML help page with a qualifier table,
        ' worked merge examples and a breakdown of one sample mask, joined by <BR> tags and
        ' newlines.
        Dim description As String = MyBase.HelpDescription & ". This component support Path Masks, which are lines of text that represent allowed and disallowed path indices. Masks can support both single digits, " & Environment.NewLine & "digit ranges, digits groups and wildcards. Masks consists of alternating index qualifiers and index separators. Separators must be commas or semi-colons.<BR><BR>" & Environment.NewLine & "Index qualifiers denote which digits are allowed or disallowed at each index in the path. There are several kinds of qualifiers: <BR><BR>"

        ' A header row plus five qualifier rows, in three columns whose widths total 100.
        Dim tbl_qualifiers As New GH_HtmlTable(6, 3, True)
        tbl_qualifiers.Border = 1
        tbl_qualifiers.SetAllTextSizes(2)
        tbl_qualifiers.ColumnWidth(0) = 20
        tbl_qualifiers.ColumnWidth(1) = 40
        tbl_qualifiers.ColumnWidth(2) = 40
        tbl_qualifiers.Content(0, 0) = "Qualifier"
        tbl_qualifiers.Content(0, 1) = "Symbol"
        tbl_qualifiers.Content(0, 2) = "Meaning"
        tbl_qualifiers.Content(1, 0) = "Wildcard"
        tbl_qualifiers.Content(1, 1) = "* (Asterisk)"
        tbl_qualifiers.Content(1, 2) = "Represents any amount of allowed digits"
        tbl_qualifiers.Content(2, 0) = "Placeholder"
        tbl_qualifiers.Content(2, 1) = "? (Question mark)"
        tbl_qualifiers.Content(2, 2) = "Represents any single digit"
        tbl_qualifiers.Content(3, 0) = "Digit"
        tbl_qualifiers.Content(3, 1) = "N (Integer)"
        tbl_qualifiers.Content(3, 2) = "Represents a specific single digit"
        tbl_qualifiers.Content(4, 0) = "Range"
        tbl_qualifiers.Content(4, 1) = "[A-B] (Brackets)"
        tbl_qualifiers.Content(4, 2) = "Represents a specific digit range between two extremes."
        tbl_qualifiers.Content(5, 0) = "Group"
        tbl_qualifiers.Content(5, 1) = "[A,B,C,D] (Brackets)"
        tbl_qualifiers.Content(5, 2) = "Represents a specific set of (dis)allowed digits."

        ' A single concatenation holds the operator and negation notes and the worked examples
        ' placed between the two tables.
        description &= "<font size=2><BR>" & tbl_qualifiers.FormatHtml() & "</font><BR><BR>" & Environment.NewLine & "You can prepend equality operators (<, >, <=, >=) to Digit masks." & Environment.NewLine & "In addition, you can also prepend an exclamation mark to negate the matching. <BR><BR>" & Environment.NewLine & "For example, let's assume we have a Tree with the following paths: <BR>" & Environment.NewLine & "A) {0;0;0;0} <BR>" & Environment.NewLine & "B) {0;0;0;1} <BR>" & Environment.NewLine & "C) {0;0;1;0} <BR>" & Environment.NewLine & "D) {0;0;1;1} <BR>" & Environment.NewLine & "E) {0;0;1;2} <BR><BR>" & Environment.NewLine & "If we process this tree with the following Mask/Path combo:<BR>" & Environment.NewLine & "Mask = ""{0:0:1:?}"" <BR>" & Environment.NewLine & "Path = {0;0;1;0} <BR><BR>" & Environment.NewLine & "We'll merge branches C, D and E into a single branch with a similar path to C. Or, if we use the following two Mask/Paths combos:<BR>" & Environment.NewLine & "Mask 1 = ""{0:0:0:?}"" <BR>" & Environment.NewLine & "Path 1 = {0} <BR>" & Environment.NewLine & "Mask 2 = ""{0:0:1:?}"" <BR>" & Environment.NewLine & "Path 2 = {1} <BR><BR>" & Environment.NewLine & "We'll merge branches A and B into a new branch with path {0}, and branches C, D and E will be merged into a new branch with path {1}. <BR><BR>Given the following Mask: <BR><BR>" & Environment.NewLine & "{[0-3];>=4;![0,2,5];?} <BR><BR>" & Environment.NewLine & "the individual mask elements are explained by:" & Environment.NewLine

        ' One header row and one row for each of the four elements of the sample mask.
        Dim tbl_mask_elem As New GH_HtmlTable(5, 2, True)
        tbl_mask_elem.Border = 1
        tbl_mask_elem.SetAllTextSizes(2)
        tbl_mask_elem.ColumnWidth(0) = 30
        tbl_mask_elem.ColumnWidth(1) = 70
        tbl_mask_elem.Content(0, 0) = "Element"
        tbl_mask_elem.Content(0, 1) = "Meaning"
        tbl_mask_elem.Content(1, 0) = "[0-3]"
        tbl_mask_elem.Content(1, 1) = "Any number between and including zero and three."
        tbl_mask_elem.Content(2, 0) = ">=4"
        tbl_mask_elem.Content(2, 1) = "Any number larger than or equal to four."
        tbl_mask_elem.Content(3, 0) = "![0,2,5]"
        tbl_mask_elem.Content(3, 1) = "Any number not equal to zero, two or five."
        tbl_mask_elem.Content(4, 0) = "?"
        tbl_mask_elem.Content(4, 1) = "Any single number"

        description &= "<font size=2><BR>" & tbl_mask_elem.FormatHtml() & "</font><BR><BR>"
        Return description
      End Get
    End Property

    ''' <summary>
    ''' Collects the search masks and replacement paths from the inputs.
    ''' </summary>
    Protected Function GetMasksAndPaths(DA As IGH_DataAccess, ByRef masks As List(Of GH_TreeRules), ByRef paths As List(Of GH_Path)) As Boolean
      ' Nothing is assigned until both lists have been read, so if either read fails the method
      ' returns False with masks and paths left as the caller passed them. Null items are dropped
      ' from each list independently, and the remaining masks and paths are paired by position.
      Dim src_masks As New List(Of GH_String)
      If Not DA.GetDataList(1, src_masks) Then Return False

      Dim dst_paths As New List(Of GH_StructurePath)
      If Not DA.GetDataList(2, dst_paths) Then Return False

      masks = New List(Of GH_TreeRules)()
      paths = New List(Of GH_Path)()

      For i = 0 To src_masks.Count - 1
        Dim src = src_masks(i)
        If src Is Nothing Then Continue For

        Dim err As String = Nothing
        Dim mask = GH_TreeRules.FromString(src.Value, err)
        ' Parser messages are raised as errors even when a mask object is returned. Only a Nothing
        ' result aborts, returning False and abandoning the masks parsed so far.
        If err IsNot Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, err)
        End If

        If mask Is Nothing Then
          Return False
        End If

        masks.Add(mask)
      Next

      For i = 0 To dst_paths.Count - 1
        Dim path = dst_paths(i)
        If path Is Nothing Then Continue For

        paths.Add(path.Value)
      Next

      Return True
    End Function

    ''' <summary>
    ''' Example: a mask that accepts any {0;0;1;n} path, paired with {0;0;1;0}, merges branches
    ''' {0;0;1;0}, {0;0;1;1} and {0;0;1;2} into one branch at {0;0;1;0}. A branch {0;0;0;0} fails
    ''' the mask and keeps its path.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim masks As List(Of GH_TreeRules) = Nothing
      Dim paths As List(Of GH_Path) = Nothing
      If Not GetMasksAndPaths(DA, masks, paths) Then Return

      ' Masks and paths are matched by index, so unequal counts stop the solve with an error and
      ' no output is produced.
      If masks.Count <> paths.Count Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Path search/replace requires equal numbers of search masks and paths.")
        Return
      End If

      DA.DisableGapLogic()
      ' The tree is read from, and written to, the parameters' volatile data directly rather than
      ' through DA.
      Dim source As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      Dim output As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData
      ' Clearing first ensures the output contains only the branches appended during this solve.
      output.Clear()

      For i = 0 To source.PathCount - 1
        Dim path As GH_Path = source.Path(i)
        Dim branch As List(Of IGH_Goo) = source.Branches(i)

        Dim replaced = False
        ' The first mask that accepts the path wins, and later masks are not tested for this
        ' branch.
        For m = 0 To masks.Count - 1
          If masks(m).Apply(path) Then
            ' Appending onto a path that already exists extends that branch, which is what merges
            ' several sources.
            output.AppendRange(branch, paths(m))
            replaced = True
            Exit For
          End If
        Next

        ' A branch that no mask accepts passes through unchanged under its old path.
        If Not replaced Then output.AppendRange(branch, path)
      Next
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_FindReplacePath_24x24
      End Get
    End Property


    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{BFAAF799-77DC-4f31-9AD8-2F7D1A80AEB0}")
      End Get
    End Property

  End Class
End Namespace
