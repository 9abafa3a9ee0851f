' Defines a floating tree parameter that remaps the data paths of its inputs using an ordered list
' of source/target mask pairs held in m_lexers. During collection, every source is collected and
' each pair is applied in turn through GH_Lexer.PerformLexicalReplace, writing into this
' parameter's own data tree. The pair list can be edited in a modal editor or reset to identity
' pairs built from the current input paths. It is also rendered as text for the instance
' description, and stored in a "lexers" chunk ahead of the base data. Each change to the list is
' followed by ExpireSolution so that the mapping is recomputed.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Text

Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Special

    Public Class GH_PathLexer
        Inherits GH_Param(Of IGH_Goo)

        ''' <summary>
        ''' Ordered mask pairs, and the order matters because every pair writes into the same output
        ''' tree one after another. The editor and Read replace this list as a whole, while
        ''' CreateDefaultMapping clears and refills it.
        ''' </summary>
        Private m_lexers As List(Of GH_LexerCombo)

        ''' <summary>
        ''' Initializes a new instance of the GH_PathLexer class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Path Mapper", "Path Mapper", "Perform lexical operations on data trees.", "Sets", "Tree"))
            ' Declares tree access, which matches the way the collection step below reads each
            ' source's whole data tree.
            MyBase.Access = GH_ParamAccess.tree
            m_lexers = New List(Of GH_LexerCombo)()
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_PathLexerAttributes(Me)
        End Sub


        ''' <summary>
        ''' Upon instantiation the Lexer becomes a constant data container 
        ''' of object data. Lexers should always refer to a GH_ObjectWrapper
        ''' object instance.
        ''' </summary>
        Protected Overrides Function InstantiateT() As IGH_Goo
            Return New GH_ObjectWrapper()
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_PathLexer_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{F9B89A46-BC5D-4f7a-9A6F-134F93AC3AF9}")
            End Get
        End Property

        ''' <summary>
        ''' Collection of Lexer pairs.
        ''' </summary>
        Public ReadOnly Property Lexers() As List(Of GH_LexerCombo)
            Get
                ' Returns the live list rather than a copy, so the attributes and the editor work
                ' on the same instance.
                Return m_lexers
            End Get
        End Property

        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                ' The mapping text from VolatileDataDescription serves as the instance
                ' description, and it is Nothing when there are no pairs.
                Return VolatileDataDescription()
            End Get
        End Property

        Public Overrides ReadOnly Property Kind() As GH_ParamKind
            Get
                Return GH_ParamKind.floating
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page from an explanation of mask syntax, three tables of valid source,
        ''' invalid source and target masks, and a remark on the progress placeholders, all wrapped
        ''' by GH_HtmlFormatter.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String

            Dim html As String = Description & " "
            html &= "Lexical operations are logical mappings between data paths and indices which are defined by textual (lexical) masks and patterns. For example, you could define a lexical rule like ""Take the original path but ignore the last index"" using the English language. This would be very readable to human beings, but not so for computers. Since we're the intelligent ones, it's only fair that we adapt. <BR><BR>" & lf
            html &= "Lexical rules must adhere to very specific syntax restrictions:<BR>" & lf
            html &= "<ol>" & lf
            html &= "<li>The mask must contain one (and only one) path segment.</li>" & lf
            html &= "<li>The path segment must consist of <i>at least</i> one element.</li>" & lf
            html &= "<li>The mask can contain at most one item segment.</li>" & lf
            html &= "<li>The item segment must consist of <i>exactly</i> one element.</li>" & lf
            html &= "<li>The path segment items must be semi-colon separated.</li>" & lf
            html &= "<li>The path segment items must be encapsulated with curly brackets.</li>" & lf
            html &= "<li>The item segment must be encapsulated with round brackets.</li>" & lf
            html &= "<li>Any placeholder variables may only be defined once.</li>" & lf
            html &= "</ol>" & lf & lf

            html &= "Furthermore, whether or not a Lexical Mask is considered valid depends on where it is used. If the mask is used to create a lexical pattern, (i.e. a source mask), you are only allowed to use placeholders for path and item indices. If however the mask is used to mutate a lexical pattern, (i.e. a target mask) then every element can be written in the form of a constant number, a placeholder or an expression.<BR><BR>" & lf

            html &= "The following are all valid source masks:<BR>" & lf
            Dim table As GH_HtmlTable = New GH_HtmlTable(4, 1, True)
            table(0)(0) = "Valid Source Masks"
            table(1)(0) = "{A}"
            table(2)(0) = "{A;B}(i)"
            table(3)(0) = "{first;second}(index)"

            html &= table.FormatHtml() & "<BR></BR>" & lf
            html &= "In the table above, ""A"", ""B"", ""i"", ""first"", ""second"" and ""index"" are all <i>placeholders</i>. Placeholders are names we define when writing the pattern. Placeholder names must adhere to the same rules as variable names in Grasshopper expressions. When an item segment is omitted (such as in the first example), all the items in the respective branches are appended to the output.<BR><BR>" & lf

            Dim bad_table As GH_HtmlTable = New GH_HtmlTable(4, 1, True)
            bad_table(0)(0) = "Invalid Source Masks"
            bad_table(1)(0) = "{}(i)"
            bad_table(2)(0) = "{A;}(i)"
            bad_table(3)(0) = "{first;second}{i}"

            html &= bad_table.FormatHtml() & "<BR><BR>" & lf
            html &= "The first mask is invalid because is does not define any path elements, the second mask is invalid because if has a rogue semi-colon and the third mask is invalid because it uses curly brackets fo the item segment instead of parenthesis.<BR><BR>" & lf

            html &= "Target Masks are more flexible, since they are evaluated rather than declarative. Given the above three valid Source Masks, these would all be valid Target Masks:<BR>" & lf
            Dim gtable As GH_HtmlTable = New GH_HtmlTable(4, 1, True)
            gtable(0)(0) = "Target Masks"
            gtable(1)(0) = "{0}"
            gtable(2)(0) = "{i}(B)"
            gtable(3)(0) = "{10*first+second}(index)"

            html &= gtable.FormatHtml() & "<BR><BR>" & lf
            html &= "When used in conjunction, the first Source and the first Target mask will collect all branches in a data tree which have only a single index and flatten them into a single branch with path {0}.<BR><BR>The second Source and Target masks combine two operations, namely stripping the first part of the path (""A"" is not present in the Target mask, thus it disappears), <i>and</i> inverting the item and path indices. This mask combination will 'flip' a data matrix along the diagonal.<BR><BR>"

            Dim formatter As GH_HtmlFormatter = New GH_HtmlFormatter(Me, Name, html)

            formatter.AddRemark("There are additional placeholders available for target masks which allow you to track your overall progress in the data tree iteration.<BR>" & lf & _
                                 "The ""path_index"" placeholder is an integer which is incremented for every new data tree branch that gets loaded. For example the ""{path_index}"" target mask would simplify all branches in the entire tree, while keeping all branches separate.<BR>" & _
                                 "The ""path_count"" placeholder represents the total number of branches in the current tree.<BR>" & lf & _
                                 "The ""item_count"" placeholder represents the total number of items in the current branch.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return formatter.HtmlFormat()

        End Function

        ''' <summary>
        ''' Replaces every pair with identity pairs, one per distinct source mask. The name
        ''' generator is reset for each path, so the mask depends only on the path's length: paths
        ''' {0;1} and {3;7} share one pair, while {0} gets its own.
        ''' </summary>
        Public Sub CreateDefaultMapping()

            m_lexers.Clear()

            Dim source As GH_CharPatternParamNameConstructor = New GH_CharPatternParamNameConstructor("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 3)

            ' Records the masks already emitted so that each one is added only once; only the keys
            ' are used.
            Dim collector As SortedDictionary(Of String, Boolean) = New SortedDictionary(Of String, Boolean)
            For i As Integer = 0 To SourceCount - 1

                Dim source_i As IGH_Param = Sources(i)
                ' Each source is collected first so that its VolatileData holds current paths. A
                ' source below the Computed phase, or one with no tree or no paths, contributes
                ' nothing.
                source_i.CollectData()

                If source_i.Phase < GH_SolutionPhase.Computed Then Continue For
                Dim tree As IGH_Structure = source_i.VolatileData
                If tree Is Nothing Then Continue For
                If tree.PathCount = 0 Then Continue For

                For Each path As GH_Path In tree.Paths

                    Dim mask As List(Of String) = New List(Of String)()
                    source.Reset()

                    For j As Integer = 0 To path.Length - 1
                        mask.Add(source.Next())
                    Next

                    ' Doubled braces are escapes for literal braces, so two names x and y give
                    ' "{x;y}". No item segment is added, which per the help text keeps all items
                    ' of each branch.
                    Dim source_str As String = String.Format("{{{0}}}", String.Join(";", mask.ToArray()))
                    If (collector.ContainsKey(source_str)) Then Continue For

                    collector.Add(source_str, True)
                    ' Source and target are the same string, so every generated pair is an
                    ' identity mapping.
                    m_lexers.Add(New GH_LexerCombo(source_str, source_str))

                Next

            Next

        End Sub

        ''' <summary>
        ''' Rebuilds the output from scratch. With no pairs nothing is added and the output stays
        ''' empty; otherwise the results of every source and every pair are written into the same
        ''' tree in list order.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_FromSources()
            MyBase.m_data.Clear()

            For i As Integer = 0 To SourceCount - 1

                Dim source As IGH_Param = Me.Sources(i)
                ' Each source is collected before its tree is read, and the pair loop is nested
                ' inside so that every pair is applied to every source.
                source.CollectData()

                For Each lexer In (Me.m_lexers)
                    GH_Lexer.PerformLexicalReplace(Of IGH_Goo)(lexer.Source, lexer.Target, source.VolatileData, MyBase.m_data)
                Next

            Next

            ' Marked as collected only after all sources and pairs have been processed.
            Me.Phase = GH_SolutionPhase.Collected

        End Sub

        ''' <summary>
        ''' Builds a reduced context menu: the two mapping commands, the enable toggle, warnings and
        ''' errors, and help, divided by separators.
        ''' </summary>
        Public Overrides Function AppendToInstanceMenu(ByVal iMenu As ToolStripDropDown) As Boolean

            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Create Null Mapping", New EventHandler(AddressOf Me.Menu_CreateDefaultClicked), Nothing, Nothing, True, False)
            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Mapping Editor...", New EventHandler(AddressOf Me.Menu_MappingEditorClicked), Nothing, Nothing, True, False)

            GH_DocumentObject.Menu_AppendSeparator(iMenu)

            Menu_AppendEnableItem(iMenu)

            GH_DocumentObject.Menu_AppendSeparator(iMenu)

            Menu_AppendWarningsAndErrors(iMenu)

            GH_DocumentObject.Menu_AppendSeparator(iMenu)

            Menu_AppendObjectHelp(iMenu)

        End Function

        Private Sub Menu_MappingEditorClicked( _
           ByVal sender As Object, _
           ByVal e As EventArgs _
          )
            DisplayLexerEditor()
        End Sub

        Private Sub Menu_CreateDefaultClicked( _
            ByVal sender As Object, _
            ByVal e As EventArgs _
           )

            ' Confirmation is asked only when a mapping already exists. Both No and Cancel return
            ' early and leave the pairs untouched.
            If (m_lexers.Count > 0) Then

                Dim msg As String = "Are you sure you want to override the existing mapping patterns?"
                Dim rc As DialogResult = MessageBox.Show(msg, "Default Mapping", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

                If (rc <> DialogResult.Yes) Then Return

            End If

            CreateDefaultMapping()
            ' Expiring the solution recomputes the output with the new identity pairs.
            ExpireSolution(True)

        End Sub

        ''' <summary>
        ''' Shows the editor modally with the current list, and nothing here changes unless the
        ''' result is OK. Autosave and the undo record both happen before m_lexers is replaced. The
        ''' solution is expired even when taking the edited list throws and the assertion reports
        ''' it.
        ''' </summary>
        Public Sub DisplayLexerEditor()
            Dim editor As New GH_LexerComboEditor
            GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
            editor.Lexers = Lexers
            Dim rc As DialogResult = editor.ShowDialog()
            If (rc = DialogResult.OK) Then
                TriggerAutoSave()
                RecordUndoEvent("Lexical Change")
                Try
                    Dim lexers As List(Of GH_LexerCombo) = editor.Lexers
                    m_lexers = lexers
                Catch ex As Exception
                    Dim id As Guid = New Guid("{D3C8329D-5B71-452a-B557-483E47F0214D}")
                    ASSERT(id, "Lexers could not be parsed")
                End Try
                ExpireSolution(True)
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing for a missing or empty list; otherwise it returns one line per pair in
        ''' the form "source → target", for example "{A;B}(i) → {i}(B)".
        ''' </summary>
        Protected Overrides Function VolatileDataDescription() As String

            If (m_lexers Is Nothing) Then Return Nothing
            If (m_lexers.Count = 0) Then Return Nothing

            Dim text As StringBuilder = New StringBuilder()
            For Each lexer In m_lexers
                text.AppendLine(String.Format("{0} → {1}", lexer.Source.Mask, lexer.Target.Mask))
            Next

            Return text.ToString()

        End Function

        ''' <summary>
        ''' Stores the pair count and the indexed source and target mask strings in a "lexers"
        ''' chunk, then lets the base class write. Read relies on these same key names.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

            Dim chunk1 As GH_IWriter = writer.CreateChunk("lexers")
            chunk1.SetInt32("lexer_count", m_lexers.Count)

            For i As Integer = 0 To Lexers.Count - 1
                chunk1.SetString("source", i, m_lexers(i).Source.Mask)
                chunk1.SetString("target", i, m_lexers(i).Target.Mask)
            Next

            Return MyBase.Write(writer)

        End Function

        ''' <summary>
        ''' Always starts from an empty list, so a file without a "lexers" chunk loads with no
        ''' pairs. Each stored source/target string pair is rebuilt in stored order before the base
        ''' read runs.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

            m_lexers = New List(Of GH_LexerCombo)()
            Dim chunk1 As GH_IReader = reader.FindChunk("lexers")

            If chunk1 IsNot Nothing Then

                Dim lexer_count As Int32 = chunk1.GetInt32("lexer_count")
                For i As Integer = 0 To lexer_count - 1

                    Dim source As String = chunk1.GetString("source", i)
                    Dim target As String = chunk1.GetString("target", i)
                    m_lexers.Add(New GH_LexerCombo(source, target))

                Next

            End If

            Return MyBase.Read(reader)

        End Function

    End Class

End Namespace
