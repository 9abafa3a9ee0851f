' Rewrites the paths and item indices of incoming data trees using an ordered list of
' source/target mask pairs. The pairs come from the preset Create...Mapping methods or from the
' editor dialog, and Read/Write store them as plain mask strings. The presets build one source
' mask for each distinct path length found on the inputs. During collection, when pairs exist,
' every non-empty source tree is run through each pair in turn into this parameter's data; with no
' pairs, the base collection passes data through unchanged. Menu handlers record an undo event,
' replace the pairs, then expire the solution so the new mapping takes effect.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Provides a GH_Param&lt;T&gt; derived class with lexical mapping functionality.
  ''' </summary>
  Public Class GH_PathMapper
    Inherits GH_Param(Of IGH_Goo)

#Region " Constructors "
    ''' <summary>
    ''' Creates a new instance of the GH_PathMapper component.
    ''' </summary>
    Public Sub New()
      ' Tree access lets whole trees arrive at once, since mappings work across branches rather
      ' than item by item; Optional keeps an unconnected mapper from being treated as missing
      ' input.
      MyBase.New(New GH_InstanceDescription("路径映射器", "路径映射器", "对数据树执行词汇操作。", "Sets", "数据树"))
      Access = GH_ParamAccess.tree
      [Optional] = True
    End Sub
    ''' <summary>
    ''' Creates new instances of the GH_PathMapperAttributes class.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_PathMapperAttributes(Me)
    End Sub
    ''' <summary>
    ''' Object wrapper used as the element instance, so the parameter is not tied to one specific
    ''' goo type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_Goo
      Return New Types.GH_ObjectWrapper
    End Function
#End Region

#Region " IGH_Object Interface "
    ''' <summary>
    ''' Gets the exposure level of the path mapper input plug.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Tertiary exposure combined with the dropdown flag through a bitwise Or.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Gets the object's icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_PathLexer_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique component GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{F9B89A46-BC5D-4f7a-9A6F-134F93AC3AF9}")
      End Get
    End Property
#End Region

#Region " Lexer Properties "
    ''' <summary>
    ''' Ordered mask pairs applied during collection. Read and the editor replace the whole list
    ''' rather than editing it, and Lexers hands out this live list, not a copy.
    ''' </summary>
    Private m_lexers As List(Of GH_LexerCombo) = New List(Of GH_LexerCombo)
    Public ReadOnly Property Lexers As List(Of GH_LexerCombo)
      Get
        Return Me.m_lexers
      End Get
    End Property
#End Region

#Region " Instance Description Methods "
    ''' <summary>
    ''' Gets a summary string which describes the values stored in this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        ' Shows the mask pairs, one "source → target" line each, instead of a data summary.
        Return Me.VolatileDataDescription
      End Get
    End Property

    ''' <summary>
    ''' Gets the descriptive kind of the object.
    ''' </summary>
    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    ''' <summary>
    ''' Builds the help page: the base description, the mask grammar rules, tables of valid source
    ''' masks, invalid source masks and target masks, and a remark on the path_index, path_count and
    ''' item_count placeholders.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim str As String = MyBase.Description & " "
      str = str & "词汇操作是数据路径和索引之间的逻辑映射，它们是由文本(词汇)掩码和模式定义的。例如，你可以使用中文定义一个词汇规则，像""使用原始路径，但是忽略最后一个索引""。这对人类来说是很容易读懂的，但对于计算机来说却不是这样。只有你聪明你才能适应这个。 <BR><BR>" & Environment.NewLine & "词汇规则必须遵守非常具体的语法限制:<BR>" & Environment.NewLine & "<ol>" & Environment.NewLine & "<li>掩码必须包含一个(且仅一个)路径段。</li>" & Environment.NewLine & "<li>路径段必须包含<i>至少</i>一个元素。</li>" & Environment.NewLine & "<li>掩码最多可以包含一个项目段。</ li>" & Environment.NewLine & "<li>项目段必须 <i>恰好只</i>包含一个元素。</li>" & Environment.NewLine & "<li>路径段必须以分号分隔。</li>" & Environment.NewLine & "<li>路径段必须用大括号括住。</li>" & Environment.NewLine & "<li>项目段必须用小括号括住。</li>" & Environment.NewLine & "<li>任何占位符变量只能被定义一次。</li>" & Environment.NewLine & "</ol>" & Environment.NewLine & Environment.NewLine & "此外，词汇掩码是否被视为有效取决于它在哪里被使用。若该掩码用于创建词汇模式(即来源掩码)，则只允许使用占位符表示路径和项目索引。然而，若掩码用于突变词汇模式(即目标掩码)，则每个元素都可以" & Environment.NewLine & "以下是全部有效的来源掩码:<BR>" & Environment.NewLine
      Dim hTable As New Grasshopper.GUI.HTML.GH_HtmlTable(4, 1, True)
      hTable(0)(0) = "有效来源掩码(不支持中文)"
      hTable(1)(0) = "{A}"
      hTable(2)(0) = "{A;B}(i)"
      hTable(3)(0) = "{first;second}(index)"
      str = str & hTable.FormatHtml & "<BR></BR>" & Environment.NewLine & "在上表中，""A"",""B"",""i"",""first"",""second""和""index"" 都是 <i>占位符</i>。 占位符是我们在编写模式时定义的名称。 占位符名称必须遵守与Grasshopper表达式中变量名称相同的规则。当省略项目段(例如第一个例子中)时，相应分枝中的全部项目将添加到输出。<BR><BR>" & Environment.NewLine
      hTable = New Grasshopper.GUI.HTML.GH_HtmlTable(4, 1, True)
      hTable(0)(0) = "无效来源掩码"
      hTable(1)(0) = "{}(i)"
      hTable(2)(0) = "{A;}(i)"
      hTable(3)(0) = "{first;second}{i}"
      str = str & hTable.FormatHtml & "<BR><BR>" & Environment.NewLine & "第一个掩码的无效是因为没有定义任何路径元素；第二个掩码的无效是因为有多余的分号；而第三个掩码的无效是因为它的项目段使用了大括号，而非小括号。<BR><BR>" & Environment.NewLine & "目标掩码更灵活，因为它们是用于评估而非说明的。鉴于上述三个有效的来源掩码，这些都将是有效的目标掩码:<BR>" & Environment.NewLine
      Dim hTable2 As New Grasshopper.GUI.HTML.GH_HtmlTable(4, 1, True)
      hTable2(0)(0) = "目标掩码"
      hTable2(1)(0) = "{0}"
      hTable2(2)(0) = "{i}(B)"
      hTable2(3)(0) = "{10*first+second}(index)"
      str = str & hTable2.FormatHtml & "<BR><BR>" & Environment.NewLine & "当连接使用时，第一对来源和目标掩码将收集数据树中只有一层路径的全部分枝，并将它们摊平到路径为{0}的单个分枝中。<BR><BR>第二对来源和目标掩码组合两个操作，即剥离路径的第一层(""A"" 不存在于目标掩码中，因此它消失), <i>和</i> 反转项目和路径索引。该掩码组合将沿对角线""翻转""数据矩阵。<BR><BR>"
      Dim format As New GH_HtmlFormatter(Me, MyBase.Name, str)
      format.AddRemark("还有可用于目标掩码的其他占位符，可让你跟踪数据树迭代中的整体进度。<BR>" & Environment.NewLine & """path_index""占位符是一个整数，它因加载的每个新数据树分枝而递增。例如，""{path_index}"" 目标掩码将简化整个树中的全部分枝，同时保持全部分枝分开。<BR>""path_count""占位符表示当前树中的分枝总数。<BR>" & Environment.NewLine & """item_count""占位符表示当前分枝中的项数.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return format.HtmlFormat
    End Function
#End Region

#Region " Mapping Methods "
    ''' <summary>
    ''' Union of the paths currently held by all sources, without duplicates. The SortedList orders
    ''' them through GH_Path comparison, and its Boolean values are never read. Sources are read as
    ''' they are, without being collected first.
    ''' </summary>
    Private Function GetSourcePaths() As List(Of GH_Path)
      Dim tmp As New SortedList(Of GH_Path, Boolean)()
      For Each p As IGH_Param In MyBase.Sources
        For Each path As GH_Path In p.VolatileData.Paths
          If Not tmp.ContainsKey(path) Then
            tmp.Add(path, True)
          End If
        Next
      Next
      ' Copies the sorted keys so callers get an independent list.
      Return New List(Of GH_Path)(tmp.Keys)
    End Function
    ''' <summary>
    ''' Returns one brace-wrapped mask per distinct path length, in the order lengths first appear
    ''' in the sorted paths. For example, paths of lengths 2, 2 and 1 give two masks, with two and
    ''' then one placeholder names joined by semicolons. No paths gives an empty list.
    ''' </summary>
    Private Function GetInputMapping(ByVal includeItemIndices As Boolean) As List(Of String)
      Dim rc As New List(Of String)
      Dim paths As List(Of GH_Path) = GetSourcePaths()
      If paths.Count = 0 Then
        Return rc
      End If

      Dim pattern As New GH_StringPattern("ABCDEFGHJKLMNOPQRSTUVWXYZ", 3)
      Dim lengths As New List(Of Integer)()
      For Each p As GH_Path In paths
        ' A length already seen would only produce the same mask again.
        If lengths.Contains(p.Length) Then
          Continue For
        End If

        lengths.Add(p.Length)
        ' Reset so every mask draws its names from the start of the pattern; each mask is matched
        ' on its own, so the masks can reuse the same names.
        pattern.Reset()
        Dim path_vars As New List(Of String)
        For i As Integer = 1 To p.Length
          path_vars.Add(pattern.Next())
        Next

        Dim str As String = "{" & String.Join(";", path_vars) & "}"
        ' Optional item segment; every preset here passes False and adds its own "(i)" only where
        ' the target needs the item index.
        If includeItemIndices Then
          str += "(i)"
        End If
        rc.Add(str)
      Next

      Return rc
    End Function
    ''' <summary>
    ''' Creates a default mapping scheme. This mapping mimics the topological layout of the input data.
    ''' </summary>
    Public Sub CreateDefaultMapping()
      ' Identity pairs. Clearing first means that with no input paths the list stays empty and
      ' collection falls back to plain pass-through.
      m_lexers.Clear()

      Dim inputs As List(Of String) = GetInputMapping(False)
      If inputs.Count = 0 Then
        Return
      End If

      For Each key As String In inputs
        m_lexers.Add(New GH_LexerCombo(key, key))
      Next
    End Sub
    ''' <summary>
    ''' Creates a zero mapping which will discard the original structure and place all items in a single branch.
    ''' </summary>
    Public Sub CreateFlattenMapping()
      m_lexers.Clear()

      Dim inputs As List(Of String) = GetInputMapping(False)
      If inputs.Count = 0 Then
        Return
      End If

      For Each key As String In inputs
        ' Every path length maps to the single path {0}, which gathers all branches into one.
        m_lexers.Add(New GH_LexerCombo(key, "{0}"))
      Next
    End Sub
    ''' <summary>
    ''' Creates a graft mapping which moves every item to it's own branch.
    ''' </summary>
    Public Sub CreateGraftMapping()
      m_lexers.Clear()

      Dim inputs As List(Of String) = GetInputMapping(False)
      If inputs.Count = 0 Then
        Return
      End If

      For Each key As String In inputs
        ' The source gains the item placeholder i, and i is inserted as the last path element
        ' before the closing brace. For example, a one-name mask {X} becomes {X}(i) → {X;i}, so
        ' each item lands in its own branch.
        m_lexers.Add(New GH_LexerCombo(key & "(i)", key.Replace("}", ";i}")))
      Next
    End Sub
    ''' <summary>
    ''' Creates a reverse mapping which reverses every path.
    ''' </summary>
    Public Sub CreateReverseMapping()
      m_lexers.Clear()

      Dim inputs As List(Of String) = GetInputMapping(False)
      If inputs.Count = 0 Then
        Return
      End If

      For Each key As String In inputs
        ' Paths are kept, and each item index is mirrored. With item_count 5, i = 0 maps to 4 and
        ' i = 4 maps to 0.
        m_lexers.Add(New GH_LexerCombo(key & "(i)", key & "(item_count - 1 - i)"))
      Next
    End Sub
    ''' <summary>
    ''' Creates a Renumber mapping which maps every branch to a new data path computed by the overall branch index.
    ''' </summary>
    Public Sub CreateRenumberMapping()
      m_lexers.Clear()

      Dim inputs As List(Of String) = GetInputMapping(False)
      If inputs.Count = 0 Then
        Return
      End If

      For Each key As String In inputs
        ' Each branch maps to a one-element path given by its running branch counter, whatever its
        ' original depth.
        m_lexers.Add(New GH_LexerCombo(key, "{path_index}"))
      Next
    End Sub
    ''' <summary>
    ''' Creates a trim mapping which causes all branches to collapse into their parent paths.
    ''' </summary>
    Public Sub CreateTrimMapping()
      m_lexers.Clear()

      Dim inputs As List(Of String) = GetInputMapping(False)
      If inputs.Count = 0 Then
        Return
      End If

      ' Strips the braces, splits the placeholder names on semicolons, drops the last name and
      ' rewraps the rest. For example {X;Y;Z} → {X;Y}.
      For Each key As String In inputs
        Dim str As String = key
        str = str.Replace("{", String.Empty)
        str = str.Replace("}", String.Empty)
        Dim v() As String = str.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        ' A one-element path has no parent to collapse into, so no pair is made for that length.
        If v.Length >= 2 Then
          Array.Resize(v, v.Length - 1)
          str = "{" & String.Join(";", v) & "}"
          m_lexers.Add(New GH_LexerCombo(key, str))
        End If
      Next
    End Sub
    ''' <summary>
    ''' Creates a simple mapping which merges as many adjecent branches as possible.
    ''' </summary>
    Public Sub CreateSimplifyMapping()
      m_lexers.Clear()

      Dim paths As List(Of GH_Path) = GetSourcePaths()
      Dim inputs As New List(Of String)
      If paths.Count = 0 Then
        Return
      End If

    End Sub
#End Region

#Region " Overrides "
    ''' <summary>
    ''' Replaces base collection only when pairs exist; otherwise the base collection handles the
    ''' data unchanged.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Reasserted on every collection so the mapper stays optional.
      [Optional] = True
      If m_lexers.Count = 0 Then
        MyBase.CollectVolatileData_FromSources()
        Return
      End If

      ' Pairs write into the existing data store, so it must be emptied first or results from the
      ' previous solution would remain.
      Me.VolatileData.Clear()
      For Each src As IGH_Param In MyBase.Sources
        ' Upstream parameters that have not reached the Computed phase are collected here, so
        ' their data exists before it is mapped.
        If src.Phase < GH_SolutionPhase.Computed Then
          src.CollectData()
        End If

        If src.VolatileData.IsEmpty Then
          Continue For
        End If

        For Each lc As GH_LexerCombo In m_lexers
          ' Each pair reads the same source tree and writes into this parameter's m_data, so
          ' results from all pairs and all sources build up in one tree.
          GH_Lexer.PerformLexicalReplace(Of IGH_Goo)(lc.Source, lc.Target, src.VolatileData, m_data)
        Next
      Next

      ' Set by hand because the base collection, which would normally advance the phase, was
      ' skipped.
      Phase = GH_SolutionPhase.Collected
    End Sub
#End Region

#Region " UI Methods "
    Public Overrides Function AppendMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown) As Boolean
      Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "映射编辑器(&M)...", AddressOf Menu_MappingEditorClicked)
      item.ToolTipText = "打开映射编辑器"
      item.Font = GH_FontServer.NewFont(item.Font, Drawing.FontStyle.Bold)

      ' Presets build their masks from the current input paths, so they are disabled when there
      ' are none to read.
      Dim hasPaths As Boolean = Me.GetSourcePaths().Count > 0

      Dim item_defaultMap As ToolStripMenuItem = Menu_AppendItem(menu, "创建空值映射(&C)", AddressOf Me.Menu_CreateDefaultClicked, hasPaths)
      Dim item_flattenMap As ToolStripMenuItem = Menu_AppendItem(menu, "创建摊平映射(&C)", AddressOf Me.Menu_CreateFlattenClicked, hasPaths)
      Dim item_graftMap As ToolStripMenuItem = Menu_AppendItem(menu, "创建升枝映射(&C)", AddressOf Me.Menu_CreateGraftClicked, hasPaths)
      Dim item_trimMap As ToolStripMenuItem = Menu_AppendItem(menu, "创建修剪映射(&C)", AddressOf Me.Menu_CreateTrimClicked, hasPaths)
      Dim item_reverseMap As ToolStripMenuItem = Menu_AppendItem(menu, "创建倒转映射(&C)", AddressOf Me.Menu_CreateReverseClicked, hasPaths)
      Dim item_renumberMap As ToolStripMenuItem = Menu_AppendItem(menu, "创建重编号映射(&C)", AddressOf Me.Menu_CreateRenumberClicked, hasPaths)

      item_defaultMap.ToolTipText = "创建一个不会改变树的映射"
      item_flattenMap.ToolTipText = "创建一个摊平整棵树的映射"
      item_graftMap.ToolTipText = "创建一个升枝树中全部项的映射"
      item_trimMap.ToolTipText = "创意一个修剪全部路径最后一个元素的映射"
      item_reverseMap.ToolTipText = "创建一个倒转全部分枝中项顺序的映射"
      item_renumberMap.ToolTipText = "创建一个将全部分枝重编号的映射"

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
      ' Undo is recorded before the pairs are replaced, so undoing brings back the previous
      ' mapping; each handler below follows the same order.
      MyBase.RecordUndoEvent("默认映射")
      Me.CreateDefaultMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateFlattenClicked(ByVal sender As Object, ByVal e As EventArgs)
      MyBase.RecordUndoEvent("摊平映射")
      Me.CreateFlattenMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateGraftClicked(ByVal sender As Object, ByVal e As EventArgs)
      MyBase.RecordUndoEvent("升枝映射")
      Me.CreateGraftMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateTrimClicked(ByVal sender As Object, ByVal e As EventArgs)
      MyBase.RecordUndoEvent("修剪映射")
      Me.CreateTrimMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateReverseClicked(ByVal sender As Object, ByVal e As EventArgs)
      MyBase.RecordUndoEvent("倒转映射")
      Me.CreateReverseMapping()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_CreateRenumberClicked(ByVal sender As Object, ByVal e As EventArgs)
      MyBase.RecordUndoEvent("重编号映射")
      Me.CreateRenumberMapping()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Displays the lexer editor.
    ''' </summary>
    Public Sub DisplayLexerEditor()
      ' Modal editor seeded with the current pairs. Only an OK result changes anything.
      Dim form As New GH_LexerComboEditor
      GH_WindowsFormUtil.CenterFormOnCursor(form, True)
      form.Lexers = Me.Lexers
      Dim rc As DialogResult = form.ShowDialog(Instances.DocumentEditor)
      If rc = DialogResult.OK Then
        ' Autosave and the undo record happen before the list is swapped, so both capture the old
        ' mapping.
        Me.TriggerAutoSave()
        Me.RecordUndoEvent("词汇修改")
        Try
          Dim lexers As List(Of GH_LexerCombo) = form.Lexers
          m_lexers = lexers
        Catch ex As Exception
          ' A failure to read the edited pairs is reported through a tracing assertion, and the
          ' solution is still expired afterwards.
          Tracing.Assert(New Guid("{D3C8329D-5B71-452a-B557-483E47F0214D}"), "词法分析无法解析")
        End Try
        ExpireSolution(True)
      End If
    End Sub
#End Region

#Region " IO Methods "
    ''' <summary>
    ''' Gets a summary string which describes the values stored in this parameter.
    ''' </summary>
    Protected Overrides Function VolatileDataDescription() As String
      ' No pairs means no description, so the base falls back to its own text.
      If m_lexers Is Nothing Then Return Nothing
      If m_lexers.Count = 0 Then Return Nothing

      Dim sb As New System.Text.StringBuilder
      For Each lc As GH_LexerCombo In m_lexers
        sb.AppendLine(String.Format("{0} → {1}", lc.Source.Mask, lc.Target.Mask))
      Next
      Return sb.ToString
    End Function
    ''' <summary>
    ''' Reads/Writes the stored values to the archive.
    ''' </summary>
    ''' <param name="writer">A writer object to stream to.</param>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Stores the pair count, then each source and target mask under the indexed keys "source"
      ' and "target", before the base parameter data.
      Dim chunk As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("lexers")
      chunk.SetInt32("lexer_count", m_lexers.Count)
      For i As Integer = 0 To Me.Lexers.Count - 1
        chunk.SetString("source", i, m_lexers(i).Source.Mask)
        chunk.SetString("target", i, m_lexers(i).Target.Mask)
      Next
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Reads/Writes the stored values to the archive.
    ''' </summary>
    ''' <param name="reader">A reader object to stream from.</param>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' A new list is built so that a file without a "lexers" chunk loads with no pairs, which
      ' means pass-through behaviour.
      m_lexers = New List(Of GH_LexerCombo)()
      Dim chunk As GH_IO.Serialization.GH_IReader = reader.FindChunk("lexers")
      If chunk IsNot Nothing Then
        ' The stored count sets how many indexed mask pairs are read back and rebuilt into lexer
        ' combos.
        Dim count As Integer = chunk.GetInt32("lexer_count")
        For i As Integer = 0 To count - 1
          Dim src As String = chunk.GetString("source", i)
          Dim tgt As String = chunk.GetString("target", i)
          m_lexers.Add(New GH_LexerCombo(src, tgt))
        Next
      End If
      Return MyBase.Read(reader)
    End Function
#End Region
  End Class
End Namespace
