' Hosts user-written script code inside a Grasshopper component, compiles it into a .NET assembly
' and runs the compiled type once per solve iteration. Derived classes supply the language, the
' wrapping of the user code into full source (CreateSource) and the compile step (CompileSource).
' Compiled types and failed compiler messages are kept in two Shared caches, keyed by a hash of
' the source and the parameter layout, so identical scripts are compiled once. m_script is the
' per-component cache; every change to code, references or parameters sets it to Nothing, and the
' next ScriptInstance call rebuilds it. The script editor round-trips the code through marker
' strings in the generated source.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection
Imports System.CodeDom.Compiler

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Script
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Undo

Public MustInherit Class Component_GenericScript
  Inherits GH_Component
  Implements IGH_VariableParameterComponent

#Region "Fields & Properties"
  ''' <summary>
  ''' Holds the user code, the additional code and the referenced assembly paths; it is read by
  ''' hashing, compiling, the editor and serialization.
  ''' </summary>
  Private m_source As ScriptSource
  ''' <summary>
  ''' Per-component compiled type and its lazily created instance. Nothing means the next
  ''' ScriptInstance call must look up the caches or compile again.
  ''' </summary>
  Private m_script As ScriptAssembly
  ''' <summary>
  ''' Formatted compiler messages, each starting with "Error: " or "Warning: ", which SolveInstance
  ''' turns into runtime messages on the first iteration.
  ''' </summary>
  Private m_compilerErrors As New List(Of String)
  Private m_tooltipText As String = String.Empty
  Private m_tooltipDesc As String = String.Empty
#End Region

#Region "Scripting Abstracton"
  Protected MustOverride ReadOnly Property Language As GH_ScriptLanguage
  Protected MustOverride Function CreateSource(ByVal code As ScriptSource) As String
  Protected MustOverride Function CompileSource(ByVal source As String) As CompilerResults
#End Region

#Region "Scripting Abstraction for UI"
  Protected MustOverride ReadOnly Property SourceCodeFileFilter As String
  Protected MustOverride ReadOnly Property SourceCodeDialogTitle As String
  Protected MustOverride ReadOnly Property SourceCodeProductName As String
#End Region

  ''' <summary>
  ''' Shared by every component deriving from this class, so two components with the same hash reuse
  ''' one compiled Type.
  ''' </summary>
  Private Shared m_assemblyCache As New SortedDictionary(Of Guid, Type)
  ''' <summary>
  ''' Holds the messages of hashes that failed to compile, so the same broken code is not compiled
  ''' again until the source or parameters change or the caches are destroyed from the menu.
  ''' </summary>
  Private Shared m_failedCache As New SortedDictionary(Of Guid, List(Of String))

#Region "Mandatory Overloads"
  Protected Sub New(ByVal name As String, ByVal nickname As String, ByVal description As String)
    MyBase.New(name, nickname, description, "Maths", "Script")

    ' Both code strings start empty rather than Nothing, because later code calls Equals and
    ' IsNullOrEmpty on them.
    m_source = New ScriptSource()
    m_source.ScriptCode = String.Empty
    m_source.AdditionalCode = String.Empty
  End Sub

  Public Overrides Sub CreateAttributes()
    m_attributes = New GenericScriptAttributes(Me)
  End Sub

  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
    ' Output 0 is the "out" text parameter that receives compiler messages and runtime errors.
    DA.DisableGapLogic(0)

    ' This is resolved before the error report below, because a compile inside ScriptInstance
    ' refills m_compilerErrors.
    Dim instance As IGH_ScriptInstance = ScriptInstance()

    ' Compiler messages belong to the code, not to the data, so they are reported only once per
    ' solve rather than once per iteration.
    If DA.Iteration = 0 Then
      If m_compilerErrors IsNot Nothing AndAlso m_compilerErrors.Count > 0 Then
        For Each errTxt In m_compilerErrors
          ' The prefixes match the "Error: "/"Warning: " format built in CreateScriptType. The
          ' comparison ignores case, so either level is recognized.
          If errTxt.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, errTxt)
          End If
          If errTxt.StartsWith("WARNING", StringComparison.OrdinalIgnoreCase) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, errTxt)
          End If
        Next

        DA.SetDataList(0, m_compilerErrors)
      End If
    End If

    If instance Is Nothing Then Return

    ' One argument per input parameter, in input order, shaped by each parameter's access mode: a
    ' single object, a List(Of Object) or a DataTree(Of Object).
    Dim args = New List(Of Object)(Math.Max(0, Params.Input.Count - 1))
    For i As Integer = 0 To Params.Input.Count - 1
      Select Case Params.Input(i).Access
        Case GH_ParamAccess.item
          args.Add(GetItemFromParameter(DA, i))
        Case GH_ParamAccess.list
          args.Add(GetListFromParameter(DA, i))
        Case GH_ParamAccess.tree
          args.Add(GetTreeFromParameter(DA, i))
      End Select
    Next

    Try
      ' The script receives this component, the iteration index, the active Rhino document, the
      ' converted inputs and DA, so it can set outputs itself.
      instance.External_RunScript(Me, DA.Iteration, RhinoDoc.ActiveDoc, args, DA)
    Catch ex As Exception
      ' Passing True asks for file and line info. That info comes from the debug symbols requested
      ' in ScriptAssemblyCompilerParameters. Frame 0 is the frame where the exception was thrown.
      Dim trace As New StackTrace(ex, True)
      If trace.FrameCount = 0 Then
        DA.SetData(0, String.Format("error: {0} (no line number, sorry)", ex.Message))
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message)
      Else
        Dim top As StackFrame = trace.GetFrame(0)
        ' GetFileLineNumber yields 0 when no symbol information is available, so "(line: 0)" means
        ' the line is unknown, not the first line.
        DA.SetData(0, String.Format("error: {0} (line: {1})", ex.Message, top.GetFileLineNumber()))
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("{0} (line: {1})", ex.Message, top.GetFileLineNumber()))
      End If
    End Try
  End Sub

#Region "Parameter Insertion"
  ''' <summary>
  ''' Fetches one value as goo and converts it with the type hint of input index.
  ''' </summary>
  Private Function GetItemFromParameter(ByVal DA As IGH_DataAccess, ByVal index As Integer) As Object
    Dim goo As IGH_Goo = Nothing
    DA.GetData(index, goo)

    Return TypeCast(goo, index)
  End Function

  ''' <summary>
  ''' Collects the whole list as goo, then converts each element with the parameter's type hint. The
  ''' result has the same order and count as the input list.
  ''' </summary>
  Private Function GetListFromParameter(ByVal DA As IGH_DataAccess, ByVal index As Integer) As Object
    ' Get the data from Grasshopper as Goo.
    Dim gooList As New List(Of IGH_Goo)()
    DA.GetDataList(index, gooList)

    ' Are we going to hint at the preferred type?
    Dim hint As IGH_TypeHint = DirectCast(Params.Input(index), Param_ScriptVariable).TypeHint

    ' Cast all the incoming Goo
    Dim result As New List(Of Object)()
    For i As Integer = 0 To gooList.Count - 1
      result.Add(TypeCast(gooList(i), hint))
    Next

    Return result
  End Function

  ''' <summary>
  ''' Rebuilds the incoming tree branch by branch. Each converted branch is added under its original
  ''' path, so the script sees the same tree structure.
  ''' </summary>
  Private Function GetTreeFromParameter(ByVal DA As IGH_DataAccess, ByVal index As Integer) As Object
    ' Get the data from Grasshopper as Goo.
    Dim gooTree As New GH_Structure(Of IGH_Goo)()
    DA.GetDataTree(index, gooTree)

    ' Are we going to hint at the preferred type?
    Dim hint As IGH_TypeHint = DirectCast(Params.Input(index), Param_ScriptVariable).TypeHint

    ' Cast all the incoming Goo
    Dim result As New DataTree(Of Object)()
    For i As Integer = 0 To gooTree.PathCount - 1
      Dim path As GH_Path = gooTree.Paths(i)
      Dim branch As List(Of IGH_Goo) = gooTree.Branches(i)
      Dim newBranch As New List(Of Object)()

      For j As Integer = 0 To branch.Count - 1
        newBranch.Add(TypeCast(branch(j), hint))
      Next

      result.AddRange(newBranch, path)
    Next

    Return result
  End Function

  Private Function TypeCast(ByVal data As IGH_Goo, ByVal index As Integer) As Object
    ' Every input is expected to be a Param_ScriptVariable; DirectCast throws if another parameter
    ' type was inserted.
    Dim input As Param_ScriptVariable = DirectCast(Params.Input(index), Param_ScriptVariable)
    Return TypeCast(data, input.TypeHint)
  End Function

  ''' <summary>
  ''' A null goo maps to Nothing. Without a hint the raw script variable is passed through. With a
  ''' hint, the result is whatever the hint's Cast writes into rc, which starts as Nothing.
  ''' </summary>
  Private Function TypeCast(ByVal data As IGH_Goo, ByVal hint As IGH_TypeHint) As Object
    ' If there is a type hint, use it:
    If data Is Nothing Then Return Nothing
    If hint Is Nothing Then Return data.ScriptVariable()

    Dim target As Object = data.ScriptVariable()

    Dim rc As Object = Nothing
    hint.Cast(target, rc)

    Return rc
  End Function
#End Region

#Region "Component state management"
  Public Overrides Sub AddedToDocument(document As GH_Document)
    ' Removing before adding keeps the handler from being attached twice when the component is
    ' added to a document more than once. Delegates to the same method on the same instance
    ' compare equal, so the remove matches.
    RemoveHandler Params.ParameterChanged, New GH_ComponentParamServer.ParameterChangedEventHandler(AddressOf ParameterChanged)
    AddHandler Params.ParameterChanged, New GH_ComponentParamServer.ParameterChangedEventHandler(AddressOf ParameterChanged)
  End Sub

  Public Overrides Sub RemovedFromDocument(document As GH_Document)
    RemoveHandler Params.ParameterChanged, New GH_ComponentParamServer.ParameterChangedEventHandler(AddressOf ParameterChanged)
  End Sub

  Private Sub ParameterChanged(ByVal sender As Object, ByVal e As GH_ParamServerEventArgs)
    ' The numeric event type drives three outcomes. The listed codes are ignored. Code 2 drops the
    ' compiled script and forces a new solution. Any other code drops the compiled script but
    ' waits for the next solve.
    Select Case CInt(e.OriginalArguments.Type)
      Case 1, 3, 4, 6, 7, 8, 9, 10, 12
        ' Ignore casual events.
      Case 2
        m_script = Nothing
        ExpireSolution(True)
      Case Else
        m_script = Nothing
    End Select
  End Sub

  Friend Property Source As ScriptSource
    Get
      Return m_source
    End Get
    Set(ByVal value As ScriptSource)
      m_source = value
    End Set
  End Property

  ''' <summary>
  ''' Builds the cache key from the script source plus the input parameters' hash data and the names
  ''' of outputs from index 1 on. Output 0, "out", never varies, so it is excluded.
  ''' </summary>
  Private Function CreateHash(ByVal scriptSource As ScriptSource) As Guid
    If scriptSource Is Nothing Then Throw New ArgumentNullException("source")
    If Params Is Nothing Then Throw New ArgumentNullException("params")

    Using stream As New MemoryStream()
      Using bin As New BinaryWriter(stream)
        scriptSource.WriteHashData(bin)
        For Each para As IGH_Param In Params.Input
          ' The field set for inputs is passed as a raw value cast to GH_ParamHashFields, while
          ' outputs contribute only their names.
          GH_ComponentParamServer.WriteParamHashData(bin, para, CType(504, GH_ParamHashFields))
        Next
        For i As Integer = 1 To Params.Output.Count - 1
          GH_ComponentParamServer.WriteParamHashData(bin, Params.Output(i), GH_ParamHashFields.Name)
        Next

        ' The SHA hash of everything written to the stream becomes the Guid used by both Shared
        ' caches.
        Return GH_Convert.ToSHA_Hash(stream)
      End Using
    End Using
  End Function
#End Region

#Region "Compiler Management"
  ''' <summary>
  ''' Resolution order: reuse the cached instance; else instantiate the cached type; else compile
  ''' through CreateScriptType and instantiate the result. Any failure clears m_script and returns
  ''' Nothing, which makes SolveInstance skip running.
  ''' </summary>
  Private Function ScriptInstance() As IGH_ScriptInstance
    If m_script IsNot Nothing Then
      If m_script.Instance IsNot Nothing Then Return m_script.Instance
      If m_script.Type IsNot Nothing Then
        ' A Type without an Instance happens after a cache hit in CreateScriptType, which stores
        ' only the Type.
        Dim created As Object = Activator.CreateInstance(m_script.Type)
        If created Is Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Script instance cannot be constructed.")
          m_script = Nothing
          Return Nothing
        End If
        m_script.Instance = DirectCast(created, IGH_ScriptInstance)
        Return m_script.Instance
      End If
    End If

    If m_source Is Nothing Then
      Return Nothing
    End If

    If String.IsNullOrEmpty(m_source.ScriptCode) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "No code supplied")
      m_script = Nothing
      Return Nothing
    End If

    ' CreateScriptType returns True with m_script still Nothing when there is nothing to compile,
    ' so the checks after it are still needed.
    If CreateScriptType() = False Then
      Return Nothing
    End If

    If m_script Is Nothing Then
      Return Nothing
    End If

    If m_script.Type Is Nothing Then
      m_script = Nothing
      Return Nothing
    End If

    If m_script.Instance Is Nothing Then
      Dim created As Object = Activator.CreateInstance(m_script.Type)
      If created Is Nothing Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Script instance is a null reference")
        m_script = Nothing
        Return Nothing
      End If

      m_script.Instance = DirectCast(created, IGH_ScriptInstance)
    End If

    Return m_script.Instance
  End Function

  ''' <summary>
  ''' Pairs a compiled type with the instance created from it. Instance is filled lazily by
  ''' ScriptInstance.
  ''' </summary>
  Private Class ScriptAssembly
    Public [Type] As Type
    Public Instance As IGH_ScriptInstance
  End Class

  ''' <summary>
  ''' Returns True when a usable type is set in m_script or when there is nothing to compile;
  ''' returns False on compile failure. It always starts by clearing m_script and the message list,
  ''' so stale messages never survive a new attempt.
  ''' </summary>
  Private Function CreateScriptType() As Boolean
    m_script = Nothing
    m_compilerErrors.Clear()

    If m_source Is Nothing Then
      Return True
    End If
    If String.IsNullOrEmpty(m_source.ScriptCode) AndAlso String.IsNullOrEmpty(m_source.AdditionalCode) Then
      Return True
    End If

    ' Computed only after the empty-code checks, because CreateHash reads the parameters.
    Dim hash As Guid = CreateHash(m_source)
    If m_assemblyCache.ContainsKey(hash) Then
      m_script = New ScriptAssembly()
      m_script.[Type] = m_assemblyCache(hash)

      Try
        ' Status bar feedback only. Any exception from the editor access is swallowed, so a
        ' missing document editor cannot stop the script from loading.
        Dim msg As New GH_RuntimeMessage(String.Format("Existing {0} script re-used", Language), GH_RuntimeMessageLevel.Blank, String.Format("{0} component", Name))
        Grasshopper.Instances.DocumentEditor.SetStatusBarEvent(msg)
      Catch ex As Exception

      End Try
      Return True
    End If

    ' A cached failure replays the stored messages without compiling, so SolveInstance still shows
    ' them.
    If m_failedCache.ContainsKey(hash) Then
      Dim errors As List(Of String) = m_failedCache(hash)
      If errors IsNot Nothing Then
        m_compilerErrors.AddRange(errors)
      End If
      Return False
    End If


    If m_source.References IsNot Nothing Then
      For Each assemblyLocation In m_source.References
        ' Makes the referenced assemblies resolvable at run time as well as at compile time.
        Rhino.Runtime.AssemblyResolver.AddSearchFile(assemblyLocation)
      Next
    End If

    Dim code As String = CreateSource(m_source)
    ' The markers used by the editor are stripped before compiling, so the compiled text equals
    ' the exported text.
    code = RemoveTemplateTags(code)

    Dim results As CompilerResults = CompileSource(code)
    If results.Errors.Count > 0 Then
      ' If the user accepts the casing fix, the source has changed, so the recursive call hashes
      ' and compiles the new code from scratch and its result is returned directly.
      If AutoFixPlaneAxisPropertyBreak(results, m_source) Then
        Return CreateScriptType()
      End If
    End If

    For Each err As CompilerError In results.Errors
      ' Messages starting with this text are dropped and do not show up as warnings.
      If err.ErrorText.StartsWith("Assuming assembly reference", StringComparison.OrdinalIgnoreCase) Then

      Else
        Dim subLines As List(Of String) = GH_EditorCodeLines.StringSplit(Environment.NewLine, err.ErrorText)
        Dim msgLevel As GH_RuntimeMessageLevel = GH_RuntimeMessageLevel.Error
        Dim msgFormat As String = "Error: {0}"
        If err.IsWarning Then
          msgLevel = GH_RuntimeMessageLevel.Warning
          msgFormat = "Warning: {0}"
        End If
        If err.Line > 0 Then
          ' The line number is baked into the format string here, and the text is filled in later.
          ' A line of 0 or less leaves the suffix out.
          msgFormat = msgFormat + String.Format(" (line {0})", err.Line)
        End If

        For Each subLine As String In subLines
          m_compilerErrors.Add(String.Format(msgFormat, subLine))
        Next
      End If
    Next
    ' Only real errors are cached as failures. Code with warnings alone continues to load, and its
    ' warnings stay in m_compilerErrors.
    If results.Errors.HasErrors Then
      If Not m_failedCache.ContainsKey(hash) Then
        m_failedCache.Add(hash, New List(Of String)(m_compilerErrors))
      End If
      m_script = Nothing
      Return False
    End If

    Dim asm As Assembly = results.CompiledAssembly
    If asm Is Nothing Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Assembly could not be compiled")
      m_script = Nothing
      Return False
    End If

    m_script = New ScriptAssembly()
    ' The generated source must declare a type named exactly Script_Instance, or the lookup
    ' returns Nothing and loading fails.
    m_script.[Type] = asm.GetType("Script_Instance")

    If m_script.Type Is Nothing Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Custom type could not be found in assembly")
      m_script = Nothing
      Return False
    End If

    ' A successful type is cached only at this point, after the Script_Instance lookup. A type
    ' that is not found never enters the cache.
    If m_assemblyCache.ContainsKey(hash) = False Then
      m_assemblyCache.Add(hash, m_script.[Type])
    End If

    Try
      Dim msg As New GH_RuntimeMessage(String.Format("New {0} script compiled", Language), GH_RuntimeMessageLevel.Blank, String.Format("{0} component", Name))
      Grasshopper.Instances.DocumentEditor.SetStatusBarEvent(msg)
    Catch ex As Exception

    End Try
    Return True
  End Function

  ''' <summary>
  ''' Shared compiler settings that derived classes can pass to their compiler. Debug information is
  ''' included so runtime errors in SolveInstance can report line numbers.
  ''' </summary>
  Protected Function ScriptAssemblyCompilerParameters() As CompilerParameters
    Dim param As New CompilerParameters()
    ' Each compile writes to a new DLL in the temp folder under a random Guid name, so repeated
    ' compiles never overwrite a loaded assembly file.
    param.OutputAssembly = Path.GetTempPath() + Guid.NewGuid().ToString() + ".dll"
    param.GenerateExecutable = False
    param.GenerateInMemory = False
    param.IncludeDebugInformation = True
    param.TreatWarningsAsErrors = False
    param.WarningLevel = 4

    For Each s As String In GH_ScriptEditor.DefaultAssemblyLocations()
      param.ReferencedAssemblies.Add(s)
    Next

    If m_source IsNot Nothing AndAlso m_source.References IsNot Nothing Then
      For Each rfn As String In m_source.References
        ' A reference is added only if the file exists and Assembly.LoadFile accepts it. A load
        ' failure is reported through Grasshopper.Tracing and that reference is skipped.
        If Not File.Exists(rfn) Then Continue For
        Try
          Dim asm As Assembly = Assembly.LoadFile(rfn)
          param.ReferencedAssemblies.Add(rfn)
        Catch ex As Exception
          Dim id As New Guid("{800AF1E3-DFA1-420a-BA06-A7E1A5CEF8F4}")
          Grasshopper.Tracing.Assert(id, "Referenced Assembly failed to load: " + rfn)
        End Try
      Next
    End If

    Return param
  End Function

  ''' <summary>
  ''' Removes the six marker strings that ShowScriptEditor uses to find the editable regions in
  ''' CreateSource output. Overridable so a derived class can handle its own markers.
  ''' </summary>
  Protected Overridable Function RemoveTemplateTags(ByVal source As String) As String
    source = source.Replace("{5A4F9E75-052F}", String.Empty)
    source = source.Replace("{A212044D-CBBF}", String.Empty)

    source = source.Replace("{9B9317FF-34AE}", String.Empty)
    source = source.Replace("{D62AA8D4-DA59}", String.Empty)

    source = source.Replace("{AC616A7F-4164}", String.Empty)
    source = source.Replace("{5A6A1B50-F4A1}", String.Empty)

    Return source
  End Function

  ''' <summary>
  ''' Looks for compiler errors that mention Rhino.Geometry.Plane together with Xaxis, Yaxis or
  ''' Zaxis. After user consent, it rewrites those member accesses to XAxis, YAxis and ZAxis in both
  ''' code strings. It returns True only when code was changed.
  ''' </summary>
  Private Function AutoFixPlaneAxisPropertyBreak(ByVal result As CompilerResults, ByVal code As ScriptSource) As Boolean
    Dim errorLines As New List(Of Integer)
    For Each err As CompilerError In result.Errors
      ' VB Like patterns with "*" wildcards; Like compares case-sensitively by default, so only
      ' the old casing matches.
      If err.ErrorText Like "*Rhino.Geometry.Plane*Xaxis*" Then
        errorLines.Add(err.Line)
      ElseIf err.ErrorText Like "*Rhino.Geometry.Plane*Yaxis*" Then
        errorLines.Add(err.Line)
      ElseIf err.ErrorText Like "*Rhino.Geometry.Plane*Zaxis*" Then
        errorLines.Add(err.Line)
      End If
    Next

    If errorLines.Count = 0 Then Return False

    Dim message As String = "The code inside this component seems to be written for an older version of RhinoCommon which used a different casing for certain properties on the Rhino.Geometry.Plane type. Would you like me to try and fix these problems on my own?"
    Dim result2 As DialogResult = MessageBox.Show(message, "Rhino SDK breakage", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
    ' The default button is Cancel. Any answer other than Yes leaves the code untouched, and the
    ' errors are reported normally.
    If result2 <> DialogResult.Yes Then Return False

    ' The undo record is made before the strings change, so undo restores the old code.
    Me.RecordUndoEvent("SDK Break Fix")
    ' Splitting on the CR and LF characters separately, with empty entries removed, also drops
    ' blank lines, so the rejoined code has no empty lines.
    Dim scriptCode = code.ScriptCode.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
    For i As Integer = 0 To scriptCode.Length - 1
      scriptCode(i) = scriptCode(i).Replace(".Xaxis", ".XAxis")
      scriptCode(i) = scriptCode(i).Replace(".Yaxis", ".YAxis")
      scriptCode(i) = scriptCode(i).Replace(".Zaxis", ".ZAxis")
    Next

    Dim additionalCode = code.AdditionalCode.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
    For i As Integer = 0 To additionalCode.Length - 1
      additionalCode(i) = additionalCode(i).Replace(".Xaxis", ".XAxis")
      additionalCode(i) = additionalCode(i).Replace(".Yaxis", ".YAxis")
      additionalCode(i) = additionalCode(i).Replace(".Zaxis", ".ZAxis")
    Next

    ' The fixed code is written back into the ScriptSource object that was passed in, which is
    ' m_source when called from CreateScriptType.
    code.ScriptCode = String.Join(Environment.NewLine, scriptCode)
    code.AdditionalCode = String.Join(Environment.NewLine, additionalCode)
    Return True
  End Function
#End Region

#End Region

#Region "Component Appearance"

#Region "Component Icons"
  Protected Overrides ReadOnly Property Icon() As Bitmap
    Get
      Return Nothing
    End Get
  End Property
#End Region

#Region "Component Exposure"
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property
#End Region

#Region "Component Instance Hints"
  Public Overrides ReadOnly Property InstanceDescription() As String
    Get
      ' Null source and empty code give the same hint. Once code exists, Nothing is returned and
      ' no instance description is shown.
      If m_source Is Nothing Then
        Return "No script code. Double click the component to add script source."
      End If

      If String.IsNullOrEmpty(m_source.ScriptCode) Then
        Return "No script code. Double click the component to add script source."
      End If

      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Empty by default. VariableParameterMaintenance assigns this list to every script input, so
  ''' derived classes override it to offer type hints.
  ''' </summary>
  Protected Overridable ReadOnly Property AvailableTypeHints As List(Of IGH_TypeHint)
    Get
      Return New List(Of IGH_TypeHint)()
    End Get
  End Property
#End Region

#End Region

#Region "Component Menu & Options"
  Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
    Dim menuItem As ToolStripMenuItem = Menu_AppendItem(menu, "Edit Source…", AddressOf Menu_EditClicked)
    menuItem.Font = GH_FontServer.NewFont(menuItem.Font, FontStyle.Bold)

    Dim hasCode As Boolean = False
    If m_source IsNot Nothing AndAlso Not String.IsNullOrEmpty(m_source.ScriptCode) Then
      hasCode = True
    End If
    ' Export is enabled only when there is script code. Menu_SourceCodeClicked checks again in
    ' case the state changes.
    Menu_AppendItem(menu, "Export Source…", AddressOf Menu_SourceCodeClicked, hasCode)
    Menu_AppendItem(menu, "Manage Assemblies…", AddressOf Menu_RefAssembliesClicked)
    Menu_AppendSeparator(menu)

    Dim tipText As ToolStripMenuItem = Menu_AppendItem(menu, "Tooltip Text")
    Dim tipDesc As ToolStripMenuItem = Menu_AppendItem(menu, "Tooltip Description")
    ' Each text box commits only on Enter, through the KeyDown handlers below.
    Menu_AppendTextItem(tipText.DropDown, TooltipText, AddressOf Menu_TooltipTextKeyDown, Nothing, True, 200, True)
    Menu_AppendTextItem(tipDesc.DropDown, TooltipDesc, AddressOf Menu_TooltipDescKeyDown, Nothing, True, 300, True)
    Menu_AppendSeparator(menu)

    ' The count covers both Shared caches, so it reflects every script component of this kind, not
    ' just this one.
    Dim cacheCount As Integer = m_assemblyCache.Count + m_failedCache.Count
    Dim destructMenu As ToolStripMenuItem = Menu_AppendItem(menu, String.Format("Destroy Caches ({0})", cacheCount), _
     New EventHandler(AddressOf Me.Menu_DestroyAssemblyCaches), (cacheCount > 0))
    destructMenu.ToolTipText = "Erase all cached compiler results. Ideally you should never have to do this."

    Menu_AppendSeparator(menu)
  End Sub

  Private Sub Menu_TooltipTextKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Enter
        ' An unchanged text does not create an undo record.
        If TooltipText = sender.Text Then Return
        RecordUndoEvent("Tooltip Text")
        TooltipText = sender.Text
    End Select
  End Sub

  Private Sub Menu_TooltipDescKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Enter
        If TooltipDesc = sender.Text Then Return
        RecordUndoEvent("Tooltip Description")
        TooltipDesc = sender.Text
    End Select
  End Sub

  ''' <summary>
  ''' Clears the caches for all script components. Components that still hold m_script keep their
  ''' type until they are next invalidated.
  ''' </summary>
  Private Sub Menu_DestroyAssemblyCaches(ByVal sender As Object, ByVal e As EventArgs)
    m_assemblyCache.Clear()
    m_failedCache.Clear()
  End Sub

  Private Sub Menu_RefAssembliesClicked(ByVal sender As Object, ByVal e As EventArgs)
    If m_source Is Nothing Then
      m_source = New ScriptSource()
    End If

    Dim browser As New GH_AssemblyBrowser()
    GH_WindowsFormUtil.CenterFormOnCursor(browser, True)

    ' When the component is in a document, references used by the other script components there
    ' are offered as extra assemblies under "Document".
    Dim doc As GH_Document = OnPingDocument()
    If doc IsNot Nothing Then
      Dim current As New SortedDictionary(Of String, Boolean)()
      For Each pth As String In m_source.References
        ' Keys are upper-cased so paths that differ only by case count as one assembly.
        current.Add(pth.ToUpperInvariant(), True)
      Next

      Dim additional As New List(Of String)()
      For Each obj As IGH_DocumentObject In doc.Objects
        If obj Is Me Then Continue For

        Dim other As Component_GenericScript = TryCast(obj, Component_GenericScript)
        If other Is Nothing Then Continue For

        For Each pth As String In other.m_source.References
          If current.ContainsKey(pth.ToUpperInvariant()) Then Continue For
          ' Adding the path to current as well keeps a path shared by several other components
          ' from being listed twice.
          current.Add(pth.ToUpperInvariant(), False)
          additional.Add(pth)
        Next
      Next

      browser.AssignExtraAssemblies("Document", additional)
    End If

    browser.AddAssemblies(m_source.References)
    Dim rc As DialogResult = browser.ShowDialog()
    ' Only a confirmed dialog with actual changes replaces the reference list and forces a
    ' recompile.
    If (rc = DialogResult.OK) AndAlso browser.AssembliesChanged Then
      m_source.References = New List(Of String)(browser.Assemblies)
      m_script = Nothing
      ExpireSolution(True)
    End If
  End Sub

  Private Sub Menu_SourceCodeClicked(ByVal sender As Object, ByVal e As EventArgs)
    If m_source Is Nothing Then Return
    If String.IsNullOrEmpty(m_source.ScriptCode) Then
      MsgBox("No code available", MsgBoxStyle.Information, "Source code error")
      Return
    End If

    Dim saveFile As New SaveFileDialog()
    saveFile.Title = SourceCodeDialogTitle
    saveFile.Filter = SourceCodeFileFilter

    Dim rc As DialogResult = saveFile.ShowDialog()
    If rc = DialogResult.OK Then
      Try
        ' The exported file is the full generated source with the markers stripped, the same text
        ' that is compiled. Write failures are only reported on the Rhino command line.
        Dim code As String = CreateSource(m_source)
        code = RemoveTemplateTags(code)

        Using writer As New StreamWriter(saveFile.FileName)
          writer.Write(code)
        End Using

        RhinoApp.WriteLine(SourceCodeProductName + " code written to: " + saveFile.FileName)
      Catch ex As Exception
        RhinoApp.WriteLine(SourceCodeProductName + " code could not be written...")
      End Try
    End If
  End Sub

  Private Sub Menu_EditClicked(ByVal sender As Object, ByVal e As EventArgs)
    Me.ShowScriptEditor()
  End Sub
#End Region

#Region "Script Editor Management"
  ''' <summary>
  ''' Shows a language-specific cursor while the editor is being built and restores the normal
  ''' cursor afterwards.
  ''' </summary>
  Private Sub SetCursor(ByVal activate As Boolean)
    If Instances.ActiveCanvas Is Nothing Then Return

    If Not activate Then
      Instances.CursorServer.ResetCursor(Instances.ActiveCanvas)
      Return
    End If

    ' A VB Static local keeps its value between calls on this instance, so the custom cursor is
    ' attached only on the first activation.
    Static CustomCursor As Boolean = True
    If CustomCursor Then
      If Language = GH_ScriptLanguage.VisualBasic Then
        Instances.CursorServer.AttachCursor(Instances.ActiveCanvas, "GH_VB")
      ElseIf Language = GH_ScriptLanguage.CSharp Then
        Instances.CursorServer.AttachCursor(Instances.ActiveCanvas, "GH_CS")
      End If
      CustomCursor = False

      RhinoApp.Wait()
    End If
  End Sub

  Public Sub ShowScriptEditor()
    Me.SetCursor(True)

    'Collect the referenced assemblies for the editor.
    Dim customReferences As List(Of GH_CustomReference) = Nothing
    If m_source IsNot Nothing AndAlso m_source.References IsNot Nothing Then
      customReferences = New List(Of GH_CustomReference)()
      For Each reference As String In m_source.References
        Try
          If String.IsNullOrEmpty(reference) Then Continue For
          If Not File.Exists(reference) Then Continue For

          Dim customReference As New GH_CustomReference()
          customReference.Assembly = Assembly.LoadFrom(reference)
          If customReference.Assembly Is Nothing Then Continue For

          customReferences.Add(customReference)
        Catch ex As Exception

        End Try
      Next
    End If

    'Create a new Code Editor
    Dim editor As New GH_ScriptEditor(Me)
    editor.Language = Language
    editor.RegisterMembers(customReferences)

    'Fill the editor with current content.
    Dim lines As New GH_EditorCodeLines()
    ' The editor content is the full generated source. The marker pairs inside it decide which
    ' lines are shown and how they are flagged.
    Dim code As String = CreateSource(m_source)

    ' Parse custom source from component and apply it to the script editor
    Dim sourceLines As String() = code.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
    ' p1 is set between the first and second marker pairs; p2 is set between the third pair.
    Dim p1 As Boolean = False
    Dim p2 As Boolean = False
    For i As Integer = 0 To sourceLines.Length - 1
      Dim line As String = sourceLines(i).TrimEnd()

      ' A marker counts only at the end of the trimmed line. The marker text is removed, and the
      ' remaining line is added with the flag True.
      If line.EndsWith("{5A4F9E75-052F}", StringComparison.OrdinalIgnoreCase) Then
        line = line.Replace("{5A4F9E75-052F}", String.Empty)
        p1 = True
        lines.Add(line, True)
      ElseIf line.EndsWith("{A212044D-CBBF}", StringComparison.OrdinalIgnoreCase) Then
        line = line.Replace("{A212044D-CBBF}", String.Empty)
        p1 = False
        lines.Add(line, True)

      ElseIf line.EndsWith("{9B9317FF-34AE}", StringComparison.OrdinalIgnoreCase) Then
        line = line.Replace("{9B9317FF-34AE}", String.Empty)
        p1 = True
        lines.Add(line, True)
      ElseIf line.EndsWith("{D62AA8D4-DA59}", StringComparison.OrdinalIgnoreCase) Then
        line = line.Replace("{D62AA8D4-DA59}", String.Empty)
        p1 = False
        lines.Add(line, True)

      ElseIf line.EndsWith("{AC616A7F-4164}", StringComparison.OrdinalIgnoreCase) Then
        ' Lines between the third pair of markers, including the marker lines themselves, are left
        ' out of the editor completely.
        line = line.Replace("{AC616A7F-4164}", String.Empty)
        p2 = True

      ElseIf line.EndsWith("{5A6A1B50-F4A1}", StringComparison.OrdinalIgnoreCase) Then
        line = line.Replace("{5A6A1B50-F4A1}", String.Empty)
        p2 = False
      Else
        ' Append all - user's lines
        If p2 = False Then
          ' Ordinary lines inside a p1 region are added with the flag False; all other ordinary
          ' lines get True.
          lines.Add(line, Not p1)
        End If
      End If
    Next
    editor.SetSourceCode(lines)

    editor.FocusOnSource()

    'Show the form.
    GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
    Me.SetCursor(False)
    editor.Show(Instances.DocumentEditor)
  End Sub

  ''' <summary>
  ''' Called with the editor's edited content. Mutable block 0 becomes ScriptCode and block 1
  ''' becomes AdditionalCode, each joined with Environment.NewLine. A missing block becomes an empty
  ''' string.
  ''' </summary>
  Public Sub SourceCodeChanged(ByVal sender As GH_ScriptEditor)
    'Put if back together into a single
    Dim lines As GH_EditorCodeLines = sender.GetSourceCode()

    ' Get user's lines which are not completely protected
    Dim p0 As String() = lines.GetMutableCodeBlock(0)
    ' Get protected lines
    Dim p1 As String() = lines.GetMutableCodeBlock(1)

    ' Generate strings
    Dim s0 As String = String.Empty
    If p0 IsNot Nothing Then
      s0 = String.Join(Environment.NewLine, p0)
    End If

    Dim s1 As String = String.Empty
    If p1 IsNot Nothing Then
      s1 = String.Join(Environment.NewLine, p1)
    End If

    Application.DoEvents()

    If m_source Is Nothing Then
      m_source = New ScriptSource()
    End If
    ' An ordinal comparison with both stored strings. If nothing changed, no undo record, autosave
    ' or recompile happens.
    If m_source.ScriptCode.Equals(s0, StringComparison.Ordinal) AndAlso m_source.AdditionalCode.Equals(s1, StringComparison.Ordinal) Then
      Return
    End If

    'Record undo event and set source code.
    Me.RecordUndoEvent("Code change")
    m_source.ScriptCode = s0
    m_source.AdditionalCode = s1

    'Send notification of component change.
    Me.TriggerAutoSave(GH_AutoSaveTrigger.object_generic)
    ' Clearing the compiled script makes the next solve hash and compile the new code.
    m_script = Nothing
    ExpireSolution(True)
  End Sub

  Public Property TooltipText As String
    Get
      Return m_tooltipText
    End Get
    Set(ByVal value As String)
      m_tooltipText = value
    End Set
  End Property

  Public Property TooltipDesc As String
    Get
      Return m_tooltipDesc
    End Get
    Set(ByVal value As String)
      m_tooltipDesc = value
    End Set
  End Property

#End Region

#Region "Preview Management"
  ''' <summary>
  ''' Adds the script instance's own preview bounds when they are valid, so geometry drawn by the
  ''' script is not clipped.
  ''' </summary>
  Public Overrides ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox
    Get
      Dim result As BoundingBox = MyBase.ClippingBox

      If m_script IsNot Nothing AndAlso m_script.Instance IsNot Nothing Then
        Dim script_result As BoundingBox = m_script.Instance.ClippingBox
        If script_result.IsValid Then
          result.Union(script_result)
        End If
      End If

      Return result
    End Get
  End Property

  Public Overrides Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs)
    MyBase.DrawViewportMeshes(args)

    ' Preview comes from the script only while a compiled instance exists. After any invalidation
    ' it stops until the next solve rebuilds the instance.
    If m_script IsNot Nothing AndAlso m_script.Instance IsNot Nothing Then
      m_script.Instance.DrawViewportMeshes(args)
    End If
  End Sub

  Public Overrides Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)
    MyBase.DrawViewportWires(args)

    If m_script IsNot Nothing AndAlso m_script.Instance IsNot Nothing Then
      m_script.Instance.DrawViewportWires(args)
    End If
  End Sub
#End Region

#Region "Parameter Management"
  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
    ' The index argument is not used by CreateParameter; the nicknames x and y are assigned
    ' explicitly afterwards.
    Dim default_x As IGH_Param = CreateParameter(GH_ParameterSide.Input, 0)
    Dim default_y As IGH_Param = CreateParameter(GH_ParameterSide.Input, 1)

    default_x.NickName = "x"
    default_y.NickName = "y"

    pManager.AddParameter(default_x)
    pManager.AddParameter(default_y)
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
    ' Output 0 is always this text parameter. CanInsertParameter and CanRemoveParameter keep it
    ' fixed, and the output loops and hashing start at index 1.
    pManager.AddTextParameter("out", "out", "Print, Reflect and Error streams", GH_ParamAccess.item)

    Dim default_a As IGH_Param = CreateParameter(GH_ParameterSide.Output, 1)
    pManager.AddParameter(default_a)

    ' Gives the default parameters their names, descriptions and script settings right away.
    VariableParameterMaintenance()
  End Sub
#End Region

#Region "IGH_VariableParameterComponent implementation"
  Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
    ' Nothing can be inserted before or in place of output 0, "out".
    If side = GH_ParameterSide.Output AndAlso index = 0 Then
      Return False
    End If

    Return True
  End Function

  Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
    If side = GH_ParameterSide.Output AndAlso index = 0 Then
      Return False
    End If

    Return True
  End Function

  Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Grasshopper.Kernel.IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
    ' The parameter layout is part of the cache hash, so any new parameter makes the current
    ' compiled script stale.
    m_script = Nothing

    Select Case side
      Case GH_ParameterSide.Input
        Dim result As New Param_ScriptVariable()
        ' Picks a nickname, based on the letters xyzuvw, that no existing input already uses.
        ' Outputs use ABCDEF the same way.
        result.NickName = GH_ComponentParamServer.InventUniqueNickname("xyzuvw", Params.Input)
        Return result
      Case GH_ParameterSide.Output
        Dim result As New Param_GenericObject()
        result.NickName = GH_ComponentParamServer.InventUniqueNickname("ABCDEF", Params.Output)
        Return result
    End Select

    Return Nothing
  End Function

  Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
    m_script = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Brings every parameter into line after the layout changes. Names and descriptions follow
  ''' nicknames, and script inputs get tree access, optional status and type hints.
  ''' </summary>
  Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
    For i As Integer = 0 To Params.Input.Count - 1
      Dim param As IGH_Param = Params.Input(i)

      param.Name = param.NickName
      param.Description = String.Format("Script Variable {0}", param.NickName)

      Dim script_param As Param_ScriptVariable = TryCast(param, Param_ScriptVariable)
      If script_param Is Nothing Then Continue For

      ' Inputs are optional, so an unconnected input does not block the solve; its argument is
      ' then whatever the data access yields for an empty input.
      script_param.AllowTreeAccess = True
      script_param.Optional = True
      script_param.ShowHints = True
      script_param.Hints = AvailableTypeHints
    Next

    For i As Integer = 1 To Params.Output.Count - 1
      Dim param As IGH_Param = Params.Output(i)

      param.Name = param.NickName
      param.Description = String.Format("Output parameter {0}", param.NickName)
    Next

    ' Renamed parameters change the hash, so the compiled script is dropped here too.
    m_script = Nothing
  End Sub
#End Region

#Region "(de)serialization"
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    ' Tooltip overrides are written only when set, so files without them carry no keys for them.
    If m_source IsNot Nothing Then
      m_source.Write(writer)
    End If

    If Not String.IsNullOrEmpty(TooltipText) Then
      writer.SetString("TooltipTextOverride", TooltipText)
    End If
    If Not String.IsNullOrEmpty(TooltipDesc) Then
      writer.SetString("TooltipDescriptionOverride", TooltipDesc)
    End If
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' Reading fully resets the state: a fresh source, cleared messages and no compiled script. The
    ' code is compiled again on the next solve.
    m_source = New ScriptSource()
    m_source.Read(reader)
    ' Guarantees ScriptCode is not Nothing, because SourceCodeChanged calls Equals on it.
    If String.IsNullOrEmpty(m_source.ScriptCode) Then
      m_source.ScriptCode = String.Empty
    End If
    m_compilerErrors.Clear()
    m_script = Nothing
    TooltipText = String.Empty
    TooltipDesc = String.Empty
    ' The fields are passed ByRef, so a missing key leaves the empty value set just above.
    reader.TryGetString("TooltipTextOverride", m_tooltipText)
    reader.TryGetString("TooltipDescriptionOverride", m_tooltipDesc)
    Return MyBase.Read(reader)
  End Function
#End Region
End Class
