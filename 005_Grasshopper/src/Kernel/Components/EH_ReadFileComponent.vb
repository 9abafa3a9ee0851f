Imports System
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Collections.Generic

Imports Microsoft.VisualBasic

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.Plugin
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.EH_Convert

Imports RMA.OpenNURBS
Imports RMA.Rhino


Namespace Grasshopper.Kernel.Components

''' <summary>
''' Reads each file named on the Path input and outputs either the whole text or one parsed item per
''' line. It watches every file it reads and re-solves when a file changes. The per-line parser can
''' be user VB code that is compiled at runtime.
''' </summary>
Public Class EH_ReadFileComponent
  Inherits EH_Component

#Region "Constructors"
  Public Sub New()
    MyBase.New("Read File", "File", "Read the contents of a file", "Params", "Special")
  End Sub

  ''' <summary>
  ''' Seeds persistent data on the Path input. This relies on the base constructor having already
  ''' registered input 0 as a Param_String.
  ''' </summary>
  Public Sub New(ByVal initial_file As String)
    Me.New()

    Dim input As Param_String = Me.Params.Input(0)
    input.AddPersistentData(New EH_String(initial_file))
  End Sub
#End Region

#Region "Shared functions"
  ''' <summary>
  ''' Extensions come from the "FileParserFormats" setting, split on '|', with "txt|dat|csv" as the
  ''' default. The test is a case-insensitive suffix match with no dot required. For example,
  ''' "data.CSV" matches "csv", and "mytxt" also matches "txt".
  ''' </summary>
  Public Shared Function IsAcceptableFileFormat(ByVal filename As String) As Boolean
    Dim settings As String = EH_InstanceServer.SettingsServer.GetValue("FileParserFormats", "txt|dat|csv")
    Dim file_types As String() = settings.Split("|")

    For Each ext As String In file_types
      If filename.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then Return True
    Next

    Return False
  End Function
#End Region

#Region "Class - EH_ParseOptions"
  ''' <summary>
  ''' A new instance is passed for each line. A parser sets Include to False to drop that line from
  ''' the output.
  ''' </summary>
  Public NotInheritable Class EH_ParseOptions
    Private m_include As Boolean = True

    Public Property Include() As Boolean
      Get
        Return m_include
      End Get
      Set(ByVal value As Boolean)
        m_include = value
      End Set
    End Property
  End Class
#End Region

#Region "Class - EH_StringParser"
  ''' <summary>
  ''' Base class for per-line parsers. Whatever Parse returns is converted with EH_Convert.ToGoo,
  ''' and a Nothing result becomes a null item.
  ''' </summary>
  Public MustInherit Class EH_StringParser
    Public MustOverride Function Parse(ByVal data As String, ByVal options As EH_ParseOptions) As Object
  End Class

  ''' <summary>
  ''' Fallback parser used when no custom parser exists. It wraps each line unchanged as an
  ''' EH_String.
  ''' </summary>
  Private Class EH_DefaultParser
    Inherits EH_StringParser

    Public Overrides Function Parse(ByVal data As String, ByVal options As EH_ParseOptions) As Object
      Return New EH_String(data)
    End Function
  End Class
#End Region

#Region "Fields"
  ''' <summary>
  ''' m_custom_parser_source holds only the user's body of Parse, without the imports and class
  ''' wrapper. Those are added again both for the editor and for compilation.
  ''' </summary>
  Protected m_custom_parser_source As String
  Protected m_parser As EH_StringParser
  Protected m_file_watchers As List(Of EH_FileWatcher) = New List(Of EH_FileWatcher)()
#End Region

#Region "Component Specific"
  Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
    pManager.Register_StringParam("Path", "P", "File paths to monitor", False)
    ' "Lines" defaults to True, which means per-line parsing.
    pManager.Register_BooleanParam("Lines", "L", "Read individual lines", True, False)
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
    pManager.Register_GenericParam("Content", "C", "File content")
  End Sub

  Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
    ' Watchers are cleared only at the first iteration. Later iterations of the same solution add
    ' their own paths, so every file of the solution stays watched until the next solution starts.
    If DA.Iteration = 0 Then
      Me.ClearWatchers()
    End If

    Dim path As String
    Dim file_path As EH_String = Nothing
    Dim single_lines As EH_Boolean = Nothing

    'Input
    If Not DA.GetData(0, file_path) Then Exit Sub
    ' When either input has no data, the iteration ends with no output and no message.
    If Not DA.GetData(1, single_lines) Then Exit Sub
    path = file_path.Value

    ' If the watcher cannot be created, for example because FileSystemWatcher rejects a folder
    ' that does not exist, an error is reported and the file is not read.
    Try
      Me.AddWatcher(path)
    Catch ex As Exception
      Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Could not create a event engine for: " & path)
      Exit Sub
    End Try

    Try
      'If single line reading, do the parsers thing
      If single_lines.Value Then
        ' The default parser is created lazily whenever none is set. This also covers a failed
        ' custom compile, which leaves m_parser as Nothing.
        If m_parser Is Nothing Then m_parser = New EH_DefaultParser()
        Dim lines() As String = File.ReadAllLines(path)
        Dim output As List(Of IEH_Goo) = New List(Of IEH_Goo)()

        For Each line As String In lines
          ' Options are created fresh for each line so that one line's Include = False does not
          ' carry over to the next.
          Dim options As EH_ParseOptions = New EH_ParseOptions()
          Dim result As Object = m_parser.Parse(line, options)
          If options.Include = False Then Continue For
          ' A Nothing result still takes a slot as a null item. Only excluded lines are left out
          ' of the list.
          If result Is Nothing Then
            output.Add(Nothing)
          Else
            output.Add(EH_Convert.ToGoo(result))
          End If
        Next

        DA.SetDataList(0, output)
      Else

        ' With Lines off, the whole file becomes a single string item.
        Dim contents As String = File.ReadAllText(path)
        Dim read_text As New EH_String(contents)
        DA.SetData(0, read_text)

      End If
    Catch ex As Exception
      ' Any read or parse exception becomes an error message, and no output is set for this
      ' iteration.
      Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "File content parsing failed: " & path & ASSERT_Util.lf & ex.Message)
    End Try
  End Sub

  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{6587FCBF-E3CF-480a-B2F5-641794474194}")
    End Get
  End Property

  Public Overrides ReadOnly Property Icon_24x24() As Bitmap
    Get
      Return My.Resources.Custom_24x24_ReadFile
    End Get
  End Property

  ''' <summary>
  ''' A double-click opens the same parser editor as the menu item.
  ''' </summary>
  Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As GUI.Canvas.EH_ObjectResponse
    Me.Menu_ParserClicked(Nothing, Nothing)
    Return GUI.Canvas.EH_ObjectResponse.HandledButNoCaptureRequired
  End Function
#End Region

#Region "Menu"
  Protected Overrides Sub Menu_AppendCustomComponentItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
    Menu_AppendSeparator(iMenu)

    Dim parser_item As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, _
                                                                      "Parser…", _
                                                                      AddressOf Me.Menu_ParserClicked, _
                                                                      Nothing, _
                                                                      Nothing, _
                                                                      True, _
                                                                      False)
    parser_item.Font = New Drawing.Font(parser_item.Font, Drawing.FontStyle.Bold)

    Menu_AppendSeparator(iMenu)
  End Sub

  ''' <summary>
  ''' The editor is filled with the imports, the class and function header, the user body (or
  ''' placeholder lines), and then the footer. Wrapper lines are appended with True and user lines
  ''' with False. Cancelling leaves both the source and the parser untouched.
  ''' </summary>
  Private Sub Menu_ParserClicked(ByVal sender As Object, ByVal e As EventArgs)
    Using editor As EH_SourceCodeEditor = New EH_SourceCodeEditor()
    editor.SetVBParser()
    editor.RegisterDefaultAssemblies()

    For Each import_line As String In Source_Imports()
      editor.AppendLine(import_line, True)
    Next

    For Each class_line As String In Source_ClassFuncHeader()
      editor.AppendLine(class_line, True)
    Next

    If String.IsNullOrEmpty(m_custom_parser_source) Then
      editor.AppendLine("", False)
      editor.AppendLine("'your custom parser code here...", False)
      editor.AppendLine("", False)
    Else
      editor.AppendLines(m_custom_parser_source, False)
    End If

    For Each class_line As String In Source_ClassFuncFooter()
      editor.AppendLine(class_line, True)
    Next

    EH_WindowsFormUtil.CenterFormOnCursor(editor, True)
    EH_WindowsControlUtil.FixTextRenderingDefault(editor.Controls)
    editor.CollapseAll(40)
    Dim result As DialogResult = editor.ShowDialog(EH_InstanceServer.ActiveWindow)

    If result = Windows.Forms.DialogResult.OK Then
      Dim tab As EH_SourceCodeLines = editor.SC_Lines
      Dim scb As EH_SourceCodeBlock = tab.FindNthBlock(1, False, True)

      If scb Is Nothing Then
        ASSERT_Util.ASSERT(New Guid("{2B90686B-ECE7-4ff6-AD74-6FFA8DFB2D04}"), "Source code block could not be found in editor")
        Exit Sub
      End If

      ' Only the lines of the first found block are stored as the new body, joined with
      ' ASSERT_Util.lf. The parser is then recompiled; if compilation fails m_parser becomes
      ' Nothing, and SolveInstance falls back to the default parser.
      Me.CustomParserSource = String.Join(ASSERT_Util.lf, tab.GetLines(scb).ToArray)
      m_parser = CreateParserFromSource()

      ' The solution is expired so the new parser is applied straight away.
      ExpireSolution(True)
    End If
    End Using
  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' An empty string is stored as Nothing, so Write and CreateParserFromSource treat "" and Nothing
  ''' alike. Setting the source does not recompile; callers must still call CreateParserFromSource.
  ''' </summary>
  Public Property CustomParserSource() As String
    Get
      Return m_custom_parser_source
    End Get
    Set(ByVal value As String)
      If m_custom_parser_source = value Then Exit Property
      If String.IsNullOrEmpty(value) Then
        m_custom_parser_source = Nothing
      Else
        m_custom_parser_source = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Sets the parser directly, without touching CustomParserSource.
  ''' </summary>
  Public Property Parser() As EH_StringParser
    Get
      Return m_parser
    End Get
    Set(ByVal value As EH_StringParser)
      m_parser = value
    End Set
  End Property
#End Region

#Region "(De)Serialization"
  ''' <summary>
  ''' These imports come before the user code both in the editor and in the compiled source. Option
  ''' Strict Off and Option Explicit Off let the user code use implicit conversions and undeclared
  ''' variables.
  ''' </summary>
  Protected Function Source_Imports() As List(Of String)
    Dim lines As List(Of String) = New List(Of String)()

    lines.Add("Option Explicit Off")
    lines.Add("Option Strict Off")
    lines.Add("")
    lines.Add("Imports System")
    lines.Add("Imports System.IO")
    lines.Add("Imports System.Xml")
    lines.Add("Imports System.Text")
    lines.Add("Imports System.Reflection")
    lines.Add("Imports System.Windows.Forms")
    lines.Add("Imports System.Collections.Generic")
    lines.Add("")
    lines.Add("Imports Microsoft.VisualBasic")
    lines.Add("")
    lines.Add("Imports Grasshopper")
    lines.Add("Imports Grasshopper.Kernel")
    lines.Add("Imports Grasshopper.Kernel.Data")
    lines.Add("Imports Grasshopper.Kernel.Types")
    lines.Add("Imports Grasshopper.Kernel.Components")
    lines.Add("Imports Grasshopper.Kernel.Expressions")
    lines.Add("Imports Grasshopper.Kernel.EH_Convert")
    lines.Add("")
    lines.Add("Imports RMA.OpenNURBS")
    lines.Add("Imports RMA.Rhino")
    lines.Add("")
    lines.Add("")

    Return lines
  End Function

  ''' <summary>
  ''' Opens a class named EH_CustomParser that derives from EH_StringParser, and the Parse
  ''' signature. CreateParserFromSource looks the type up by exactly this name, so the two must
  ''' change together.
  ''' </summary>
  Protected Function Source_ClassFuncHeader() As List(Of String)
    Dim lines As List(Of String) = New List(Of String)()
    lines.Add("''' <summary>")
    lines.Add("''' This class contains custom per-line string parsing logic.")
    lines.Add("''' </summary>")
    lines.Add("Public Class EH_CustomParser")
    lines.Add("  Inherits EH_ReadFileComponent.EH_StringParser")
    lines.Add("")
    lines.Add("  ''' <summary>")
    lines.Add("  ''' Custom Parser function. This method will be called once for each line in the text file.")
    lines.Add("  ''' </summary>")
    lines.Add("  ''' <param name=""data"">Line of text to parse</param>")
    lines.Add("  ''' <param name=""options"">Parsing options</param>")
    lines.Add("  ''' <returns>The result of the parsed line or null.</returns>")
    lines.Add("  Public Overrides Function Parse(ByVal data As String, _")
    lines.Add("                                  Byval options As EH_ReadFileComponent.EH_ParseOptions) As Object")

    Return lines
  End Function

  Protected Function Source_ClassFuncFooter() As List(Of String)
    Dim lines As List(Of String) = New List(Of String)()
    lines.Add("  End Function")
    lines.Add("End Class")

    Return lines
  End Function

  ''' <summary>
  ''' Builds the full source: imports, header, the user body inside a Try whose Catch is empty, then
  ''' a default Return New EH_String(data), then the footer. A body that throws or never returns
  ''' therefore yields the raw line. For example, "Return CDbl(data)" on the line "abc" throws, the
  ''' exception is caught, and EH_String("abc") is returned.
  ''' </summary>
  Protected Function CreateParserFromSource() As EH_StringParser
    ' A source that is Nothing or only whitespace gives Nothing, which leads to the default
    ' parser.
    If String.IsNullOrEmpty(m_custom_parser_source) Then Return Nothing

    Dim source_code As String = m_custom_parser_source.Trim()
    If String.IsNullOrEmpty(source_code) Then Return Nothing

    Dim lines As List(Of String) = New List(Of String)()
    lines.AddRange(Source_Imports())
    lines.AddRange(Source_ClassFuncHeader())
    lines.Add("    Try")
    lines.Add("      '<code supplied by user>")
    lines.Add(m_custom_parser_source)
    lines.Add("      '</code supplied by user>")
    lines.Add("    Catch e As Exception")
    lines.Add("    End Try")
    lines.Add("")
    lines.Add("    'Default implementation")
    lines.Add("    Return New EH_String(data)")
    lines.AddRange(Source_ClassFuncFooter())

    Dim source As String = String.Join(ASSERT_Util.lf, lines.ToArray())
    Dim results As System.CodeDom.Compiler.CompilerResults = CompileSource(source)

    'Process errors only
    If results.Errors.Count > 0 Then
      ' The Errors collection also holds warnings. "Assuming assembly reference" notices are
      ' dropped and the rest are labelled. Sorting and then reversing puts "(Warning)" entries
      ' before "(Error)" entries.
      Dim errors As List(Of String) = New List(Of String)()

      For Each err As System.CodeDom.Compiler.CompilerError In results.Errors
        If err.ErrorText.StartsWith("Assuming assembly reference", StringComparison.OrdinalIgnoreCase) Then
          'Ignore this error
        ElseIf err.IsWarning Then
          errors.Add("(Warning): " & err.ErrorText)
        Else
          'Assume its an error
          errors.Add("(Error): " & err.ErrorText)
        End If
      Next

      If errors.Count > 0 Then
        errors.Sort()
        errors.Reverse()
        MessageBox.Show("Errors occured during custom parser compilation" & ASSERT_Util.lf & ASSERT_Util.lf & String.Join(ASSERT_Util.lf, errors.ToArray()), "Custom parser compiler errors", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      End If
    End If

    ' Warnings alone do not block the parser; only real errors make this return Nothing.
    If results.Errors.HasErrors Then Return Nothing

    Dim dynamic_assembly As Assembly = results.CompiledAssembly
    If dynamic_assembly Is Nothing Then
      MessageBox.Show("Assembly could not be compiled", "Parser error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Return Nothing
    End If

    ' The type is looked up by its bare name, with no namespace.
    Dim parser_type As Type = dynamic_assembly.GetType("EH_CustomParser")
    If parser_type Is Nothing Then
      MessageBox.Show("Custom Parser type could not be found in assembly", "Parser error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Return Nothing
    End If

    Dim ret_val As EH_StringParser = Activator.CreateInstance(parser_type)
    Return ret_val
  End Function

  Protected Function CompileSource(ByVal code As String) As System.CodeDom.Compiler.CompilerResults
    ' Compiles VB into an in-memory library. Each referenced assembly is located through a type it
    ' contains: the Grasshopper plugin, GH_IO, OpenNURBS, and several framework assemblies.
    Dim cp As System.CodeDom.Compiler.CompilerParameters = New System.CodeDom.Compiler.CompilerParameters()
    cp.GenerateExecutable = False
    cp.GenerateInMemory = True
    cp.IncludeDebugInformation = False
    cp.TreatWarningsAsErrors = False
    cp.WarningLevel = 4

    'Auto insert system level references
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(EH_GrasshopperPlugin)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(GH_IO.GH_ISerializable)).Location)

    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(RMA.OpenNURBS.IOn)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.ConsoleKey)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.IO.DriveType)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Xml.ConformanceLevel)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Data.ConflictOption)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Drawing.KnownColor)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Reflection.MemberTypes)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Collections.ArrayList)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Collections.Generic.KeyNotFoundException)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Windows.Forms.Appearance)).Location)
    cp.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(Microsoft.VisualBasic.AppWinStyle)).Location)

    Dim compiler As Microsoft.VisualBasic.VBCodeProvider = New Microsoft.VisualBasic.VBCodeProvider()
    Return compiler.CompileAssemblyFromSource(cp, code)
  End Function
#End Region

#Region "Watchers"
  ''' <summary>
  ''' Each watcher is disposed before the list is cleared so that its FileSystemWatcher stops
  ''' raising events.
  ''' </summary>
  Protected Sub ClearWatchers()
    For Each watcher As EH_FileWatcher In m_file_watchers
      watcher.Dispose()
    Next
    m_file_watchers.Clear()
  End Sub

  Protected Sub AddWatcher(ByVal filename As String)
    ' The watcher is active from the start and calls FileChanged on each change.
    Dim watcher As EH_FileWatcher = New EH_FileWatcher(filename, True, AddressOf Me.FileChanged)
    m_file_watchers.Add(watcher)
  End Sub

  Protected Sub FileChanged(ByVal sender As EH_FileWatcher, _
                            ByVal file_path As String, _
                            ByVal ChangeType As System.IO.WatcherChangeTypes)
    ' Any change to the file, whatever its kind, expires the solution. With EH_FileWatcher's
    ' default settings, this runs through the Grasshopper active window's Invoke.
    ExpireSolution(True)
  End Sub
#End Region

#Region "(De)Serialisation"
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    ' The parser source is stored under "CustomParser" only when it is present.
    If String.IsNullOrEmpty(m_custom_parser_source) = False Then
      writer.SetString("CustomParser", m_custom_parser_source)
    End If

    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' The source is reset first, so reading a file without the key clears any earlier parser. The
    ' parser is then recompiled from what was read, and compile errors show message boxes during
    ' the read.
    Me.CustomParserSource = Nothing

    If reader.ItemExists("CustomParser") Then
      Me.CustomParserSource = reader.GetString("CustomParser")
    End If

    m_parser = CreateParserFromSource()
    Return MyBase.Read(reader)
  End Function
#End Region

End Class

End Namespace
