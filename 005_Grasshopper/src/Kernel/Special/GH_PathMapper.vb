' A floating data-tree parameter that rewrites the paths and item indices of incoming data using
' an ordered list of source/target mask pairs. When the list is empty, collection falls back to
' the base pass-through; otherwise every non-empty source tree is run through every pair into this
' parameter's own tree. The preset Create*Mapping methods derive one placeholder mask per distinct
' path length found in the sources and replace the whole list, and the menu handlers wrap them
' with an undo record and a solution expiry. The list is saved as a count plus indexed "source"
' and "target" strings in a "lexers" chunk, and the canvas attributes and editor dialog read and
' replace that same list.
Imports System
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports System.Text

Namespace Grasshopper.Kernel.Special

  Public Class GH_PathMapper
    Inherits GH_Param(Of IGH_Goo)

    ''' <summary>
    ''' Ordered source→target pairs. The Lexers property exposes this same list object, so the
    ''' editor, the attributes and the persistence code all work on it directly. Its count also
    ''' decides whether collection maps data at all.
    ''' </summary>
    Private _Lexers As List(Of GH_LexerCombo)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Path Mapper", "Path Mapper", "Perform lexical operations on data trees.", "Sets", "Tree"))
      Me._Lexers = New List(Of GH_LexerCombo)
      Access = GH_ParamAccess.tree
      ' Collection sets Optional to True again on every run.
      Me.Optional = True
    End Sub
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_PathMapperAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As IGH_Goo
      ' New items are plain object wrappers, so any goo type can pass through unchanged.
      Return New GH_ObjectWrapper()
    End Function
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_PathLexer_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{F9B89A46-BC5D-4f7a-9A6F-134F93AC3AF9}")
      End Get
    End Property

    Public ReadOnly Property Lexers As List(Of GH_LexerCombo)
      Get
        Return Me._Lexers
      End Get
    End Property

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        ' The tooltip-style description is the list of mappings, or Nothing when there are none.
        Return Me.VolatileDataDescription()
      End Get
    End Property
    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' Builds the help page from an introduction, three example tables and a remark about the extra
    ''' target placeholders, then formats it through GH_HtmlFormatter.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim s As String = Me.Description & " "
      s &= "Lexical operations are logical mappings between data paths and indices which " &
           "are defined by textual (lexical) masks and patterns. For example, you could define " &
           "a lexical rule like ""Take the original path but ignore the last index"" using the English " &
           "language. This would be very readable to human beings, but not so for computers. Since " &
           "we're the intelligent ones, it's only fair that we adapt. <BR><BR>" &
           Environment.NewLine &
           "Lexical rules must adhere to very specific syntax restrictions:<BR>" &
           Environment.NewLine &
           "<ol>" &
           Environment.NewLine &
           "<li>The mask must contain one (and only one) path segment.</li>" &
           Environment.NewLine &
           "<li>The path segment must consist of <i>at least</i> one element.</li>" &
           Environment.NewLine &
           "<li>The mask can contain at most one item segment.</li>" &
           Environment.NewLine &
           "<li>The item segment must consist of <i>exactly</i> one element.</li>" &
           Environment.NewLine &
           "<li>The path segment items must be semi-colon separated.</li>" &
           Environment.NewLine &
           "<li>The path segment items must be encapsulated with curly brackets.</li>" &
           Environment.NewLine &
           "<li>The item segment must be encapsulated with round brackets.</li>" &
           Environment.NewLine &
           "<li>Any placeholder variables may only be defined once.</li>" &
           Environment.NewLine &
           "</ol>" &
           Environment.NewLine &
           Environment.NewLine &
           "Furthermore, whether or not a Lexical Mask is considered valid depends on where it " &
           "is used. If the mask is used to create a lexical pattern, (i.e. a source mask), you " &
           "are only allowed to use placeholders for path and item indices. If however the mask is " &
           "used to mutate a lexical pattern, (i.e. a target mask) then every element can be " &
           "written in the form of a constant number, a placeholder or an expression.<BR><BR>" &
           Environment.NewLine &
           "The following are all valid source masks:<BR>" &
           Environment.NewLine
      Dim t1 As New GH_HtmlTable(4, 1, True)
      t1(0)(0) = "Valid Source Masks"
      t1(1)(0) = "{A}"
      t1(2)(0) = "{A;B}(i)"
      t1(3)(0) = "{first;second}(index)"
      s &= t1.FormatHtml() & "<BR></BR>" & Environment.NewLine &
           "In the table above, ""A"", ""B"", ""i"", ""first"", ""second"" and ""index"" are all " &
           "<i>placeholders</i>. Placeholders are names we define when writing the pattern. " &
           "Placeholder names must adhere to the same rules as variable names in Grasshopper " &
           "expressions. When an item segment is omitted (such as in the first example), all the " &
           "items in the respective branches are appended to the output.<BR><BR>" & Environment.NewLine
      Dim t2 As New GH_HtmlTable(4, 1, True)
      t2(0)(0) = "Invalid Source Masks"
      t2(1)(0) = "{}(i)"
      t2(2)(0) = "{A;}(i)"
      t2(3)(0) = "{first;second}{i}"
      s &= t2.FormatHtml() & "<BR><BR>" & Environment.NewLine &
           "The first mask is invalid because is does not define any path elements, the second " &
           "mask is invalid because if has a rogue semi-colon and the third mask is invalid " &
           "because it uses curly brackets fo the item segment instead of parenthesis.<BR><BR>" &
           Environment.NewLine &
           "Target Masks are more flexible, since they are evaluated rather than declarative. " &
           "Given the above three valid Source Masks, these would all be valid Target Masks:<BR>" &
           Environment.NewLine
      Dim t3 As New GH_HtmlTable(4, 1, True)
      t3(0)(0) = "Target Masks"
      t3(1)(0) = "{0}"
      t3(2)(0) = "{i}(B)"
      t3(3)(0) = "{10*first+second}(index)"
      s &= t3.FormatHtml() & "<BR><BR>" & Environment.NewLine &
           "When used in conjunction, the first Source and the first Target mask will collect " &
           "all branches in a data tree which have only a single index and flatten them into a " &
           "single branch with path {0}.<BR><BR>" &
           "The second Source and Target masks combine two operations, namely stripping the " &
           "first part of the path (""A"" is not present in the Target mask, thus it disappears), " &
           "<i>and</i> inverting the item and path indices. This mask combination will 'flip' a " &
           "data matrix along the diagonal.<BR><BR>"
      Dim formatter As New GH_HtmlFormatter(Me, Me.Name, s)
      formatter.AddRemark("There are additional placeholders available for target masks which allow " &
                    "you to track your overall progress in the data tree iteration.<BR>" &
                    Environment.NewLine &
                    "The ""path_index"" placeholder is an integer which is incremented for every new " &
                    "data tree branch that gets loaded. For example the ""{path_index}"" target mask " &
                    "would simplify all branches in the entire tree, while keeping all branches separate.<BR>" &
                    "The ""path_count"" placeholder represents the total number of branches in the current " &
                    "tree.<BR>" & Environment.NewLine &
                    "The ""item_count"" placeholder represents the total number of items in the current branch.",
                    GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return formatter.HtmlFormat()
    End Function

    ''' <summary>
    ''' Merges the paths of all sources into one list without duplicates, sorted by GH_Path ordering
    ''' through the SortedList keys. It reads the volatile data the sources already hold and
    ''' triggers no collection, so it returns an empty list when no sources are connected or none
    ''' has data yet.
    ''' </summary>
    Private Function GetSourcePaths() As List(Of GH_Path)
      Dim srtPaths As New SortedList(Of GH_Path, Boolean)
      For Each src As IGH_Param In Me.Sources
        For Each p As GH_Path In src.VolatileData.Paths
          If Not srtPaths.ContainsKey(p) Then
            srtPaths.Add(p, True)
          End If
        Next
      Next
      Return New List(Of GH_Path)(srtPaths.Keys)
    End Function

    ''' <summary>
    ''' Returns one mask per distinct path length, in the order those lengths first appear among the
    ''' sorted source paths. For example, source paths of lengths 2, 2 and 3 yield two masks, one
    ''' with two placeholders and one with three. It returns an empty list when there are no source
    ''' paths.
    ''' </summary>
    Private Function GetInputMapping(ByVal includeItemIndices As Boolean) As List(Of String)
      Dim masks As New List(Of String)
      Dim samples As List(Of GH_Path) = Me.GetSourcePaths()
      If samples.Count = 0 Then Return masks

      Dim pn As New GH_StringPattern("ABCDEFGHJKLMNOPQRSTUVWXYZ", 3)
      Dim filtered As New List(Of Integer)

      For Each s As GH_Path In samples
        If Not filtered.Contains(s.Length) Then
          filtered.Add(s.Length)
          ' Restarts the name pattern, so every mask begins numbering its placeholders from the
          ' same first name.
          pn.Reset()

          Dim names As New List(Of String)
          For i As Integer = 1 To s.Length
            names.Add(pn.[Next]())
          Next
          Dim mask As String = "{" & String.Join(";", names) & "}"
          ' Every caller in this file passes False and adds its own item segment where one is
          ' needed.
          If includeItemIndices Then mask &= "(i)"

          masks.Add(mask)
        End If
      Next

      Return masks
    End Function
    ''' <summary>
    ''' Identity mapping: each mask is both source and target, so paths come out unchanged. Clearing
    ''' first means that with no source data the list stays empty and collection passes data through
    ''' unchanged.
    ''' </summary>
    Public Sub CreateDefaultMapping()
      Lexers.Clear()
      Dim masks As List(Of String) = Me.GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each mask As String In masks
        Lexers.Add(New GH_LexerCombo(mask, mask))
      Next
    End Sub
    ''' <summary>
    ''' Every path of every length is sent to {0}. With no item segment, all items of the matched
    ''' branches are appended into that single branch.
    ''' </summary>
    Public Sub CreateFlattenMapping()
      Lexers.Clear()
      Dim masks As List(Of String) = Me.GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each mask As String In masks
        Lexers.Add(New GH_LexerCombo(mask, "{0}"))
      Next
    End Sub
    ''' <summary>
    ''' Graft: for "{A;B}" the source is "{A;B}(i)" and the target "{A;B;i}", so each item moves to
    ''' its own branch with its old index appended. Replace touches only the end, because the
    ''' generated masks contain exactly one closing brace.
    ''' </summary>
    Public Sub CreateGraftMapping()
      Lexers.Clear()
      Dim masks As List(Of String) = Me.GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each mask As String In masks
        Lexers.Add(New GH_LexerCombo(mask & "(i)", mask.Replace("}", ";i}")))
      Next
    End Sub
    ''' <summary>
    ''' Reverse: the item index becomes item_count - 1 - i. For a branch with 4 items, index 0 maps
    ''' to 3 and index 3 maps to 0.
    ''' </summary>
    Public Sub CreateReverseMapping()
      Lexers.Clear()
      Dim masks As List(Of String) = Me.GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each mask As String In masks
        Lexers.Add(New GH_LexerCombo(mask & "(i)", mask & "(item_count - 1 - i)"))
      Next
    End Sub
    ''' <summary>
    ''' Every branch goes to a single-element path taken from the running path_index placeholder.
    ''' </summary>
    Public Sub CreateRenumberMapping()
      Lexers.Clear()
      Dim masks As List(Of String) = Me.GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each mask As String In masks
        Lexers.Add(New GH_LexerCombo(mask, "{path_index}"))
      Next
    End Sub
    ''' <summary>
    ''' Trim: "{A;B;C}" is stripped to "A;B;C", split, shortened by one and rejoined as "{A;B}".
    ''' Masks for single-element paths are skipped, so those branches get no pair. If every source
    ''' path has length 1, the list ends up empty and collection passes the data through unchanged.
    ''' </summary>
    Public Sub CreateTrimMapping()
      Lexers.Clear()
      Dim masks As List(Of String) = Me.GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each mask As String In masks
        Dim temp As String = mask
        temp = temp.Replace("{", String.Empty)
        temp = temp.Replace("}", String.Empty)
        Dim segments() As String = temp.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        If (segments.Length < 2) Then Continue For
        Array.Resize(segments, segments.Length - 1)
        temp = "{" & String.Join(";", segments) & "}"
        Lexers.Add(New GH_LexerCombo(mask, temp))
      Next
    End Sub

    Protected Overrides Sub CollectVolatileData_FromSources()
      Me.Optional = True
      ' With no pairs, this parameter behaves like a plain pass-through parameter.
      If (Me.Lexers.Count = 0) Then
        MyBase.CollectVolatileData_FromSources()
        Return
      End If
      ' Clears the output first, because the loop below only adds to it.
      Me.VolatileData.Clear()
      For Each src As IGH_Param In Me.Sources
        ' Collects upstream data first, so the mapping reads current source data.
        If (src.Phase < GH_SolutionPhase.Collected) Then src.CollectData()
        If Not src.VolatileData.IsEmpty Then
          ' Each pair is applied, in list order, to the full tree of each non-empty source, and
          ' every result is written into this parameter's own data tree.
          For Each lexer As GH_LexerCombo In Me.Lexers
            GH_Lexer.PerformLexicalReplace(Of IGH_Goo)(lexer.Source, lexer.Target, src.VolatileData, MyBase.m_data)
          Next lexer
        End If
      Next src
      ' The phase is set here by hand, because the base collection method is not called on this
      ' path.
      MyBase.Phase = GH_SolutionPhase.Collected
    End Sub

    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean
      Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "Mapping Editor...", AddressOf Me.Menu_MappingEditorClicked)
      item.ToolTipText = "Open the mapping editor"
      item.Font = GH_FontServer.NewFont(item.Font, FontStyle.Bold)

      ' The presets need at least one source path to produce masks, so their menu items are
      ' disabled when the current source data has none.
      Dim hasData As Boolean = Me.GetSourcePaths.Count > 0

      Dim itemA As ToolStripMenuItem = Menu_AppendItem(menu, "Create Null Mapping", AddressOf Me.Menu_CreateDefaultClicked, hasData)
      Dim itemB As ToolStripMenuItem = Menu_AppendItem(menu, "Create Flatten Mapping", AddressOf Me.Menu_CreateFlattenClicked, hasData)
      Dim itemC As ToolStripMenuItem = Menu_AppendItem(menu, "Create Graft Mapping", AddressOf Me.Menu_CreateGraftClicked, hasData)
      Dim itemD As ToolStripMenuItem = Menu_AppendItem(menu, "Create Trim Mapping", AddressOf Me.Menu_CreateTrimClicked, hasData)
      Dim itemE As ToolStripMenuItem = Menu_AppendItem(menu, "Create Reverse Mapping", AddressOf Me.Menu_CreateReverseClicked, hasData)
      Dim itemF As ToolStripMenuItem = Menu_AppendItem(menu, "Create Renumber Mapping", AddressOf Me.Menu_CreateRenumberClicked, hasData)
      itemA.ToolTipText = "Create a mapping which doesn't change the tree"
      itemB.ToolTipText = "Create a mapping which flattens the entire tree"
      itemC.ToolTipText = "Create a mapping which grafts all the items in the tree"
      itemD.ToolTipText = "Create a mapping which trims the last elements in all paths"
      itemE.ToolTipText = "Create a mapping which reverses the item order in all branches"
      itemF.ToolTipText = "Create a mapping which renumbers all branches"

      GH_DocumentObject.Menu_AppendSeparator(menu)

      Me.Menu_AppendEnableItem(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Me.Menu_AppendRuntimeMessages(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Me.Menu_AppendObjectHelp(menu)
      Return True
    End Function
    Private Sub Menu_MappingEditorClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.DisplayLexerEditor()
    End Sub
    Private Sub Menu_CreateDefaultClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Each preset handler records an undo state before the list is replaced, then expires the
      ' solution so the new mapping is applied.
      RecordUndoEvent("Default Mapping")
      Me.CreateDefaultMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateFlattenClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Flatten Mapping")
      Me.CreateFlattenMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateGraftClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Graft Mapping")
      Me.CreateGraftMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateTrimClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Trim Mapping")
      Me.CreateTrimMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateReverseClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Reverse Mapping")
      Me.CreateReverseMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateRenumberClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Renumber Mapping")
      Me.CreateRenumberMapping()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Shows the modal editor centred on the cursor. On OK it replaces this list's contents with
    ''' the editor's list, with an autosave and an undo record beforehand, and then recomputes. On
    ''' any other result the list is left as it was. The editor is disposed in both cases.
    ''' </summary>
    Public Sub DisplayLexerEditor()
      Dim editor As New GH_LexerComboEditor
      GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
      editor.Lexers = Me.Lexers
      Dim response As DialogResult = editor.ShowDialog(Instances.DocumentEditor)
      If (response = DialogResult.OK) Then
        TriggerAutoSave()

        RecordUndoEvent("Lexical Change")
        Try
          ' Clear comes before AddRange so the result is exactly the editor's pairs. An exception
          ' during the replacement is reported through Tracing.Assert, and the solution still
          ' expires.
          Lexers.Clear()
          Lexers.AddRange(editor.Lexers)
        Catch ex As Exception
          Tracing.Assert(New Guid("{D3C8329D-5B71-452a-B557-483E47F0214D}"), "Lexers could not be parsed")
        End Try
        ExpireSolution(True)
      End If
      editor.Dispose()
    End Sub

    ''' <summary>
    ''' One line per pair in the form "source → target". It returns Nothing when the list is null or
    ''' empty.
    ''' </summary>
    Protected Overrides Function VolatileDataDescription() As String
      If Me.Lexers Is Nothing Then Return Nothing
      If (Me.Lexers.Count = 0) Then Return Nothing
      Dim v As New StringBuilder
      For Each lexer As GH_LexerCombo In Me.Lexers
        v.AppendLine(String.Format("{0} → {1}", lexer.Source.Mask, lexer.Target.Mask))
      Next
      Return v.ToString
    End Function

    ''' <summary>
    ''' Stores the pair count and then each pair's masks as indexed strings, so Read can rebuild the
    ''' pairs in the same order. The base parameter data follows.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Dim ichunk As GH_IWriter = writer.CreateChunk("lexers")
      ichunk.SetInt32("lexer_count", Me.Lexers.Count)
      For i As Integer = 0 To Me.Lexers.Count - 1
        ichunk.SetString("source", i, Me.Lexers(i).Source.Mask)
        ichunk.SetString("target", i, Me.Lexers(i).Target.Mask)
      Next
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Cleared before reading, so a file without a "lexers" chunk loads with no pairs.
      Me.Lexers.Clear()
      Dim ichunk As GH_IReader = reader.FindChunk("lexers")
      If (Not ichunk Is Nothing) Then
        Dim count As Integer = ichunk.GetInt32("lexer_count")
        For i As Integer = 0 To count - 1
          Dim source As String = ichunk.GetString("source", i)
          Dim target As String = ichunk.GetString("target", i)
          ' Each pair is rebuilt from its saved source and target strings.
          Me.Lexers.Add(New GH_LexerCombo(source, target))
        Next
      End If
      Return MyBase.Read(reader)
    End Function

  End Class

End Namespace
