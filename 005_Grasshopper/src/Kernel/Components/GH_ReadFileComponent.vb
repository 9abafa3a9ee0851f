Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices
Imports System.IO
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System.CodeDom.Compiler
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Script

Namespace Grasshopper.Kernel.Components

  ''' <summary>
  ''' Reads the file named by its single input and outputs its content. It works in one of two
  ''' modes: the whole file as one string, or one item per line produced by a user-editable VB
  ''' parser. That parser is compiled when needed and kept until its code changes or the component
  ''' is read from a file.
  ''' </summary>
  Public Class GH_ReadFileComponent
    Inherits GH_Component

    ''' <summary>
    ''' Starts in per-line mode. Going through the PerLineParse setter also sets the "Per Line"
    ''' message shown on the component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Read File", "File", "Read the contents of a file", "Params", "Input")
      Me.PerLineParse = True
    End Sub

    ''' <summary>
    ''' Replaces any persistent data on input 0, which is the Param_FilePath added in
    ''' RegisterInputParams, with the given path.
    ''' </summary>
    Public Sub New(ByVal [file] As String)
      Me.New()
      Dim p As Parameters.Param_FilePath = DirectCast(Params.Input(0), Parameters.Param_FilePath)
      p.PersistentData.Clear()
      p.PersistentData.Append(New Types.GH_String([file]))
    End Sub

    ''' <summary>
    ''' Establishes the Attributes for this component
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      Me.m_attributes = New GH_ReadFileComponentAttributes(Me)
    End Sub

    ''' <summary>
    ''' Does a case-insensitive suffix test against the pipe-separated list in settings, which
    ''' defaults to txt, dat and csv. Empty entries from doubled or trailing pipes are dropped. No
    ''' dot is required, so "report.xcsv" matches the entry "csv".
    ''' </summary>
    Public Shared Function IsAcceptableFileFormat(ByVal filename As String) As Boolean
      Dim formats As String() = Instances.Settings.GetValue("FileParserFormats", "txt|dat|csv") _
          .Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
      For Each entry As String In formats
        If filename.EndsWith(entry, StringComparison.OrdinalIgnoreCase) Then
          Return True
        End If
      Next
      Return False
    End Function

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      Dim p As New Parameters.Param_FilePath()

      ' Item access means SolveInstance runs once per incoming path, and each run fills its own
      ' Content list.
      pManager.AddParameter(p, "File", "F", "Uri of file to read", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      ' Generic so that parser results of any type can pass through. Per-line mode gives one item
      ' per included line; total-file mode gives a single string.
      pManager.AddGenericParameter("Content", "C", "File content", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ReadFile_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.quarternary
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{6587FCBF-E3CF-480a-B2F5-641794474194}")
      End Get
    End Property

    ''' <summary>
    ''' Runs once before all iterations of a solution. All watchers are disposed here and AddWatcher
    ''' rebuilds them during SolveInstance, so only files read in the latest solution stay watched.
    ''' Compile messages stored by the last compilation are reposted on every solution, not only
    ''' after a fresh compile.
    ''' </summary>
    Protected Overrides Sub BeforeSolveInstance()
      Me.ClearWatchers()

      If (Me.Parser Is Nothing) Then
        ' The field initializer already supplies default code and Read always assigns a new
        ' instance, so this fallback only covers a Nothing assignment.
        If (Me.ParserCode Is Nothing) Then Me.ParserCode = GH_ParserCode.CreateDefaultCode()
        ' A failed compile leaves Parser as Nothing. Compilation is therefore tried again on the
        ' next solution, and SolveInstance reports the missing parser.
        Me.Parser = Me.CompileParser(Me.ParserCode)
      End If

      For Each errorText As String In Me.m_compileErrors
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], errorText)
      Next
      For Each errorText As String In Me.m_compileWarnings
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, errorText)
      Next
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' This check comes before the mode test, so total-file mode also produces nothing while the
      ' parser code does not compile.
      If (Me.Parser Is Nothing) Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "There is no valid parser available.")
        Return
      End If

      Dim filePath As String = Nothing
      ' When no path can be retrieved, this iteration ends with its output left empty.
      If Not (DA.GetData(Of String)(0, filePath)) Then Return

      ' A watcher failure is reported as an error, but the file is still read.
      Try
        ' AddWatcher skips paths already watched, so several iterations reading the same file
        ' share one watcher.
        Me.AddWatcher(filePath)
      Catch ex As System.Exception
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Could not create a file event watcher for: " & filePath)
      End Try

      If (Me.PerLineParse) Then
        Dim list As New List(Of IGH_Goo)()
        Dim stream As FileStream = Nothing
        Dim reader As StreamReader = Nothing
        Try
          stream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
          reader = New StreamReader(stream)

          ' Reads until ReadLine returns Nothing at end of file. Each line starts with action
          ' Include, and the parser can set a different action alongside its return value.
          While True
            Dim line As String = reader.ReadLine()
            If (line Is Nothing) Then Exit While

            Dim action As GH_LineParserAction = GH_LineParserAction.Include
            Dim value As Object = Me.Parser.ParseLine(line, action)

            ' Ignore drops the line and Abort stops reading while keeping the items collected so
            ' far. Any other action adds the result.
            Select Case action
              Case GH_LineParserAction.Ignore
                Continue While
              Case GH_LineParserAction.Abort
                Exit While
            End Select

            ' A Nothing result is still added as a null item, so the line keeps its place in the
            ' output.
            If (value Is Nothing) Then
              list.Add(Nothing)
            Else
              ' Values GH_Convert can turn into goo become native Grasshopper types. Anything else
              ' is wrapped in GH_ObjectWrapper, so every included value reaches the output.
              Dim result As IGH_Goo = GH_Convert.ToGoo(value)
              If (result Is Nothing) Then
                result = New GH_ObjectWrapper(value)
              End If
              list.Add(result)
            End If
          End While
        Catch ex As System.Exception
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "File content parsing failed: " & filePath & Environment.NewLine & ex.Message)
        Finally
          If (stream IsNot Nothing) Then
            stream.Close()
            stream.Dispose()
            stream = Nothing
          End If
          If (reader IsNot Nothing) Then
            reader.Close()
            reader.Dispose()
            reader = Nothing
          End If
        End Try

        DA.SetDataList(0, list)
      Else
        Try
          ' Total-file mode bypasses the parser entirely and emits the whole text as one string
          ' item.
          Dim content As String = File.ReadAllText(filePath)
          DA.SetDataList(0, New String() {content})
        Catch ex As System.Exception
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "File content parsing failed: " & filePath & Environment.NewLine & ex.Message)
        End Try
      End If
    End Sub

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
      Dim first As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Parser…", AddressOf Menu_ParserClicked)
      first.Font = GH_FontServer.NewFont(first.Font, FontStyle.Bold)
      first.ToolTipText = "Write some VB code to parse non-standard files"

      ' The check mark mirrors the current PerLineParse value.
      GH_DocumentObject.Menu_AppendItem(menu, "Per Line", AddressOf Me.Menu_PerLineClicked, True, Me.PerLineParse).ToolTipText = "When checked, files will be parsed line by line"
    End Sub

    Public Sub Menu_PerLineClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo event is recorded before the toggle, so undo restores the previous mode.
      ' ExpireSolution(True) then recomputes with the new mode.
      Me.RecordUndoEvent("Per Line")
      Me.PerLineParse = Not Me.PerLineParse
      Me.ExpireSolution(True)
    End Sub

    Public Sub Menu_ParserClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The editor receives the template with the user lines spliced in. A new change handler is
      ' attached for each editor that is opened.
      Dim editor As New GH_ScriptEditor(GH_ScriptLanguage.VB, Me)
      editor.RegisterAssemblies(Nothing)
      editor.SetSourceCode(Me.ParserCode.GetCodeBlocks())
      editor.CenterFormOnCursor(True)
      AddHandler editor.SourceCodeChanged, New Grasshopper.GUI.Script.GH_ScriptEditor.SourceCodeChangedEventHandler(AddressOf ParserCodeChanged)
      editor.Show(Instances.DocumentEditor)
    End Sub

    ''' <summary>
    ''' The setter keeps the component message in sync, so the constructor, the menu toggle and Read
    ''' all update the label.
    ''' </summary>
    Public Property PerLineParse() As Boolean
      Get
        Return Me.m_perLineParse
      End Get
      Set(ByVal value As Boolean)
        Me.m_perLineParse = value
        If (Me.m_perLineParse) Then
          Me.Message = "Per Line"
        Else
          Me.Message = "Total File"
        End If
      End Set
    End Property

    Private m_perLineParse As Boolean = True

    Private Property ParserCode() As GH_ParserCode
      Get
        Return Me._ParserCode
      End Get
      Set(ByVal value As GH_ParserCode)
        Me._ParserCode = value
      End Set
    End Property
    Private _ParserCode As GH_ParserCode = GH_ParserCode.CreateDefaultCode()

    Public Property Parser() As GH_LineParser
      Get
        Return Me._Parser
      End Get
      Set(ByVal value As GH_LineParser)
        Me._Parser = value
      End Set
    End Property
    ''' <summary>
    ''' Holds the compiled parser instance. Nothing means BeforeSolveInstance must compile
    ''' ParserCode before the next solution.
    ''' </summary>
    Private _Parser As GH_LineParser

    Private Function CompileParser(ByVal code As GH_ParserCode) As GH_LineParser
      ' Clearing first means BeforeSolveInstance only reposts messages from the latest
      ' compilation.
      m_compileErrors.Clear()
      m_compileWarnings.Clear()

      Dim parms As New CompilerParameters()
      ' A new Guid in the file name keeps each compilation's output name unique.
      parms.OutputAssembly = (Path.GetTempPath() & Guid.NewGuid.ToString() & ".dll")
      parms.GenerateExecutable = False
      parms.GenerateInMemory = True
      parms.IncludeDebugInformation = True
      parms.TreatWarningsAsErrors = False
      parms.WarningLevel = 4
      parms.ReferencedAssemblies.AddRange(GH_ScriptEditor.DefaultAssemblyLocations().ToArray())
      ' System.dll: the parser code's embedded VB runtime needs System.ComponentModel.
      If Not parms.ReferencedAssemblies.Contains(GetType(System.ComponentModel.EditorBrowsableAttribute).Assembly.Location) Then parms.ReferencedAssemblies.Add(GetType(System.ComponentModel.EditorBrowsableAttribute).Assembly.Location)

      Dim cDom As New GH_VBCodeProvider()
      ' Compiles the template with the user lines spliced in by GetFullSource, not the user lines
      ' alone. The "Line n" numbers below therefore count lines of that full source.
      Dim results As CompilerResults = cDom.CompileAssemblyFromSource(parms, New String() {Me.ParserCode.GetFullSource()})

      If (results.Errors.Count > 0) Then
        For Each compileError As CompilerError In results.Errors
          If (compileError.IsWarning) Then
            m_compileWarnings.Add((String.Format("Line {0}: {1}", compileError.Line, compileError.ErrorText)))
          Else
            m_compileErrors.Add((String.Format("Line {0}: {1}", compileError.Line, compileError.ErrorText)))
          End If
        Next
      End If

      ' No assembly means compilation failed; the reasons are already in m_compileErrors.
      If (results.CompiledAssembly Is Nothing) Then Return Nothing

      ' Creates the first exported type assignable to GH_LineParser through its parameterless
      ' constructor. If there is none, Nothing is returned and the parser stays missing.
      Dim baseType As Type = GetType(GH_LineParser)
      Dim t As Type
      For Each t In results.CompiledAssembly.GetExportedTypes()
        If baseType.IsAssignableFrom(t) Then
          Return TryCast(Activator.CreateInstance(t), GH_LineParser)
        End If
      Next

      Return Nothing
    End Function

    Private Sub ClearWatchers()
      For Each watcher As GH_FileWatcher In Me.m_watchers
        watcher.Active = False
        watcher.Dispose()
      Next
      Me.m_watchers.Clear()
    End Sub

    Private Sub AddWatcher(ByVal filename As String)
      For Each watch As GH_FileWatcher In Me.m_watchers
        ' Uses PathComparer, so paths that this comparer treats as equal share a single watcher.
        If (GH_FilePathUtils.PathComparer.Equals(watch.Path, filename)) Then Return
      Next
      ' Subscribes to all watcher events; any change reported for the file calls FileChanged.
      Me.m_watchers.Add(GH_FileWatcher.CreateFileWatcher(filename, GH_FileWatcherEvents.All, New GH_FileWatcher.FileChangedSimple(AddressOf Me.FileChanged)))
    End Sub

    Private Sub FileChanged(ByVal file_path As String)
      ' Any change to a watched file expires and recomputes the whole solution.
      Me.ExpireSolution(True)
    End Sub

    Private ReadOnly m_compileErrors As New List(Of String)()
    Private ReadOnly m_compileWarnings As New List(Of String)()
    ''' <summary>
    ''' Rebuilt on every solution by ClearWatchers and AddWatcher.
    ''' </summary>
    Private m_watchers As New List(Of GH_FileWatcher)

    ''' <summary>
    ''' The user lines go into their own "UserCode" chunk. The compiled parser is not stored; it is
    ''' rebuilt from this code after Read.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim code As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("UserCode")
      Me.ParserCode.Write(code)

      writer.SetBoolean("PerLineParse", Me.PerLineParse)

      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Clearing Parser forces BeforeSolveInstance to compile the loaded code. Without a
      ' "UserCode" chunk the new code object stays empty, so the template compiles with no user
      ' lines rather than with the default body.
      Me.Parser = Nothing
      Me.ParserCode = New GH_ParserCode()

      Dim code As GH_IO.Serialization.GH_IReader = reader.FindChunk("UserCode")
      If (code IsNot Nothing) Then
        Me.ParserCode.Read(code)
      End If

      ' Files without the flag load in per-line mode.
      Me.PerLineParse = True
      If reader.ItemExists("PerLineParse") Then
        Me.PerLineParse = reader.GetBoolean("PerLineParse")
      End If

      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Holds the user's lines of the parser body. It merges them into the resource template, both
    ''' as compilable source and as editor blocks.
    ''' </summary>
    Private Class GH_ParserCode
      Implements GH_IO.GH_ISerializable

      Public Sub New()

      End Sub

      Public Shared Function CreateDefaultCode() As GH_ParserCode
        ' The default body includes every line and returns it unchanged.
        Dim result As New GH_ParserCode()
        result.UserCode.AddRange(New String() {
            "action = GH_LineParserAction.Include",
            "Return line",
            "",
            "'Parse the line and return some data that represents the line.",
            "'If the line cannot be parsed, you can return Nothing and",
            "'assign a different action.",
            "'The default implementation is to just return the line itself.",
            "'If you return types that implement IGH_Goo, this component",
            "'will work substantially faster.",
            ""
          })
        Return result
      End Function

      Public ReadOnly Property UserCode() As List(Of String)
        Get
          Return Me.m_code
        End Get
      End Property
      Private ReadOnly m_code As New List(Of String)()

      ''' <summary>
      ''' Marker strings searched for in template lines. A line containing ParseLineContent is
      ''' replaced as a whole by the user lines. The start and end markers are only erased, and
      ''' their lines are kept.
      ''' </summary>
      Private Const ParseLineStart As String = "{5A4F9E75-052F}"
      Private Const ParseLineContent As String = "{661C96CD-DE31}"
      Private Const ParseLineEnd As String = "{A212044D-CBBF}"

      Public Function GetFullSource() As String
        ' Splitting on CRLF or LF handles either line ending. StringSplitOptions.None keeps blank
        ' template lines.
        Dim lines As String() = My.Resources.Res_TextData.LineParserTemplate.Split(New String() {ControlChars.CrLf, ControlChars.Lf}, StringSplitOptions.None)
        Dim sb As New StringBuilder()

        For Each line As String In lines
          If (line.Contains(ParseLineContent)) Then
            For Each extraLine As String In Me.UserCode
              sb.AppendLine(extraLine)
            Next
          Else
            If (line.Contains(ParseLineStart)) Then
              line = line.Replace(ParseLineStart, String.Empty)
            End If
            If (line.Contains(ParseLineEnd)) Then
              line = line.Replace(ParseLineEnd, String.Empty)
            End If

            sb.AppendLine(line)
          End If
        Next

        Return sb.ToString()
      End Function

      Public Function GetCodeBlocks() As GH_CodeBlocks
        Dim lines As String() = My.Resources.Res_TextData.LineParserTemplate.Split(New String() {ControlChars.CrLf, ControlChars.Lf}, StringSplitOptions.None)
        Dim blocks As New GH_CodeBlocks()

        For Each line As String In lines
          ' User lines are added with the opposite flag from template lines. SetCodeBlocks later
          ' reads the user code back from the first mutable block.
          If (line.Contains(ParseLineContent)) Then
            For Each extraLine As String In Me.UserCode
              blocks.Add(extraLine, False)
            Next
          Else
            If (line.Contains(ParseLineStart)) Then
              line = line.Replace(ParseLineStart, String.Empty)
            End If
            If (line.Contains(ParseLineEnd)) Then
              line = line.Replace(ParseLineEnd, String.Empty)
            End If

            blocks.Add(line, True)
          End If
        Next

        blocks.MergeConsecutiveBlocks()
        Return blocks
      End Function

      ''' <summary>
      ''' Returns False for Nothing, an empty set or no mutable block, and in those cases UserCode
      ''' is left unchanged. Otherwise UserCode is replaced by the lines of the first mutable block
      ''' only.
      ''' </summary>
      Public Function SetCodeBlocks(ByVal code As GH_CodeBlocks) As Boolean
        If (code Is Nothing) Then Return False
        If (code.Count = 0) Then Return False

        Dim codeBlock As GH_CodeBlock = code.GetMutableCodeBlock(0)
        If (codeBlock Is Nothing) Then Return False

        Me.UserCode.Clear()
        For Each elem As String In codeBlock.Lines
          Me.UserCode.Add(elem)
        Next

        Return True
      End Function

      ''' <summary>
      ''' Writes a LineCount value followed by indexed "Line" items, which is exactly the layout
      ''' Read expects.
      ''' </summary>
      Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        writer.SetInt32("LineCount", Me.UserCode.Count)
        For i As Integer = 0 To Me.UserCode.Count - 1
          writer.SetString("Line", i, Me.UserCode(i))
        Next

        Return True
      End Function

      ''' <summary>
      ''' UserCode is cleared first. A missing count returns False with no lines, and a missing
      ''' index returns False keeping the lines read before it; the component's Read ignores this
      ''' result.
      ''' </summary>
      Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Me.UserCode.Clear()

        Dim count As Integer = 0
        If (reader.TryGetInt32("LineCount", count) = False) Then Return False

        For i As Integer = 0 To count - 1
          If (reader.ItemExists("Line", i) = False) Then Return False
          Me.UserCode.Add(reader.GetString("Line", i))
        Next

        Return True
      End Function
    End Class

    Private Async Sub ParserCodeChanged(ByVal sender As Grasshopper.GUI.Script.GH_ScriptEditor)
      ' The handler detaches itself on the first change it receives, so this editor sends no
      ' further changes to the component.
      RemoveHandler sender.SourceCodeChanged, New Grasshopper.GUI.Script.GH_ScriptEditor.SourceCodeChangedEventHandler(AddressOf Me.ParserCodeChanged)
      Dim blocks As Grasshopper.GUI.Script.GH_CodeBlocks = Await sender.GetSourceCodeAsync()

      Dim code As New GH_ParserCode()
      ' Only code accepted by SetCodeBlocks replaces the current code. Undo is recorded before the
      ' swap, and clearing Parser makes the next solution compile the new code.
      If (code.SetCodeBlocks(blocks)) Then
        Me.RecordUndoEvent("Parser Code")
        Me.ParserCode = code
        Me.Parser = Nothing
        Me.TriggerAutoSave(GH_AutoSaveTrigger.undefined)
        Me.ExpireSolution(True)
      End If
    End Sub

  End Class

End Namespace
