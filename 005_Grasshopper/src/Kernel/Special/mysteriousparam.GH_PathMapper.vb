' Remaps the branch paths and item indices of incoming data trees using a list of source/target
' mask pairs held in _Lexers. During collection, if no pairs exist the parameter behaves like an
' ordinary floating parameter; otherwise each source's data is run through every pair by
' GH_Lexer.PerformLexicalReplace into this parameter's own data. The preset methods rebuild the
' pair list from the distinct path lengths found in the source data, and the menu handlers wrap
' them with an undo record and a solution expiry. The same pair list is saved by Write, restored
' by Read, edited by the dialog and listed as the instance description.
Option Strict On

Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special

  Public Class GH_PathMapper
    Inherits GH_Param(Of IGH_Goo)

#Region " Construction "

    ''' <summary>
    ''' Tree access makes the whole incoming tree arrive at once, which path remapping needs because
    ''' a pair can move items between branches.
    ''' </summary>
    Sub New()
      MyBase.New(New GH_InstanceDescription("Path Mapper", "Path Mapper", "Perform lexical operations on data trees.", "Sets", "Tree"))
      Access = GH_ParamAccess.tree
      [Optional] = True
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_PathMapperAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As IGH_Goo
      ' Items are held as GH_ObjectWrapper so that goo of any type can pass through the mapping
      ' unchanged.
      Return New GH_ObjectWrapper
    End Function

#End Region

#Region " Interface "

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_PathLexer_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{F9B89A46-BC5D-4f7a-9A6F-134F93AC3AF9}")
      End Get
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy, so any caller that adds or removes pairs changes
    ''' the mapping directly; the presets and Read clear it in place.
    ''' </summary>
    Public ReadOnly Property Lexers As List(Of GH_LexerCombo)
      Get
        Return _Lexers
      End Get
    End Property
    Private _Lexers As New List(Of GH_LexerCombo)

    Public Overrides ReadOnly Property InstanceDescription As String
      Get
        ' Shows the mask pairs via VolatileDataDescription, which yields Nothing when no pairs
        ' exist.
        Return Me.VolatileDataDescription()
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

#End Region

#Region " Documentation "

    ''' <summary>
    ''' Builds the help page from the parameter description plus fixed HTML, with three one-column
    ''' tables of example masks and a remark about the extra target placeholders.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim a = Me.Description & " "
      a &= "Lexical operations are logical mappings between data paths and indices which are defined by textual (lexical) masks and patterns. For example, you could define a lexical rule like ""Take the original path but ignore the last index"" using the English language. This would be very readable to human beings, but not so for computers. Since we're the intelligent ones, it's only fair that we adapt. <BR><BR>" & Environment.NewLine &
"Lexical rules must adhere to very specific syntax restrictions:<BR>" & Environment.NewLine &
"<ol>" & Environment.NewLine &
 "<li>The mask must contain one (and only one) path segment.</li>" & Environment.NewLine &
 "<li>The path segment must consist of <i>at least</i> one element.</li>" & Environment.NewLine &
 "<li>The mask can contain at most one item segment.</li>" & Environment.NewLine &
 "<li>The item segment must consist of <i>exactly</i> one element.</li>" & Environment.NewLine &
 "<li>The path segment items must be semi-colon separated.</li>" & Environment.NewLine &
 "<li>The path segment items must be encapsulated with curly brackets.</li>" & Environment.NewLine &
 "<li>The item segment must be encapsulated with round brackets.</li>" & Environment.NewLine &
 "<li>Any placeholder variables may only be defined once.</li>" & Environment.NewLine &
"</ol>" & Environment.NewLine &
Environment.NewLine &
"Furthermore, whether or not a Lexical Mask is considered valid depends on where it is used. If the mask is used to create a lexical pattern, (i.e. a source mask), you are only allowed to use placeholders for path and item indices. If however the mask is used to mutate a lexical pattern, (i.e. a target mask) then every element can be written in the form of a constant number, a placeholder or an expression.<BR><BR>" & Environment.NewLine &
"The following are all valid source masks:<BR>" & Environment.NewLine
      Dim t1 As New GH_HtmlTable(4, 1, True)
      t1(0)(0) = "Valid Source Masks"
      t1(1)(0) = "{A}"
      t1(2)(0) = "{A;B}(i)"
      t1(3)(0) = "{first;second}(index)"
      a &= t1.FormatHtml() & "<BR></BR>" & Environment.NewLine &
           "In the table above, ""A"", ""B"", ""i"", ""first"", ""second"" and ""index"" are all <i>placeholders</i>. Placeholders are names we define when writing the pattern. Placeholder names must adhere to the same rules as variable names in Grasshopper expressions. When an item segment is omitted (such as in the first example), all the items in the respective branches are appended to the output.<BR><BR>" & Environment.NewLine
      Dim t2 As New GH_HtmlTable(4, 1, True)
      t2(0)(0) = "Invalid Source Masks"
      t2(1)(0) = "{}(i)"
      t2(2)(0) = "{A;}(i)"
      t2(3)(0) = "{first;second}{i}"
      a &= t2.FormatHtml() & "<BR><BR>" & Environment.NewLine &
           "The first mask is invalid because is does not define any path elements, the second mask is invalid because if has a rogue semi-colon and the third mask is invalid because it uses curly brackets fo the item segment instead of parenthesis.<BR><BR>" & Environment.NewLine &
           "Target Masks are more flexible, since they are evaluated rather than declarative. Given the above three valid Source Masks, these would all be valid Target Masks:<BR>" & Environment.NewLine
      Dim t3 As New GH_HtmlTable(4, 1, True)
      t3(0)(0) = "Target Masks"
      t3(1)(0) = "{0}"
      t3(2)(0) = "{i}(B)"
      t3(3)(0) = "{10*first+second}(index)"
      a &= t3.FormatHtml() & "<BR><BR>" & Environment.NewLine &
   "When used in conjunction, the first Source and the first Target mask will collect all branches in a data tree which have only a single index and flatten them into a single branch with path {0}.<BR><BR>" &
   "The second Source and Target masks combine two operations, namely stripping the first part of the path (""A"" is not present in the Target mask, thus it disappears), <i>and</i> inverting the item and path indices. This mask combination will 'flip' a data matrix along the diagonal.<BR><BR>"

      Dim html = New GH_HtmlFormatter(Me, Name, a)

      html.AddRemark("There are additional placeholders available for target masks which allow you to track your overall progress in the data tree iteration.<BR>" & Environment.NewLine &
"The ""path_index"" placeholder is an integer which is incremented for every new data tree branch that gets loaded. For example the ""{path_index}"" target mask would simplify all branches in the entire tree, while keeping all branches separate." &
"<BR>The ""path_count"" placeholder represents the total number of branches in the current tree." &
"<BR>" & Environment.NewLine &
"The ""item_count"" placeholder represents the total number of items in the current branch.",
                                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()

    End Function
#End Region

#Region " Auxiliary "

    ''' <summary>
    ''' Collects the union of all branch paths across all sources, sorted by GH_Path ordering. The
    ''' ContainsKey test is required because SortedList.Add throws on a duplicate key, and two
    ''' sources can easily share a path.
    ''' </summary>
    Private Function GetSourcePaths() As List(Of GH_Path)

      Dim la = New SortedList(Of GH_Path, Boolean)
      For Each s As IGH_Param In Sources
        For Each p As GH_Path In s.VolatileData.Paths
          If la.ContainsKey(p) = False Then
            la.Add(p, True)
          End If
        Next
      Next
      Return New List(Of GH_Path)(la.Keys)

    End Function
    ''' <summary>
    ''' Produces one mask per distinct path length, in the order those lengths first appear among
    ''' the sorted paths. Example: paths {0;1}, {0;2} and {5} yield two masks, "{A;B}" and "{A}",
    ''' and with includeItemIndices the first would become "{A;B}(i)".
    ''' </summary>
    Private Function GetInputMapping(ByVal includeItemIndices As Boolean) As List(Of String)

      Dim rc = New List(Of String)
      Dim paths = GetSourcePaths()
      ' No source data means no masks; the presets then leave the pair list empty, and collection
      ' falls back to plain pass-through.
      If (paths.Count = 0) Then Return rc
      Dim pat = New GH_StringPattern("ABCDEFGHJKLMNOPQRSTUVWXYZ", 3)
      Dim la = New List(Of Integer)
      For Each p As GH_Path In paths
        If (la.Contains(p.Length) = False) Then
          la.Add(p.Length)
          ' The pattern is reset for each new length so that every mask starts its placeholder
          ' names from the beginning of the sequence.
          pat.Reset()
          Dim lc = New List(Of String)
          For i As Integer = 1 To p.Length
            lc.Add(pat.Next)
          Next
          Dim mask = "{" & String.Join(";", lc) & "}"
          ' Every call shown here passes False; the presets that need an item segment append "(i)"
          ' themselves.
          If (includeItemIndices) Then
            mask = mask & "(i)"
          End If
          rc.Add(mask)
        End If
      Next
      Return rc
    End Function

#End Region

#Region " Presets "

    ''' <summary>
    ''' Null mapping: each mask maps to itself, e.g. "{A;B}" to "{A;B}", so the tree structure is
    ''' kept but is still routed through the lexer.
    ''' </summary>
    Public Sub CreateDefaultMapping()

      Me.Lexers.Clear()
      Dim masks = GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each m As String In masks
        Me.Lexers.Add(New GH_LexerCombo(m, m))
      Next
    End Sub
    ''' <summary>
    ''' Flatten mapping: every source mask maps to "{0}", so all branches of every length collapse
    ''' into the single path {0}.
    ''' </summary>
    Public Sub CreateFlattenMapping()
      Me.Lexers.Clear()
      Dim masks = GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each m As String In masks
        Me.Lexers.Add(New GH_LexerCombo(m, "{0}"))
      Next
    End Sub
    ''' <summary>
    ''' Graft mapping: the item index becomes a new last path element. "{A;B}" becomes the source
    ''' "{A;B}(i)" and the target "{A;B;i}". The replace works because each generated mask contains
    ''' exactly one closing brace.
    ''' </summary>
    Public Sub CreateGraftMapping()
      Me.Lexers.Clear()
      Dim masks = GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each m As String In masks
        Me.Lexers.Add(New GH_LexerCombo(m & "(i)", m.Replace("}", ";i}")))
      Next
    End Sub
    ''' <summary>
    ''' Reverse mapping: "{A}(i)" maps to "{A}(item_count - 1 - i)". With item_count 4, item 0 goes
    ''' to index 3 and item 3 to index 0.
    ''' </summary>
    Public Sub CreateReverseMapping()
      Me.Lexers.Clear()
      Dim masks = GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each m As String In masks
        Me.Lexers.Add(New GH_LexerCombo(m & "(i)", m & "(item_count - 1 - i)"))
      Next
    End Sub
    ''' <summary>
    ''' Renumber mapping: every branch is sent to a one-element path holding its running branch
    ''' number, so the original path structure is discarded.
    ''' </summary>
    Public Sub CreateRenumberMapping()
      Me.Lexers.Clear()
      Dim masks = GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each m As String In masks
        Me.Lexers.Add(New GH_LexerCombo(m, "{path_index}"))
      Next
    End Sub
    ''' <summary>
    ''' Trim mapping: drops the last path element, e.g. "{A;B;C}" maps to "{A;B}". The braces are
    ''' stripped before splitting so that the pieces are bare placeholder names.
    ''' </summary>
    Public Sub CreateTrimMapping()
      Me.Lexers.Clear()
      Dim masks = GetInputMapping(False)
      If (masks.Count = 0) Then Return
      For Each m As String In masks
        Dim stripped As String = m
        stripped = stripped.Replace("{", String.Empty)
        stripped = stripped.Replace("}", String.Empty)
        Dim pieces = stripped.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        ' A one-element path cannot be trimmed further, so no pair is created for masks of length
        ' 1.
        If (pieces.Length < 2) Then Continue For
        Array.Resize(pieces, pieces.Length - 1)
        stripped = "{" & String.Join(";", pieces) & "}"
        Me.Lexers.Add(New GH_LexerCombo(m, stripped))
      Next
    End Sub

#End Region

#Region " Data Collection "

    ''' <summary>
    ''' Replaces the base collection whenever at least one mask pair exists; otherwise the base
    ''' implementation does the normal collection.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()

      ' Optional is re-asserted on every collection, keeping an unconnected mapper from being
      ' treated as missing required input.
      [Optional] = True
      If (Me.Lexers.Count = 0) Then
        MyBase.CollectVolatileData_FromSources()
        Return
      End If
      ' The previous output is cleared once per solution, because the loop below only adds to it.
      VolatileData.Clear()
      For Each source As IGH_Param In Me.Sources
        ' A source that has not yet been computed is collected first, so that its VolatileData is
        ' populated before it is read.
        If (source.Phase < GH_SolutionPhase.Computed) Then
          source.CollectData()
        End If
        If (source.VolatileData.IsEmpty) Then Continue For
        For Each c As GH_LexerCombo In Me.Lexers
          ' Every pair sees the whole source tree and writes into the same m_data, so output from
          ' several pairs and several sources accumulates in one tree.
          GH_Lexer.PerformLexicalReplace(c.Source, c.Target, source.VolatileData, m_data)
        Next
      Next
      ' The phase is set by hand because this override bypasses the base collection that would
      ' otherwise set it.
      Me.Phase = GH_SolutionPhase.Collected

    End Sub

#End Region

#Region " Menu "

    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean

      Dim mni1 = Menu_AppendItem(menu, "Mapping Editor...", New EventHandler(AddressOf Menu_MappingEditorClicked))
      mni1.ToolTipText = "Open the mapping editor"
      mni1.Font = GH_FontServer.NewFont(mni1.Font, FontStyle.Bold)

      ' The preset items are disabled when no source paths exist, since every preset would then
      ' produce an empty pair list.
      Dim valid = (GetSourcePaths().Count > 0)
      Dim mni4 = Menu_AppendItem(menu, "Create Null Mapping", New EventHandler(AddressOf Menu_CreateDefaultClicked), valid)
      Dim mni2 = Menu_AppendItem(menu, "Create Flatten Mapping", New EventHandler(AddressOf Menu_CreateFlattenClicked), valid)
      Dim mni3 = Menu_AppendItem(menu, "Create Graft Mapping", New EventHandler(AddressOf Menu_CreateGraftClicked), valid)
      Dim mni5 = Menu_AppendItem(menu, "Create Trim Mapping", New EventHandler(AddressOf Menu_CreateTrimClicked), valid)
      Dim mni6 = Menu_AppendItem(menu, "Create Reverse Mapping", New EventHandler(AddressOf Menu_CreateReverseClicked), valid)
      Dim mni7 = Menu_AppendItem(menu, "Create Renumber Mapping", New EventHandler(AddressOf Menu_CreateRenumberClicked), valid)

      mni4.ToolTipText = "Create a mapping which doesn't change the tree"
      mni2.ToolTipText = "Create a mapping which flattens the entire tree"
      mni3.ToolTipText = "Create a mapping which grafts all the items in the tree"
      mni5.ToolTipText = "Create a mapping which trims the last elements in all paths"
      mni6.ToolTipText = "Create a mapping which reverses the item order in all branches"
      mni7.ToolTipText = "Create a mapping which renumbers all branches"

      Menu_AppendSeparator(menu)
      Menu_AppendEnableItem(menu)
      Menu_AppendSeparator(menu)
      Menu_AppendRuntimeMessages(menu)
      Menu_AppendSeparator(menu)
      Menu_AppendObjectHelp(menu)

      Return True
    End Function

    Private Sub Menu_MappingEditorClicked(ByVal sender As Object, ByVal e As EventArgs)

      Me.DisplayLexerEditor()

    End Sub

    Private Sub Menu_CreateDefaultClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo record is taken before the pair list changes so that undo restores the previous
      ' mapping; ExpireSolution(True) then recomputes with the new pairs.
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

#End Region

#Region " IO "

    ''' <summary>
    ''' Clears the pairs first so that a file without a "lexers" chunk loads as an unmapped
    ''' pass-through. Each pair is read back by index 0 to lexer_count - 1, matching the layout
    ''' Write produces.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean

      Me.Lexers.Clear()
      Dim chunk = reader.FindChunk("lexers")
      If (chunk IsNot Nothing) Then
        Dim count = chunk.GetInt32("lexer_count")
        For i As Integer = 0 To count - 1
          Dim item0 = chunk.GetString("source", i)
          Dim item1 = chunk.GetString("target", i)
          Lexers.Add(New GH_LexerCombo(item0, item1))
        Next
      End If
      Return MyBase.Read(reader)

    End Function
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

      ' Stores the pair count followed by indexed "source" and "target" mask strings, which is the
      ' layout Read expects.
      Dim chunk = writer.CreateChunk("lexers")
      chunk.SetInt32("lexer_count", Me.Lexers.Count)
      For i = 0 To Lexers.Count - 1
        chunk.SetString("source", i, Me.Lexers(i).Source.Mask)
        chunk.SetString("target", i, Me.Lexers(i).Target.Mask)
      Next
      Return MyBase.Write(writer)

    End Function

#End Region

#Region " User Interface "

    ''' <summary>
    ''' Shows the modal mapping editor. Only when the user confirms with OK does it autosave, record
    ''' an undo event, replace the pair list and expire the solution; a cancel leaves the mapping
    ''' untouched, and the dialog is disposed either way.
    ''' </summary>
    Public Sub DisplayLexerEditor()

      Dim dlg As New GH_LexerComboEditor
      GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
      dlg.Lexers = Me.Lexers
      Dim rc = dlg.ShowDialog(Grasshopper.Instances.DocumentEditor)
      If (rc = Windows.Forms.DialogResult.OK) Then
        TriggerAutoSave()
        RecordUndoEvent("Lexical Change")
        Try
          Me.Lexers.Clear()
          Me.Lexers.AddRange(dlg.Lexers)
        Catch ex As Exception
          ' A failure while replacing the pairs is reported through Tracing.Assert rather than
          ' propagated, and the solution is still expired afterwards.
          Tracing.Assert(New Guid("{D3C8329D-5B71-452a-B557-483E47F0214D}"), "Lexers could not be parsed")
        End Try

        ExpireSolution(True)
      End If
      dlg.Dispose()

    End Sub

#End Region


    ''' <summary>
    ''' Lists one line per pair in the form "source → target" using the stored mask text, or Nothing
    ''' when the list is missing or empty.
    ''' </summary>
    Protected Overrides Function VolatileDataDescription() As String

      If Me.Lexers Is Nothing Then Return Nothing
      If Me.Lexers.Count = 0 Then Return Nothing
      Dim sb = New System.Text.StringBuilder
      For Each item As GH_LexerCombo In Me.Lexers
        sb.AppendLine(String.Format("{0} → {1}", item.Source.Mask, item.Target.Mask))
      Next
      Return sb.ToString

    End Function

  End Class

End Namespace
