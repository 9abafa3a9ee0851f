Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.CodeDom.Compiler

Imports Grasshopper.GUI.Script
Imports Grasshopper.Plugin
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Canvas attributes for the read-file component; they keep the inherited component drawing and
  ''' only change what a double-click does.
  ''' </summary>
  Public Class GH_ReadFileComponentAttributes
    Inherits Attributes.GH_ComponentAttributes

    Public Sub New(owner As GH_ReadFileComponent)
      MyBase.new(owner)
    End Sub

    ''' <summary>
    ''' A double-click opens the parser code editor, the same as the "Parser…" menu item, and
    ''' returns Handled so the canvas does nothing else with the click.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(sender As GUI.Canvas.GH_Canvas, e As GUI.GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
      CType(Me.Owner, GH_ReadFileComponent).Menu_ParserClicked(Nothing, Nothing)
      Return GUI.Canvas.GH_ObjectResponse.Handled
    End Function
  End Class

  Partial Public Class GH_ReadFileComponent
    Inherits GH_Component

#Region "Members"
#End Region

#Region "Private classes"
    ''' <summary>
    ''' Holds the user-editable lines of the VB line-parser body and splices them into the parser
    ''' template resource, either as one source string for the compiler or as editor blocks; it also
    ''' saves and loads those lines.
    ''' </summary>
    Private Class GH_ParserCode
      Implements GH_ISerializable

      ''' <summary>
      ''' Builds the starting parser body, which includes every line and returns the line text
      ''' unchanged as its value, followed by guidance comments for the user.
      ''' </summary>
      Public Shared Function CreateDefaultCode() As GH_ParserCode
        Dim code = New GH_ParserCode()
        code.UserCode.AddRange({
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
        Return code
      End Function

      ''' <summary>
      ''' The user's body lines, in order; SetCodeBlocks and Read clear and refill this same list
      ''' instance rather than replacing it.
      ''' </summary>
      Private m_code As New List(Of String)
      Public ReadOnly Property UserCode As List(Of String)
        Get
          Return m_code
        End Get
      End Property

      ''' <summary>
      ''' Walks the template line by line: the line with the content marker is replaced by all user
      ''' lines, and every other line is kept with its start and end markers removed. CompileParser
      ''' compiles this text, so the line numbers in compiler messages count the template lines that
      ''' come before the user body.
      ''' </summary>
      Public Function GetFullSource() As String
        Dim lines As String() = My.Resources.Res_TextData.LineParserTemplate.Split(
          New String() {System.Environment.NewLine},
          StringSplitOptions.None)

        Dim sb As New StringBuilder()
        For Each line As String In lines
          If line.Contains(GH_ReadFileComponent.ParseLineContent) Then
            For Each code As String In Me.UserCode
              sb.AppendLine(code)
            Next
          Else
            If line.Contains(GH_ReadFileComponent.ParseLineStart) Then line = line.Replace(GH_ReadFileComponent.ParseLineStart, String.Empty)
            If line.Contains(GH_ReadFileComponent.ParseLineEnd) Then line = line.Replace(GH_ReadFileComponent.ParseLineEnd, String.Empty)
            sb.AppendLine(line)
          End If
        Next
        Return sb.ToString()
      End Function

      ''' <summary>
      ''' Does the same splice as GetFullSource, but user lines become editable blocks and template
      ''' lines read-only ones, so the editor only lets the user change the parser body.
      ''' </summary>
      Public Function GetCodeBlocks() As GH_CodeBlocks
        Dim lines As String() = My.Resources.Res_TextData.LineParserTemplate.Split(
          New String() {System.Environment.NewLine},
          StringSplitOptions.None)

        Dim blocks As New GH_CodeBlocks()
        For Each line As String In lines
          If line.Contains(GH_ReadFileComponent.ParseLineContent) Then
            For Each code As String In Me.UserCode
              ' SetCodeBlocks reads the edited code back from the first mutable block, so these
              ' lines must stay editable.
              blocks.Add(code, False) 'DO NOT MAKE READ ONLY
            Next
          Else
            If line.Contains(GH_ReadFileComponent.ParseLineStart) Then line = line.Replace(GH_ReadFileComponent.ParseLineStart, String.Empty)
            If line.Contains(GH_ReadFileComponent.ParseLineEnd) Then line = line.Replace(GH_ReadFileComponent.ParseLineEnd, String.Empty)
            blocks.Add(line, True)
          End If
        Next

        ' Runs of consecutive lines are merged into blocks, so the user body forms one editable
        ' block between the read-only template parts.
        blocks.MergeConsecutiveBlocks()
        Return blocks
      End Function

      ''' <summary>
      ''' Takes the edited code back from the editor and keeps only the lines of the first editable
      ''' block. On null or empty input, or when there is no editable block, it returns False and
      ''' leaves UserCode unchanged, and ParserCodeChanged then ignores the edit.
      ''' </summary>
      Public Function SetCodeBlocks(code As GH_CodeBlocks) As Boolean
        If code Is Nothing Then Return False
        If code.Count = 0 Then Return False

        Dim cb = code.GetMutableCodeBlock(0) 'grab first editable block
        If cb Is Nothing Then Return False

        Me.UserCode.Clear()
        For Each line As String In cb.Lines
          Me.UserCode.Add(line)
        Next
        Return True
      End Function

      ''' <summary>
      ''' Stores the line count, then each line under the indexed key "Line" from 0 to count-1,
      ''' which is the layout Read expects.
      ''' </summary>
      Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        writer.SetInt32("LineCount", Me.UserCode.Count)
        For i As Integer = 0 To Me.UserCode.Count - 1
          writer.SetString("Line", i, Me.UserCode(i))
        Next
        Return True
      End Function

      ''' <summary>
      ''' Clears the lines first, so a read that fails partway keeps only the lines read before the
      ''' failure. It returns False when the count is missing or any indexed line is absent; a
      ''' stored count of zero gives an empty body.
      ''' </summary>
      Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Me.UserCode.Clear()

        Dim count As Integer = 0
        If Not reader.TryGetInt32("LineCount", count) Then Return False

        For i As Integer = 0 To count - 1
          If Not reader.ItemExists("Line", i) Then Return False
          Me.UserCode.Add(reader.GetString("Line", i))
        Next

        Return True
      End Function
    End Class
#End Region

#Region "ctors"
    Public Sub New()
      MyBase.New("Read File", "File",
        "Read the contents of a file",
        "Params", "Input")

      ' The setter also sets the "Per Line" label under the component.
      Me.PerLineParse = True
    End Sub

    ''' <summary>
    ''' Creates the component with one persistent path on its File input, replacing any persistent
    ''' data; input 0 is the Param_FilePath added by RegisterInputParams.
    ''' </summary>
    Public Sub New(file As String)
      Me.New()

      Dim param As Param_FilePath = CType(Me.Params.Input(0), Param_FilePath)
      param.PersistentData.Clear()
      param.PersistentData.Append(New GH_String(file))
    End Sub
#End Region

#Region "Component ctors"
    Public Overrides Sub CreateAttributes()
      Me.m_attributes = New GH_ReadFileComponentAttributes(Me)
    End Sub

    ''' <summary>
    ''' Tests the file name's ending against the pipe-separated list in the "FileParserFormats"
    ''' setting, which defaults to txt, dat and csv. The match ignores case and has no dot, so with
    ''' "csv" both "a.CSV" and "mycsv" pass; empty entries are dropped, so "txt||csv" gives two
    ''' endings.
    ''' </summary>
    Public Shared Function IsAcceptableFileFormat(filename As String) As Boolean
      Dim settings() As String = Instances.Settings.GetValue("FileParserFormats", "txt|dat|csv").Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
      For Each setting As String In settings
        If filename.EndsWith(setting, StringComparison.OrdinalIgnoreCase) Then Return True
      Next
      Return False
    End Function
#End Region

#Region "Input and output"
    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      Dim param As New Param_FilePath()
      pManager.AddParameter(param, "File", "F", "Uri of file to read", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      ' In per-line mode the list holds one item per included line; in total-file mode it holds a
      ' single string.
      pManager.AddGenericParameter("Content", "C", "File content", GH_ParamAccess.list)
    End Sub
#End Region

#Region "Properties and Methods"
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ReadFile_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{6587FCBF-E3CF-480a-B2F5-641794474194}")
      End Get
    End Property

#Region "Solver"
    ''' <summary>
    ''' Runs before the solution iterations. It drops every file watcher so that only the files read
    ''' in this solution are watched again. It compiles the parser only when Parser has been reset
    ''' to Nothing, then posts the stored compile errors and warnings on every solution, including
    ''' solutions where nothing was recompiled.
    ''' </summary>
    Protected Overrides Sub BeforeSolveInstance()
      ClearWatchers()

      If Parser Is Nothing Then
        ' A component that was never loaded from a file has no code object yet, so it falls back
        ' to the default body.
        If ParserCode Is Nothing Then
          ParserCode = GH_ParserCode.CreateDefaultCode()
        End If

        ' CompileParser returns Nothing on compile errors or when no parser type is found; Parser
        ' then stays Nothing, so the next solution compiles again and SolveInstance reports that
        ' no parser is available.
        Parser = CompileParser(ParserCode)
      End If

      For Each err As String In m_compileErrors
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, err)
      Next
      For Each warn As String In m_compileWarnings
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, warn)
      Next
    End Sub
    ''' <summary>
    ''' Reads one file per iteration and watches it for changes. It then either runs each line
    ''' through the compiled parser or outputs the whole text as one item.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      If Me.Parser Is Nothing Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "There is no valid parser available.")
        Return
      End If

      Dim filename As String = Nothing
      If Not DA.GetData(0, filename) Then Return

      Try
        ' The watcher is added before the file is read, so a file that fails to read still
        ' triggers a new solution when it changes.
        AddWatcher(filename)
      Catch ex As Exception
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Could not create a file event watcher for: " & filename)
        Return
      End Try

      If Me.PerLineParse Then
        Dim data As New List(Of IGH_Goo)()
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing

        Try
          fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
          sr = New StreamReader(fs)

          Dim text As String
          Do
            text = sr.ReadLine()
            If text Is Nothing Then Exit Do

            ' Each line starts as Include; the user's parser may assign a different action, as the
            ' default body shows.
            Dim action As GH_LineParserAction = GH_LineParserAction.Include
            Dim row As Object = Me.Parser.ParseLine(text, action)
            ' Include falls through and stores the row. Ignore skips the line, and Abort stops
            ' reading but keeps the rows gathered so far. Any other value is treated like Ignore.
            Select Case action
              Case GH_LineParserAction.Include
              Case GH_LineParserAction.Ignore : Continue Do
              Case GH_LineParserAction.Abort : Exit Do
              Case Else : Continue Do
            End Select

            ' A Nothing result is stored as a null item. Other results are converted to goo where
            ' a conversion exists, and otherwise wrapped as a plain object.
            If row Is Nothing Then
              data.Add(Nothing)
            Else
              Dim goo As IGH_Goo = GH_Convert.ToGoo(row)
              If goo Is Nothing Then goo = New GH_ObjectWrapper(row)
              data.Add(goo)
            End If
          Loop
        Catch ex As Exception
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "File content parsing failed: " & filename & System.Environment.NewLine & ex.Message)
        Finally
          If fs IsNot Nothing Then
            fs.Close()
            fs.Dispose()
            fs = Nothing
          End If
          If sr IsNot Nothing Then
            sr.Close()
            sr.Dispose()
            sr = Nothing
          End If
        End Try

        DA.SetDataList(0, data)
      Else
        ' Total-file mode: the whole text becomes a one-item list; if the read fails, no output is
        ' set.
        Try
          Dim content As String = System.IO.File.ReadAllText(filename)
          DA.SetDataList(0, New String() {content})
        Catch ex As Exception
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "File content parsing failed: " & filename & System.Environment.NewLine & ex.Message)
        End Try
      End If
    End Sub
#End Region

#Region "Menus and GUI"
    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      Dim item1 As System.Windows.Forms.ToolStripMenuItem = Menu_AppendItem(menu, "Parser…", AddressOf Menu_ParserClicked)
      item1.Font = GH_FontServer.NewFont(item1.Font, System.Drawing.FontStyle.Bold)
      item1.ToolTipText = "Write some VB code to parse non-standard files"

      ' The check state shows the current mode.
      Dim item2 As System.Windows.Forms.ToolStripMenuItem = Menu_AppendItem(menu, "Per Line", AddressOf Menu_PerLineClicked, True, Me.PerLineParse)
      item2.ToolTipText = "When checked, files will be parsed line by line"
    End Sub

    ''' <summary>
    ''' Records undo before toggling so the old mode can be restored, then expires the solution so
    ''' the file is read again in the new mode.
    ''' </summary>
    Public Sub Menu_PerLineClicked(sender As Object, e As EventArgs)
      Me.RecordUndoEvent("Per Line")
      Me.PerLineParse = Not Me.PerLineParse
      Me.ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Opens a non-modal VB editor that shows the template with only the user body editable; the
    ''' edited code comes back through SourceCodeChanged.
    ''' </summary>
    Public Sub Menu_ParserClicked(sender As Object, e As EventArgs)
      Dim editor As New GH_ScriptEditor(GH_ScriptLanguage.VB, Me)
      editor.AddButton(New GH_ShrinkEditorButton())
      editor.AddButton(New GH_FontPickButton())
      editor.RegisterAssemblies(Nothing)
      editor.SetSourceCode(Me.ParserCode.GetCodeBlocks())
      GUI.GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
      AddHandler editor.SourceCodeChanged, AddressOf ParserCodeChanged
      editor.Show(Grasshopper.Instances.DocumentEditor)
    End Sub

    ''' <summary>
    ''' The handler is removed first, so each editor session delivers its code at most once. On
    ''' valid blocks, the new code replaces the old after an undo record, and Parser is cleared so
    ''' BeforeSolveInstance compiles the new code. Failed blocks leave the current code and parser
    ''' unchanged.
    ''' </summary>
    Private Sub ParserCodeChanged(sender As GH_ScriptEditor)
      RemoveHandler sender.SourceCodeChanged, AddressOf ParserCodeChanged

      Dim blocks As GH_CodeBlocks = sender.GetSourceCode()
      Dim newCode As New GH_ParserCode()
      If newCode.SetCodeBlocks(blocks) Then
        Me.RecordUndoEvent("Parser Code")
        Me.ParserCode = newCode
        Me.Parser = Nothing
        System.Windows.Forms.Application.DoEvents()

        Me.TriggerAutoSave(GH_AutoSaveTrigger.undefined)
        Me.ExpireSolution(True)
      End If
    End Sub
#End Region

#Region "Fields & IO"
    ''' <summary>
    ''' The setter keeps the component message in step with the mode, including when the mode is set
    ''' by the constructor or by Read.
    ''' </summary>
    Public Property PerLineParse As Boolean
      Get
        Return m_perLineParse
      End Get
      Set(value As Boolean)
        m_perLineParse = value
        If m_perLineParse Then
          Me.Message = "Per Line"
        Else
          Me.Message = "Total File"
        End If
      End Set
    End Property

    ''' <summary>
    ''' ParserCode is the saved source; Parser is the compiled instance, and Nothing means it still
    ''' needs compiling.
    ''' </summary>
    Private Property ParserCode As GH_ParserCode
    Public Property Parser As GH_LineParser

    ''' <summary>
    ''' Compiles the full template and user source into a DLL in the temp folder, named with a fresh
    ''' GUID so each compile gets its own file. Compiler messages are stored as "Line n: text" for
    ''' BeforeSolveInstance to post. The parser is created from the first exported type that can be
    ''' assigned to GH_LineParser, using its parameterless constructor.
    ''' </summary>
    Private Function CompileParser(code As GH_ParserCode) As GH_LineParser
      m_compileErrors.Clear()
      m_compileWarnings.Clear()

      'Compile the provider
      Dim args As New CompilerParameters()
      args.OutputAssembly = System.IO.Path.GetTempPath() & Guid.NewGuid().ToString & ".dll"
      args.GenerateExecutable = False
      args.GenerateInMemory = False
      args.IncludeDebugInformation = True
      args.TreatWarningsAsErrors = False
      args.WarningLevel = 4

      ' Each reference is found through a type that lives in that assembly, so user code can use
      ' Grasshopper, GH_IO, Rhino and these framework libraries.
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(GH_PluginUtil)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(GH_IO.GH_ISerializable)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(Rhino.RhinoApp)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.ConsoleKey)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.IO.DriveType)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Xml.ConformanceLevel)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Xml.Linq.XComment)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Linq.Queryable)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Data.ConflictOption)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Drawing.KnownColor)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Reflection.MemberTypes)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Collections.ArrayList)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Collections.Generic.KeyNotFoundException)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(System.Windows.Forms.Appearance)).Location)
      args.ReferencedAssemblies.Add(System.Reflection.Assembly.GetAssembly(GetType(Microsoft.VisualBasic.AppWinStyle)).Location)

      Dim sources As String() = {ParserCode.GetFullSource()}
      Dim compiler As New Microsoft.VisualBasic.VBCodeProvider()
      Dim results As CompilerResults = compiler.CompileAssemblyFromSource(args, sources)
      If results.Errors.Count > 0 Then
        For Each err As CompilerError In results.Errors
          If err.IsWarning Then
            m_compileWarnings.Add(String.Format("Line {0}: {1}", err.Line, err.ErrorText))
          Else
            m_compileErrors.Add(String.Format("Line {0}: {1}", err.Line, err.ErrorText))
          End If
        Next
      End If

      ' Warnings alone do not stop loading; any error gives no parser.
      If results.Errors.HasErrors OrElse results.CompiledAssembly Is Nothing Then Return Nothing

      Dim targetType = GetType(GH_LineParser)
      ' If no exported type derives from GH_LineParser, this returns Nothing without adding any
      ' compile message, and SolveInstance then reports that no valid parser exists.
      For Each parsertype As Type In results.CompiledAssembly.GetExportedTypes()
        If targetType.IsAssignableFrom(parsertype) Then
          Return TryCast(Activator.CreateInstance(parsertype), GH_LineParser)
        End If
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Each watcher is deactivated before it is disposed, and the list is emptied so AddWatcher
    ''' starts fresh.
    ''' </summary>
    Private Sub ClearWatchers()
      For Each fw As GH_FileWatcher In m_watchers
        fw.Active = False
        fw.Dispose()
      Next
      m_watchers.Clear()
    End Sub
    ''' <summary>
    ''' Paths are compared ignoring case, so a path that appears twice in one solution, in any
    ''' casing, gets one watcher watching all event kinds.
    ''' </summary>
    Private Sub AddWatcher(filename As String)
      For Each fw As GH_FileWatcher In m_watchers
        If fw.Path.Equals(filename, StringComparison.OrdinalIgnoreCase) Then Return
      Next

      m_watchers.Add(GH_FileWatcher.CreateFileWatcher(filename, GH_FileWatcherEvents.All, New GH_FileWatcher.FileChangedSimple(AddressOf FileChanged)))
    End Sub
    ''' <summary>
    ''' The path is not used, because any change re-solves the whole component and
    ''' BeforeSolveInstance rebuilds every watcher.
    ''' </summary>
    Private Sub FileChanged(file_path As String)
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The code goes into a "UserCode" chunk, and default code is created first if none exists, so
    ''' a saved file always has a parser body.
    ''' </summary>
    Public Overloads Overrides Function Write(writer As GH_IWriter) As Boolean
      Dim cw As GH_IWriter = writer.CreateChunk("UserCode")
      If Me.ParserCode Is Nothing Then Me.ParserCode = GH_ParserCode.CreateDefaultCode()
      Me.ParserCode.Write(cw)

      writer.SetBoolean("PerLineParse", Me.PerLineParse)

      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Clears Parser so the next solution compiles the loaded code. A file without the chunk gives
    ''' an empty body rather than the default one, and a missing "PerLineParse" entry means per-line
    ''' mode.
    ''' </summary>
    Public Overloads Overrides Function Read(reader As GH_IReader) As Boolean
      Me.Parser = Nothing
      Me.ParserCode = New GH_ParserCode()

      Dim cr As GH_IReader = reader.FindChunk("UserCode")
      If cr IsNot Nothing Then Me.ParserCode.Read(cr)

      Me.PerLineParse = True
      If reader.ItemExists("PerLineParse") Then
        Me.PerLineParse = reader.GetBoolean("PerLineParse")
      End If

      Return MyBase.Read(reader)
    End Function
#End Region
#End Region
  End Class
End Namespace
