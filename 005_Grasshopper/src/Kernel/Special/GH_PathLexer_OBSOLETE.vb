' Draws and runs a floating tree parameter that remaps the paths and item indices of incoming data
' with a pair of text masks, one for the source and one for the target. GH_PathLexer_OBSOLETE
' holds the two GH_Lexer masks, runs the remapping when it collects data, and saves and loads the
' masks as strings. GH_PathLexerAttributes_OBSOLETE lays out and draws the masks as two text
' capsules on either side of an icon box. Double-clicking either capsule opens a mask editor;
' confirming it swaps in a new lexer and expires the solution, which starts a recompute.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special

    Public Class GH_PathLexerAttributes_OBSOLETE
        Inherits GH_Attributes

        ''' <summary>
        ''' Strongly typed copy of the owner, so the masks and editor methods can be reached without
        ''' a cast; the constructor rejects Nothing.
        ''' </summary>
        Private m_owner As GH_PathLexer_OBSOLETE

        ''' <summary>
        ''' Canvas rectangles of the two mask capsules, set by Layout_Internal and used for drawing
        ''' and for double-click hit testing.
        ''' </summary>
        Private _source_rec As RectangleF
        Private _target_rec As RectangleF

        ''' <summary>
        ''' Cached capsules are built lazily in Render_CreateUIObjects and cleared in
        ''' ExpireLayout_Internal, so they match the current rectangles, text and palette.
        ''' </summary>
        Private _source_box As GH_Capsule
        Private _target_box As GH_Capsule
        Private _icon_Box As GH_Capsule

        Public Sub New(ByVal nOwner As GH_PathLexer_OBSOLETE)
            If (nOwner Is Nothing) Then
                Throw New ArgumentNullException("nOwner")
            Else
                Me.m_owner = nOwner
            End If
        End Sub

        Public Overrides ReadOnly Property Owner As IGH_DocumentObject
            Get
                Return Me.m_owner
            End Get
        End Property

        ''' <summary>
        ''' Only the left button is handled here. The source rectangle is tested first, but the
        ''' layout keeps the two rectangles apart with the icon box between them, so at most one can
        ''' contain the click. Any other click falls through to the base behaviour.
        ''' </summary>
        Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

            If (e.Button = MouseButtons.Left) Then
                If (Me._source_rec.Contains(e.CanvasLocation)) Then
                    Me.m_owner.ShowSourceMaskEditor()
                    Return GH_ObjectResponse.Handled
                ElseIf (Me._target_rec.Contains(e.CanvasLocation)) Then
                    Me.m_owner.ShowTargetMaskEditor()
                    Return GH_ObjectResponse.Handled
                End If
            End If

            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function

        ''' <summary>
        ''' Dropping the cached capsules forces Render_CreateUIObjects to rebuild them from the new
        ''' rectangles and the current mask text. Without this, resized masks would draw with stale
        ''' sizes.
        ''' </summary>
        Protected Overrides Sub ExpireLayout_Internal()

            _source_box = Nothing
            _target_box = Nothing
            _icon_Box = Nothing

        End Sub

        ''' <summary>
        ''' Source mask box, icon box and target mask box side by side from the pivot; each mask box
        ''' is as wide as its text plus a margin, at least 50 wide.
        ''' </summary>
        Protected Overrides Sub Layout_Internal()
            Dim src As String = If(Me.m_owner.LexSource Is Nothing, "<mask>", Me.m_owner.LexSource.Mask)
            Dim tar As String = If(Me.m_owner.LexTarget Is Nothing, "<mask>", Me.m_owner.LexTarget.Mask)
            ' Example: if a mask's text is 30 wide, Max(50, 30 + 10) gives 50; if it is 60 wide,
            ' the box becomes 70.
            Dim src_w As Single = Math.Max(50.0F, GH_FontServer.StringWidth(src, GH_FontServer.Standard) + 10.0F)
            Dim tar_w As Single = Math.Max(50.0F, GH_FontServer.StringWidth(tar, GH_FontServer.Standard) + 10.0F)

            ' With the pivot at (0,0) and widths 50 and 70, the source box spans x 0 to 50, the
            ' icon box spans 52 to 76 and the target box spans 78 to 148. All three are 24 high,
            ' so the bounding box is 148 by 24.
            Me._source_rec = New RectangleF(Me.m_pivot.X, Me.m_pivot.Y, src_w, 24.0F)
            Me.m_contentbox = New RectangleF(Me._source_rec.Right + 2.0F, Me.m_pivot.Y, 24.0F, 24.0F)
            Me._target_rec = New RectangleF(Me.m_contentbox.Right + 2.0F, Me.m_pivot.Y, tar_w, 24.0F)
            Me.m_boundingbox = RectangleF.Union(Me._source_rec, Me._target_rec)
        End Sub

        Protected Overrides Sub Render_CreateUIObjects(iCanvas As GH_Canvas)

            ' All three capsules share one palette, which switches to the error palette only when
            ' the owner's runtime message level is Error. Warnings keep the normal palette.
            Dim src_pal As GH_Palette = GH_Palette.Normal
            Dim msg_level As GH_RuntimeMessageLevel = Me.m_owner.RuntimeMessageLevel

            If msg_level = GH_RuntimeMessageLevel.Error Then
                src_pal = GH_Palette.Error
            End If

            If _icon_Box Is Nothing Then _icon_Box = GH_Capsule.CreateCapsule(MyBase.ContentBox, src_pal)

            If _source_box Is Nothing Then
                _source_box = GH_Capsule.CreateCapsule(Me._source_rec, src_pal)
                _source_box.Font = GH_FontServer.Standard

                ' The input grip goes on the source capsule and the output grip on the target
                ' capsule, so incoming wires attach on the left and outgoing wires on the right.
                _source_box.AddInputGrip(Me.InputGrip.Y)

                If Me.m_owner.LexSource Is Nothing Then
                    _source_box.Text = "<mask>"
                Else
                    _source_box.Text = Me.m_owner.LexSource.Mask
                End If
            End If

            If _target_box Is Nothing Then
                _target_box = GH_Capsule.CreateCapsule(Me._target_rec, src_pal)
                _target_box.Font = GH_FontServer.Standard

                _target_box.AddOutputGrip(Me.OutputGrip.Y)

                If Me.m_owner.LexTarget Is Nothing Then
                    _target_box.Text = "<mask>"
                Else
                    _target_box.Text = Me.m_owner.LexTarget.Mask
                End If
            End If

        End Sub

        Protected Overrides Sub Render_Internal(iCanvas As GH_Canvas, iChannel As GH_CanvasChannel)

            ' Wires are drawn on their own channel from the owner's sources, using the owner's
            ' wire display setting.
            If (iChannel = GH_CanvasChannel.Wires) Then
                Me.RenderConnections(iCanvas.Painter, Me.m_owner.Sources, Me.m_owner.WireDisplay)
            End If

            If (iChannel = GH_CanvasChannel.Objects) Then
                ' Uses the capsules built by Render_CreateUIObjects. The icon is drawn last so
                ' that it sits on top of the icon capsule.
                Me._source_box.Render(iCanvas.Graphics, Me.Selected, False, False)
                Me._target_box.Render(iCanvas.Graphics, Me.Selected, False, False)
                Me._icon_Box.Render(iCanvas.Graphics, Me.Selected, False, False)

                Call GH_GraphicsUtil.RenderCenteredIcon(iCanvas.Graphics, Me.ContentBox, Me.m_owner.Icon_24x24)
            End If

        End Sub

    End Class

    Public Class GH_PathLexer_OBSOLETE
        Inherits GH_Param(Of IGH_Goo)

        ''' <summary>
        ''' Default masks: the source captures path element A and item index i. The target makes i
        ''' the path and A the item index, which per the help text swaps path and item indices.
        ''' </summary>
        Private m_lex_source As GH_Lexer = New GH_Lexer("{A}(i)")
        Private m_lex_target As GH_Lexer = New GH_Lexer("{i}(A)")

        Public Sub New()

            ' Access is set to tree so that whole data trees, not single items, reach the lexical
            ' replace.
            MyBase.New(New GH_InstanceDescription("Path Mapper", "Path Mapper", "Perform lexical operations on data trees.", "Sets", "Tree"))

            MyBase.Access = GH_ParamAccess.tree

        End Sub

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Hidden exposure keeps the parameter off the component tabs, while its Guid still
                ' lets existing files load it.
                Return GH_Exposure.hidden
            End Get
        End Property

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_PathLexerAttributes_OBSOLETE(Me)
        End Sub

        ''' <summary>
        ''' Empty items are created as GH_ObjectWrapper, so any IGH_Goo type can pass through.
        ''' </summary>
        Protected Overrides Function InstantiateT() As IGH_Goo
            Return New GH_ObjectWrapper()
        End Function

        Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{D9C68D37-21F9-48e8-84D1-D957ECC98AE8}")
            End Get
        End Property

        ''' <summary>
        ''' Setting a new lexer does not expire the layout or the solution. The editor methods below
        ''' do the recompute themselves after they change a field.
        ''' </summary>
        Public Property LexSource As GH_Lexer
            Get
                Return Me.m_lex_source
            End Get
            Set(value As GH_Lexer)
                Me.m_lex_source = value
            End Set
        End Property

        Public Property LexTarget As GH_Lexer
            Get
                Return Me.m_lex_target
            End Get
            Set(value As GH_Lexer)
                Me.m_lex_target = value
            End Set
        End Property

        Public Overrides ReadOnly Property InstanceDescription As String
            Get

                ' A missing lexer is reported as "unset" rather than failing, which covers masks
                ' that could not be read back from a file.
                Dim source As String = "unset"
                Dim target As String = "unset"

                If (Me.m_lex_source IsNot Nothing) Then source = Me.m_lex_source.Mask
                If (Me.m_lex_target IsNot Nothing) Then target = Me.m_lex_target.Mask

                Dim info As String = String.Format("Source mask: {0}", source)
                info += lf
                info += String.Format("Target mask: {0}", target)

                Return info

            End Get
        End Property

        Public Overrides ReadOnly Property Kind As GH_ParamKind
            Get
                Return GH_ParamKind.floating
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page as HTML. It starts with the description and mask syntax rules, adds
        ''' three one-column tables of example masks and a remark about the extra target
        ''' placeholders, then wraps everything in a GH_HtmlFormatter for this object.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim t As String

            t = Me.Description & " "
            t += "Lexical operations are logical mappings between data paths and indices which are defined by textual masks and patterns. For example, you could define a lexical rule like ""Take the original path but ignore the last index"" using the English language. This would be very readable to human beings, but not so for computers. Since we're the intelligent ones, it's only fair that we adapt. <BR><BR>"
            t += lf
            t += "Lexical rules must adhere to very specific syntax restrictions:<BR>"
            t += lf
            t += "<ol>"
            t += lf
            t += "<li>The mask must contain both a path <i>and</i> an item segment.</li>"
            t += lf
            t += "<li>The path segment must consist of <i>at least</i> one element.</li>"
            t += lf
            t += "<li>The item segment must consist of <i>exactly</i> one element.</li>"
            t += lf
            t += "<li>The path segment items must be semi-colon separated.</li>"
            t += lf
            t += "<li>The path segment items must be encapsulated with curly brackets.</li>"
            t += lf
            t += "<li>The item segment must be encapsulated with round brackets.</li>"
            t += lf
            t += "<li>Any placeholder variables may only be defined once.</li>"
            t += lf
            t += "</ol>"
            t += lf
            t += lf
            t += "Furthermore, whether or not a Lexical Mask is considered valid depends on where it is used. If the mask is used to create a lexical pattern, (i.e. a source mask), you are only allowed to use placeholders for path and item indices. If however the mask is used to mutate a lexical pattern, (i.e. a target mask) then every element can be written in the form of a constant number, a placeholder or an expression.<BR><BR>"
            t += lf
            t += "The following are all valid source masks:<BR>"
            t += lf

            ' Four rows by one column, where row 0 holds the table title and rows 1 to 3 hold
            ' examples.
            Dim table1 As GH_HtmlTable = New GH_HtmlTable(4, 1, True)
            table1(0)(0) = "Valid Source Masks"
            table1(1)(0) = "{A}(i)"
            table1(2)(0) = "{A;B}(i)"
            table1(3)(0) = "{first;second}(index)"

            t += table1.FormatHtml() + "<BR></BR>" + lf

            t += "In the table above, ""A"", ""B"", ""i"", ""first"", ""second"" and ""index"" are all <i>placeholders</i>. Placeholders are names we define when writing the pattern. Placeholder names must adhere to the same rules as variable names in Grasshopper expressions.<BR><BR>" + lf

            Dim table2 As GH_HtmlTable = New GH_HtmlTable(4, 1, True)
            table2(0)(0) = "Invalid Source Masks"
            table2(1)(0) = "{}(i)"
            table2(2)(0) = "{A;}(i)"
            table2(3)(0) = "{first;second}"

            t += table2.FormatHtml() + "<BR><BR>" + lf

            t += "The first mask is invalid because is does not define any path elements, the second mask is invalid because if has a rogue semi-colon and the third mask is invalid because it lacks an item element.<BR><BR>" + lf

            t += "Target Masks are more flexible, since they are evaluated rather than declarative. Given the above three valid Source Masks, these would all be valid Target Masks:<BR>" + lf

            Dim table3 As GH_HtmlTable = New GH_HtmlTable(4, 1, True)
            table3(0)(0) = "Target Masks"
            table3(1)(0) = "{0}(i)"
            table3(2)(0) = "{i}(B)"
            table3(3)(0) = "{10*first+second}(index)"

            t += table3.FormatHtml() + "<BR><BR>" + lf

            t += "When used in conjunction, the first Source and the first Target mask will effectively flatten an entire data tree into a single branch with path {0}. But since it maintains item indices (""(i)"" is the item segment in both the Source and the Target), it will overwrite the items in the first branch with the items in the second branch which happen to have the same index." +
                 "<BR><BR>The second Source and Target masks combine two operations, namely stripping the first part of the path (""A"" is not present in the Target mask, thus it disappears), <i>and</i> inverting the item and path indices. This mask combination will 'flip' a data matrix along the diagonal.<BR><BR>"

            Dim compo_blob As GH_HtmlFormatter = New GH_HtmlFormatter(Me, Me.Name, t)

            With compo_blob
                .AddRemark("There are additional placeholders available for target masks which allows you to track your overall progress in the data tree iteration.<BR>" + lf +
                           "The ""path_index"" placeholder is an integer which is incremented for every new data tree branch that gets loaded. For example the ""{path_index}(i)"" target mask would simplify all branches in the entire tree, while keeping all branches separate.<BR>" +
                           "The ""path_count"" placeholder represents the total number of branches in the current tree.<BR>" + lf +
                           "The ""item_count"" placeholder represents the total number of items in the current branch.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            End With

            Return compo_blob.HtmlFormat()
        End Function

        ''' <summary>
        ''' Existing data is cleared first because each source's remapped tree is added into the
        ''' same m_data. Several sources therefore merge into one tree, and matching paths and
        ''' indices from later sources can land on earlier ones.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_FromSources()

            Me.m_data.Clear()

            For ii As Integer = 0 To Me.SourceCount - 1
                Dim src As IGH_Param = Me.Sources(ii)
                ' Each source is made to collect its own data before its volatile data is read.
                src.CollectData()

                ' A failed replace for one source becomes an error message, which turns the
                ' capsules red, and the loop goes on with the remaining sources. The phase is set
                ' to Computed whether or not anything failed.
                Try
                    GH_Lexer.PerformLexicalReplace(Of IGH_Goo)(Me.m_lex_source, Me.m_lex_target, src.VolatileData, Me.m_data)
                Catch ex As Exception
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message)
                End Try
            Next
            Me.Phase = GH_SolutionPhase.Computed

        End Sub

        ''' <summary>
        ''' The dialog starts with the current mask when there is one. Only OK applies the change;
        ''' Cancel leaves everything untouched.
        ''' </summary>
        Public Sub ShowSourceMaskEditor()
            Dim dlg As GH_LexerMaskEditor = New GH_LexerMaskEditor()

            If (Me.m_lex_source IsNot Nothing) Then
                dlg.txtMask.Text = Me.m_lex_source.Mask
            End If

            GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
            Dim rs As DialogResult = dlg.ShowDialog

            If (rs = DialogResult.OK) Then
                ' Autosave and the undo record happen before the field is replaced, so the undo
                ' event holds the old mask. ExpireSolution(True) then recomputes with the new
                ' lexer.
                Me.TriggerAutoSave()
                Me.RecordUndoEvent("Source mask")
                Me.m_lex_source = New GH_Lexer(dlg.txtMask.Text)
                Me.ExpireSolution(True)
            End If
        End Sub

        ''' <summary>
        ''' Mirror of ShowSourceMaskEditor for the target mask, with its own undo label.
        ''' </summary>
        Public Sub ShowTargetMaskEditor()
            Dim dlg As GH_LexerMaskEditor = New GH_LexerMaskEditor()

            If (Me.m_lex_target IsNot Nothing) Then
                dlg.txtMask.Text = Me.m_lex_target.Mask
            End If

            GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
            Dim rs As DialogResult = dlg.ShowDialog

            If (rs = DialogResult.OK) Then
                Me.TriggerAutoSave()
                Me.RecordUndoEvent("Target mask")
                Me.m_lex_target = New GH_Lexer(dlg.txtMask.Text)
                Me.ExpireSolution(True)
            End If
        End Sub

        ''' <summary>
        ''' Only the mask strings are stored, under Lex_Source and Lex_Target, and each key is
        ''' skipped when its lexer is Nothing. Read rebuilds the lexers from these strings.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            If (Me.m_lex_source IsNot Nothing) Then
                writer.SetString("Lex_Source", Me.m_lex_source.Mask)
            End If

            If (Me.m_lex_target IsNot Nothing) Then
                writer.SetString("Lex_Target", Me.m_lex_target.Mask)
            End If

            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            Me.m_lex_source = Nothing
            Me.m_lex_target = Nothing

            Dim src As String = Nothing
            Dim tar As String = Nothing

            ' A missing key leaves the string Nothing, and it is still passed to the GH_Lexer
            ' constructor below.
            If (reader.ItemExists("Lex_Source")) Then src = reader.GetString("Lex_Source")
            If (reader.ItemExists("Lex_Target")) Then tar = reader.GetString("Lex_Target")

            ' Each mask is parsed in its own Try, so a bad source mask does not stop the target
            ' mask from loading. Failures are added as error messages to the reader rather than
            ' thrown.
            Try

                Me.m_lex_source = New GH_Lexer(src)

            Catch ex As Exception
                reader.AddMessage("Lexical source mask failed to deserialize: " & src, GH_Message_Type.error)
            End Try

            Try

                Me.m_lex_target = New GH_Lexer(tar)

            Catch ex As Exception
                reader.AddMessage("Lexical target mask failed to deserialize: " & tar, GH_Message_Type.error)
            End Try

            ' The base parameter data is read after the masks, and its result becomes the result
            ' of this method.
            Return MyBase.Read(reader)
        End Function

    End Class

End Namespace
