' Builds the shared machinery for script components that compile user-written source while the
' program runs and execute it on each solve iteration. A subclass supplies the default code, how
' the user's text is wrapped into full source (CreateSource) and how that source is compiled
' (CompileSource). This class strips the editor's marker tags, compiles, finds the Script_Instance
' type, creates one instance and passes converted input values to InvokeRunScript. The
' m_assembly_expired flag is the shared switch: code edits, reference changes, hint or access
' changes and loading an older file set it, and the next solve recompiles through CreateType
' before running. Output 0 is a fixed text stream for compiler messages and runtime errors, while
' every other input and output is a variable parameter.
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.CodeDom
Imports System.CodeDom.Compiler

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Imports GH_IO
Imports GH_IO.Serialization

Namespace ScriptComponents
''' <summary>
''' Cannot be created on its own; a concrete subclass must supply the six members below, which fix
''' the language-specific parts: default code, source wrapping, compilation and the export dialog
''' texts.
''' </summary>
Public MustInherit Class Component_DotNET_GenericScript
    Inherits GH_Component
    Implements IGH_VarParamComponent

    '-----------------------------------------------------------------------------------------------
    'Methods forced to be implemented
    '-----------------------------------------------------------------------------------------------
    Protected MustOverride ReadOnly Property DefaultCode() As String
    ''' <summary>
    ''' CreateType reads Errors and CompiledAssembly from the returned results; CompilerParams below
    ''' can build the options for it.
    ''' </summary>
    Protected MustOverride Function CompileSource(ByVal source As String) As CodeDom.Compiler.CompilerResults
    ''' <summary>
    ''' DisplaySourceEditor splits this text on line feeds and reads the marker tags at line ends,
    ''' so without them every line is shown read-only.
    ''' </summary>
    Protected MustOverride Function CreateSource(ByVal code As Script_UserData) As String
    ''' <summary>
    ''' Filter used by the Export Source save dialog.
    ''' </summary>
    Protected MustOverride ReadOnly Property SourceCodeFileFilter As String
    Protected MustOverride ReadOnly Property SourceCodeDialogTitle As String
    ''' <summary>
    ''' Prefix for the command-line messages that report an export's success or failure.
    ''' </summary>
    Protected MustOverride ReadOnly Property SourceCodeProductName As String

    '-----------------------------------------------------------------------------------------------
    'Member variables to store run-time data.
    '-----------------------------------------------------------------------------------------------
    Protected m_script As Script_UserData
    ''' <summary>
    ''' Created lazily in SolveInstance and cleared whenever CreateType recompiles, so one instance
    ''' serves all iterations between compiles.
    ''' </summary>
    Protected m_script_instance As IGH_ScriptInstance = Nothing
    ''' <summary>
    ''' The compiled Script_Instance type; Nothing after a failed or skipped compile, which makes
    ''' SolveInstance stop.
    ''' </summary>
    Protected m_script_type As System.Type = Nothing
    ''' <summary>
    ''' Starts True so the first solve compiles; CreateType clears it, and edits, reference changes
    ''' and hint events set it again.
    ''' </summary>
    Protected m_assembly_expired As Boolean = True

    ''' <summary>
    ''' Places the component under "Logic" / "Script" and starts it on DefaultCode, which
    ''' SolveInstance treats as no code until the user edits it.
    ''' </summary>
    Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal sDescription As String)
        MyBase.New(sName, sAbbreviation, sDescription, "Logic", "Script")
        Me.m_script = New Script_UserData()
        Me.m_script.m_script_source = Me.DefaultCode
        Me.m_script.m_additional_source = String.Empty
    End Sub
    Public Overrides Sub CreateAttributes()
        Me.m_attributes = New DotNET_GenericScript_Component_Attributes(Me)
    End Sub


    '-----------------------------------------------------------------------------------------------
    'IO Parameterisation
    '-----------------------------------------------------------------------------------------------
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        ' Default nicknames x and y match the input name pool set in ManagerConstructed.
        Dim x_param As IGH_Param = ConstructVariable(GH_VarParamSide.Input, "x")
        Dim y_param As IGH_Param = ConstructVariable(GH_VarParamSide.Input, "y")
        pManager.RegisterParam(x_param)
        pManager.RegisterParam(y_param)
    End Sub
    ''' <summary>
    ''' Output 0 must stay the string stream: IsVariableParam locks index 0, CreateType clears and
    ''' fills it, and SolveInstance writes errors to it.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.Register_StringParam("Output", "out", "Print, Reflect and Error streams")
        Dim param_a As IGH_Param = ConstructVariable(GH_VarParamSide.Output, "A")
        pManager.RegisterParam(param_a)
    End Sub
    '-----------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------
    'Exposure Descriptions. 
    '-----------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property
    ''' <summary>
    ''' Shows a prompt only while the source is empty or still the default; Nothing means no
    ''' instance-specific description.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription() As String
        Get
            If Me.m_script.m_script_source = Me.DefaultCode OrElse String.IsNullOrEmpty(Me.m_script.m_script_source) Then
                Return "No script code. Double click the component to add script source."
            Else
                Return Nothing
            End If
        End Get
    End Property


    '-----------------------------------------------------------------------------------------------
    'Solution Interface. 
    '-----------------------------------------------------------------------------------------------
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        '--------------------------------------------------------------------
        'Gap Logic on output parameter
        '--------------------------------------------------------------------
        DA.DisableGapLogic(0)

        '--------------------------------------------------------------------
        'Verify the source code has been added to the script
        '--------------------------------------------------------------------
        If Me.m_script.m_script_source.Equals(Me.DefaultCode) Then
            ' Keeps the compiled state marked stale, so the next solve with real code goes through
            ' a full compile in CreateType.
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "No code supplied")
            Me.m_assembly_expired = True
            Return
        End If
        ' Same stop for a source that is Nothing or empty.
        If String.IsNullOrEmpty(Me.m_script.m_script_source) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "No code supplied")
            Me.m_assembly_expired = True
            Return
        End If

        '--------------------------------------------------------------------
        'If the source code has not been added to the type, then it's time to 
        'create a new type, create a new type instance, and bind the type 
        'instance to the component!
        '--------------------------------------------------------------------
        If Not Me.CreateType(Me.m_script) Then Return


        '--------------------------------------------------------------------
        'If the type is null reference, an error probably happened. Return!!
        '--------------------------------------------------------------------
        If Me.m_script_type Is Nothing Then Return


        '--------------------------------------------------------------------
        'Otherwise, if everything has been set up (the script type is set and 
        'the script is set to a new type instance, then let's go ahead and
        'solve the instance...
        '--------------------------------------------------------------------
        If Me.m_script_instance Is Nothing Then
            ' The instance is reused for every later iteration and solve until CreateType clears
            ' it, so any state the script keeps in fields carries over between calls.
            Dim obj As Object = System.Activator.CreateInstance(Me.m_script_type)

            If obj Is Nothing Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "Script instance is a null reference")
                Return
            Else
                ' DirectCast throws if the compiled type does not implement IGH_ScriptInstance;
                ' this happens outside the Try around InvokeRunScript.
                Me.m_script_instance = DirectCast(obj, IGH_ScriptInstance)
            End If
        End If

        '--------------------------------------------------------------------
        'Take the input data from the 'params' - the standard one, and the 
        'variable ones - and copy those values to the variable engine!
        '--------------------------------------------------------------------
        Dim values As New List(Of Object)(Params.Input.Count)
        ' One entry per input, in input order, so the script reads values by index; a missing
        ' input still fills its slot with Nothing. Example: x as item and y as a three-item list
        ' give values = {x value, List of 3 objects}.
        For i As Integer = 0 To Params.Input.Count - 1
            ' The input's type hint (or the default hint) turns each item into the value the script reads.
            Dim hint As Parameters.IGH_TypeHint = DirectCast(Params.Input(i), Param_ScriptVariable).TypeHint
            ' Inputs without a chosen hint fall back to the default hint.
            If hint Is Nothing Then hint = New Parameters.Hints.GH_DefaultHint
            ' List access collects every item for this iteration into one nested list.
            If Params.Input(i).Access = GH_ParamAccess.list Then
                Dim list As New List(Of Types.GH_ScriptVariable)
                DA.GetDataList(Of Types.GH_ScriptVariable)(i, list)
                If list Is Nothing Then
                    values.Add(Nothing)
                Else
                    Dim v As New List(Of Object)
                    For Each x As Types.GH_ScriptVariable In list
                        ' Null items are kept as Nothing so the list keeps its length and
                        ' positions.
                        If x Is Nothing Then
                            v.Add(Nothing)
                        Else
                            ' ConvertData applies the hint to the variable in place before its
                            ' value is taken.
                            x.ConvertData(hint)
                            v.Add(x.DuplicateValue)
                        End If
                    Next
                    values.Add(v)
                End If
            Else
                Dim variable As Types.GH_ScriptVariable = Nothing
                ' When no item arrives, variable stays Nothing and the slot gets Nothing.
                DA.GetData(Of Types.GH_ScriptVariable)(i, variable)
                If variable Is Nothing Then
                    values.Add(Nothing)
                Else
                    variable.ConvertData(hint)
                    values.Add(variable.DuplicateValue)
                End If
            End If
        Next

        '--------------------------------------------------------------------
        'Solve the component using the .InvokeRunScript method - here is 
        'where we should pass back the values from the component with the 
        '.SetData method.
        '--------------------------------------------------------------------
        Try
            ' Passes the component, the active document, the iteration index, the values and DA,
            ' so the script writes its own outputs through DA.
            Me.m_script_instance.InvokeRunScript(Me, Rhino.RhinoDoc.ActiveDoc, DA.Iteration, values, DA)
        Catch ex As System.Exception
            ' Requesting file info lets the frame report a line number, which needs debug symbols
            ' such as those CompilerParams asks for.
            Dim st As StackTrace = New StackTrace(ex, True)
            ' With no frames only the message is reported, on the stream output and as a runtime
            ' error.
            If st.FrameCount = 0 Then
                DA.SetData(0, String.Format("error: {0} (no line number, sorry)", ex.Message))
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], ex.Message)
            Else
                ' Frame 0 is where the exception was thrown, which may be code the script called
                ' rather than the script itself; GetFileLineNumber gives 0 when no symbol data is
                ' available.
                Dim sf As StackFrame = st.GetFrame(0)
                DA.SetData(0, String.Format("error: {0} (line: {1})", ex.Message, sf.GetFileLineNumber))
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], String.Format("{0} (line: {1})", ex.Message, sf.GetFileLineNumber))
            End If
        End Try
    End Sub

    '-----------------------------------------------------------------------------------------------
    'Parameter Event Handling
    '-----------------------------------------------------------------------------------------------
    Protected Overridable ReadOnly Property AvailableTypeHints() As System.Collections.Generic.List(Of Parameters.IGH_TypeHint)
        Get
            ' The base returns an empty list, so inputs offer no hints unless a subclass overrides
            ' this; each call builds a new list.
            Return New Collections.Generic.List(Of Parameters.IGH_TypeHint)
        End Get
    End Property

    ''' <summary>
    ''' Hint or access changes alter the generated source, so the assembly is marked stale and the
    ''' event is marked handled; MenuClosed then re-solves.
    ''' </summary>
    Protected Sub OnParamEvent(ByVal sender As Grasshopper.Kernel.IGH_Param, ByVal e As Grasshopper.Kernel.GH_ParamEventArgs)
        Select Case e.Code
            Case "hint_changed", "list_changed"
                Me.m_assembly_expired = True
                e.Handled = True
        End Select
    End Sub

    '-----------------------------------------------------------------------------------------------
    'Variable Parameter Interface Implementation
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property IsInputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsInputVariable
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsOutputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsOutputVariable
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Only output 0 is fixed; every other slot on either side can be inserted or removed, which
    ''' keeps the error stream at index 0.
    ''' </summary>
    Public Function IsVariableParam(ByVal e As Grasshopper.Kernel.GH_VarParamEventArgs) As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsVariableParam
        If e.Side = GH_VarParamSide.Output AndAlso e.Index = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    '-----------------------------------------------------------------------------------------------
    'Parameter Attribution of data and translation to variables
    '-----------------------------------------------------------------------------------------------
    Private Sub FixInputParameter(ByVal nparam As Param_ScriptVariable)
        ' Names derive from the nickname, e.g. nickname "x" gives "Variable x" and "Script
        ' Variable x".
        nparam.Name = String.Format("Variable {0}", nparam.NickName)
        nparam.Description = String.Format("Script Variable {0}", nparam.NickName)
        ' Optional, so a solve still runs with unconnected inputs, which reach the script as
        ' Nothing.
        nparam.Optional = True
        nparam.ShowHints = True
        ' Each input gets the list AvailableTypeHints returns at this moment.
        nparam.Hints = Me.AvailableTypeHints
    End Sub
    Private Sub FixOutputParameter(ByVal nparam As IGH_Param)
        ' Nickname "A" gives "Result A".
        nparam.Name = String.Format("Result {0}", nparam.NickName)
        nparam.Description = String.Format("Output parameter {0}", nparam.NickName)
    End Sub

    '-----------------------------------------------------------------------------------------------
    'Parameter Constructors
    '-----------------------------------------------------------------------------------------------
    Public Function ConstructVariable(ByVal e As Grasshopper.Kernel.GH_VarParamEventArgs) As Grasshopper.Kernel.IGH_Param Implements Grasshopper.Kernel.IGH_VarParamComponent.ConstructVariable
        ' Called by the variable-parameter manager; names are built from whatever nickname the new
        ' parameter has, and ParametersModified reruns the Fix methods to refresh them.
        If e.Side = GH_VarParamSide.Input Then
            Dim nparam As New Parameters.Param_ScriptVariable
            FixInputParameter(nparam)
            Return nparam
        ElseIf e.Side = GH_VarParamSide.Output Then
            Dim nparam As New Grasshopper.Kernel.Parameters.Param_GenericObject
            FixOutputParameter(nparam)
            Return nparam
        End If
        ' Reached only for a side value other than Input or Output.
        Return Nothing
    End Function
    ''' <summary>
    ''' Overload used by RegisterInputParams, RegisterOutputParams and Read; the nickname is set
    ''' first so Name and Description are built from it.
    ''' </summary>
    Public Function ConstructVariable(ByVal side As GH_VarParamSide, ByVal param_nickname As String) As IGH_Param
        If side = GH_VarParamSide.Input Then
            Dim nparam As Param_ScriptVariable = New Param_ScriptVariable()
            nparam.NickName = param_nickname
            FixInputParameter(nparam)
            Return nparam
        ElseIf side = GH_VarParamSide.Output Then
            Dim nparam As New Grasshopper.Kernel.Parameters.Param_GenericObject
            nparam.NickName = param_nickname
            FixOutputParameter(nparam)
            Return nparam
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Inputs take names from "xyzuvw" and outputs from "ABCDEF", matching the defaults x, y and A.
    ''' </summary>
    Public Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As GH_VariableParameterManager) Implements Grasshopper.Kernel.IGH_VarParamComponent.ManagerConstructed
        Select Case side
            Case GH_VarParamSide.Input
                Dim mngr As New GH_CharPatternParamNameConstructor()
                mngr.StackDepth = 4
                mngr.SetCharPool("xyzuvw")
                manager.NameConstructor = mngr
            Case GH_VarParamSide.Output
                Dim mngr As New GH_CharPatternParamNameConstructor()
                mngr.StackDepth = 4
                mngr.SetCharPool("ABCDEF")
                manager.NameConstructor = mngr
        End Select
    End Sub

    ''' <summary>
    ''' Reapplies names, hints and optional flags after parameters change.
    ''' </summary>
    Public Sub ParametersModified(ByVal side As GH_VarParamSide) Implements Grasshopper.Kernel.IGH_VarParamComponent.ParametersModified
        Select Case side
            Case GH_VarParamSide.Input
                ' The For Each cast requires every input to be a Param_ScriptVariable, the same
                ' rule SolveInstance's DirectCast relies on.
                For Each input As Param_ScriptVariable In Params.Input
                    FixInputParameter(input)
                Next
            Case GH_VarParamSide.Output
                ' Starts at 1 so the fixed stream output keeps its own name.
                For i As Integer = 1 To Params.Output.Count - 1
                    FixOutputParameter(Params.Output(i))
                Next
        End Select
    End Sub
    '-----------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------
    'Script Compilation
    '-----------------------------------------------------------------------------------------------
    Protected Function CreateType(ByVal s_code As Script_UserData) As Boolean
        ' Returning True means "go on"; compilation happens only once per change to the flag.
        If Not Me.m_assembly_expired Then Return True
        ' Drops messages left on the stream output by an earlier compile.
        Me.Params.Output(0).ClearData()
        Me.m_script_type = Nothing
        Me.m_script_instance = Nothing
        ' Cleared before compiling, so a failed compile is not retried each solve: later solves
        ' return True here with m_script_type still Nothing and stop at SolveInstance's null-type
        ' check until something sets the flag again.
        Me.m_assembly_expired = False

        ' With both sources empty there is nothing to compile; the type stays Nothing and
        ' SolveInstance stops.
        If String.IsNullOrEmpty(s_code.m_script_source) AndAlso String.IsNullOrEmpty(s_code.m_additional_source) Then Return True

        '-----------------------------------------------------------------------------------------------
        'Check that the referenced assemblies exist and can be loaded, and report
        'those that cannot.
        If Not s_code.m_ref_assemblies Is Nothing Then
            ' Missing or unloadable references are reported as errors, but compilation still goes
            ' ahead.
            For Each assem_loc As String In s_code.m_ref_assemblies
                If Not File.Exists(assem_loc) Then
                    Me.AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, String.Format("Referenced assembly {0} does not exist", Path.GetFileName(assem_loc)))
                Else
                    Try
                        ' LoadFrom throws on every failure rather than returning Nothing.
                        System.Reflection.Assembly.LoadFrom(assem_loc)
                    Catch ex As Exception
                        Me.AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, String.Format("Referenced assembly {0} could not be loaded", Path.GetFileName(assem_loc)))
                    End Try
                End If
            Next
        End If

        ' Full source, then tags stripped, then compiled, so the compiler never sees the editor's
        ' marker tags.
        Dim source As String = CreateSource(s_code)
        source = Me.RemoveTemplateTags(source)
        Dim results As CompilerResults = Me.CompileSource(source)

        'Print out compile errors
        If results.Errors.Count > 0 Then
            ' Running index into output 0 at path {0}; starting at -1 puts the first message at
            ' index 0.
            Dim line As Integer = -1
            For Each err As CompilerError In results.Errors
                ' "Assuming assembly reference" notices are skipped and get no message or stream
                ' entry.
                If err.ErrorText.StartsWith("Assuming assembly reference", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim lines As List(Of String) = ScriptEditor.EditorCodeLines.StringSplit(vbCrLf, err.ErrorText)
                Dim level As GH_RuntimeMessageLevel = GH_RuntimeMessageLevel.Error
                Dim format As String = "Error: {0}"
                If err.IsWarning Then
                    level = GH_RuntimeMessageLevel.Warning
                    format = "Warning: {0}"
                End If
                ' err.Line counts lines of the compiled full source built by CreateSource.
                format &= String.Format(" (line {0})", err.Line)

                For Each s As String In lines
                    Me.AddRuntimeMessage(level, String.Format(format, s))
                    line += 1
                    Params.Output(0).AddVolatileData(New GH_Path(0), line, String.Format(format, s))
                Next
            Next
        End If

        'If the results had errors in them, then abort!!
        If results.Errors.HasErrors Then
            ' Only errors abort here; warnings alone are reported but the compile is used.
            Me.m_script_type = Nothing
            Me.m_script_instance = Nothing
            Return False
        End If

        'Attempt to assign the variable
        Dim compiled_assembly As System.Reflection.Assembly = results.CompiledAssembly
        ' Any failure clears both type and instance so SolveInstance never runs a partial result.
        If compiled_assembly Is Nothing Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "Assembly could not be compiled")
            Me.m_script_type = Nothing
            Me.m_script_instance = Nothing
            Return False
        End If

        'Get the type created within the compiled assembly
        Me.m_script_type = compiled_assembly.GetType("Script_Instance")
        ' The generated source must declare a type whose full name is exactly Script_Instance,
        ' with no namespace, or this lookup fails.
        If Me.m_script_type Is Nothing Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "Custom type could not be found in assembly")
            Me.m_script_type = Nothing
            Me.m_script_instance = Nothing
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Builds compiler options a subclass's CompileSource can use: a DLL on disk with debug data,
    ''' the host and framework references, then the user's references.
    ''' </summary>
    Protected Function CompilerParams() As CodeDom.Compiler.CompilerParameters

        ' A fresh GUID file name per call keeps each compile's output apart from DLLs loaded by
        ' earlier compiles.
        Dim compiler_params As New CodeDom.Compiler.CompilerParameters()

        ' Set output assembly name and temp dir for compiled source code
        compiler_params.OutputAssembly = String.Concat(System.IO.Path.GetTempPath(), Guid.NewGuid.ToString(), ".dll")

        ' Generate a dll on disk with debug information
        compiler_params.GenerateExecutable = False
        ' Writing to disk with debug information lets SolveInstance's StackTrace report script
        ' line numbers.
        compiler_params.GenerateInMemory = False
        compiler_params.IncludeDebugInformation = True
        compiler_params.TreatWarningsAsErrors = False
        compiler_params.WarningLevel = 4

        ' Add default output referenced Assemblies
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(Grasshopper.GH_InstanceServer)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(GH_IO.GH_ISerializable)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(RMA.OpenNURBS.IOn)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(Rhino.RhinoDoc)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(Uri)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Activator)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(XmlReader)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(Drawing.Color)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(System.Data.ConflictOption)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(Application)).Location)
        compiler_params.ReferencedAssemblies.Add(Assembly.GetAssembly(GetType(Microsoft.VisualBasic.AppWinStyle)).Location)

        ' Add custom referenced Assemblies
        If Not Me.m_script.m_ref_assemblies Is Nothing Then
            ' Missing files are skipped silently here, since CreateType reports them; a file that
            ' fails LoadFile raises an assertion and is not added.
            For Each assem_loc As String In Me.m_script.m_ref_assemblies
                If Not File.Exists(assem_loc) Then Continue For

                Try
                    Dim assem As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(assem_loc)
                    compiler_params.ReferencedAssemblies.Add(assem_loc)
                Catch ex As Exception
                    Dim assert_id As Guid = Guid.Empty
                    Grasshopper.ASSERT_Util.ASSERT(assert_id, "Referenced Assembly failed to load: " & assem_loc)
                End Try

            Next
        End If
        Return compiler_params

    End Function

    ''' <summary>
    ''' Removes all six marker tags wherever they occur; DisplaySourceEditor gives them their
    ''' meaning. Overridable so a subclass can strip more.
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

    '-----------------------------------------------------------------------------------------------
    'Editor Routines
    '-----------------------------------------------------------------------------------------------
    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
        Dim editor As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, "Edit Source…", AddressOf Me.Menu_EditClicked, Nothing, Nothing, True, False)
        editor.Font = New Font(editor.Font, FontStyle.Bold)

        ' Export is enabled only when the source is non-empty and not the default code.
        Menu_AppendGenericMenuItem(iMenu, "Export Source…", AddressOf Me.Menu_SourceCodeClicked, Nothing, Nothing, If((Not String.IsNullOrEmpty(Me.m_script.m_script_source) AndAlso Not (Me.m_script.m_script_source = Me.DefaultCode)), True, False), False)
        Menu_AppendSeparator(iMenu)

        Menu_AppendGenericMenuItem(iMenu, "Referenced Assemblies…", AddressOf Me.Menu_RefAssembliesClicked, Nothing, Nothing, True, False)
        Menu_AppendSeparator(iMenu)
        ' When the menu closes, an expired assembly, such as after a hint change through
        ' OnParamEvent, triggers an autosave and a new solve.
        AddHandler iMenu.Closed, AddressOf Me.MenuClosed
    End Sub

    Private Sub MenuClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs)
        If m_assembly_expired Then
            TriggerAutoSave()
            ExpireSolution(True)
        End If
    End Sub

    ''' <summary>
    ''' The browser edits the current list; it is applied and a recompile forced only on OK with a
    ''' changed set.
    ''' </summary>
    Private Sub Menu_RefAssembliesClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim assembly_browser As New ReferencedAssemblyBrowser
        assembly_browser.Assemblies = Me.m_script.m_ref_assemblies
        Dim result As DialogResult = assembly_browser.ShowDialog

        If result = Windows.Forms.DialogResult.OK AndAlso assembly_browser.AssemblySetChanged Then
            Me.m_script.m_ref_assemblies = assembly_browser.Assemblies
            Me.m_assembly_expired = True
            Me.ExpireSolution(True)
        End If
    End Sub
    Private Sub Menu_SourceCodeClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim source_code As String
        ' Shows a message box instead of the dialog when there is no source to export.
        If String.IsNullOrEmpty(Me.m_script.m_script_source) Then
            MsgBox("no code available", MsgBoxStyle.Information, "Source code error")
        Else
            source_code = CreateSource(Me.m_script)
            source_code = Me.RemoveTemplateTags(source_code)
            Dim dialog As New SaveFileDialog
            dialog.Title = Me.SourceCodeDialogTitle
            dialog.Filter = Me.SourceCodeFileFilter

            ' Write failures are caught and reported on the command line only.
            If dialog.ShowDialog() = DialogResult.OK Then
                Try
                    Using writer As New System.IO.StreamWriter(dialog.FileName)
                        writer.Write(source_code)
                    End Using
                    RMA.Rhino.RhUtil.RhinoApp.Print(Me.SourceCodeProductName & " code written to: " & dialog.FileName & vbCrLf)
                Catch ex As Exception
                    RMA.Rhino.RhUtil.RhinoApp.Print(Me.SourceCodeProductName & " code could not be written..." & vbCrLf)
                End Try
            End If
        End If
    End Sub
    Private Sub Menu_EditClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.DisplaySourceEditor()
    End Sub

    ''' <summary>
    ''' The base returns None, so SetCursor attaches no language cursor unless a subclass overrides
    ''' this.
    ''' </summary>
    Protected Overridable ReadOnly Property EditorLexer() As ScriptEditor.ScriptLanguage
        Get
            Return ScriptEditor.ScriptLanguage.None
        End Get
    End Property

    ''' <summary>
    ''' Shows a language cursor while the editor is prepared and resets it afterwards; does nothing
    ''' without an active canvas.
    ''' </summary>
    Protected Sub SetCursor(ByVal activate As Boolean)
        If Grasshopper.GH_InstanceServer.ActiveCanvas Is Nothing Then Return

        'First look to reset the cursor
        If Not activate Then
            Grasshopper.GH_InstanceServer.CursorServer.ResetCursor(Grasshopper.GH_InstanceServer.ActiveCanvas)
            Return
        End If

        'Define some variables
        Static set_cursor As Boolean = True

        If Not set_cursor Then Return
        If Me.EditorLexer = ScriptEditor.ScriptLanguage.VB Then
            Grasshopper.GH_InstanceServer.CursorServer.AttachCursor(Grasshopper.GH_InstanceServer.ActiveCanvas, "GH_VB")
        ElseIf Me.EditorLexer = ScriptEditor.ScriptLanguage.CS Then
            Grasshopper.GH_InstanceServer.CursorServer.AttachCursor(Grasshopper.GH_InstanceServer.ActiveCanvas, "GH_CS")
        End If
        set_cursor = False
        ' Pauses ten milliseconds through the application's Wait call after attaching the cursor.
        RMA.Rhino.RhUtil.RhinoApp.Wait(10)
    End Sub

    '-----------------------------------------------------------------------------------------------
    'Editor Backend Methods
    '-----------------------------------------------------------------------------------------------
    Public Sub DisplaySourceEditor()
        Me.SetCursor(True)
        ' Stays Nothing when no reference list exists, and RegisterMembers receives Nothing.
        Dim additional_references As List(Of ScriptEditor.CustomAssemblyReference) = Nothing
        If Not m_script.m_ref_assemblies Is Nothing Then
            additional_references = New Collections.Generic.List(Of ScriptEditor.CustomAssemblyReference)
            For Each asm_string As String In Me.m_script.m_ref_assemblies
                ' Any reference that is blank, missing or fails to load is skipped silently and
                ' left out of the editor's member lists.
                Try
                    If String.IsNullOrEmpty(asm_string) Then Continue For
                    If Not File.Exists(asm_string) Then Continue For
                    Dim RA As New ScriptEditor.CustomAssemblyReference()
                    RA.assembly = System.Reflection.Assembly.LoadFrom(asm_string)
                    If RA.assembly Is Nothing Then Continue For
                    additional_references.Add(RA)
                Catch ex As Exception
                End Try
            Next
        End If

        Dim editor As New ScriptEditor
        editor.Lexer = Me.EditorLexer
        editor.RegisterMembers(additional_references)

        Dim codeLines As New ScriptEditor.EditorCodeLines
        Dim full_source As String = CreateSource(Me.m_script)
        ' Splits on line feeds; TrimEnd then removes any trailing carriage return and spaces so
        ' markers at line ends are found.
        Dim lines As String() = full_source.Split(New String() {Grasshopper.ASSERT_Util.lf}, StringSplitOptions.None)
        ' These flags change as markers are met and apply to all following lines until the
        ' matching closing marker.
        Dim editable As Boolean = False
        Dim binary As Boolean = False
        For i As Integer = 0 To lines.Length - 1
            Dim line As String = lines(i).TrimEnd
            ' The first two markers open and close an editable region, and the next two open and
            ' close a second one; marker lines get True, the same flag locked lines get. Example:
            ' lines "A", "B"+first, "C", "D"+second, "E" leave only C editable.
            If line.EndsWith("{5A4F9E75-052F}", StringComparison.OrdinalIgnoreCase) Then
                line = line.Replace("{5A4F9E75-052F}", String.Empty)
                editable = True
                codeLines.Add(line, True)
            ElseIf line.EndsWith("{A212044D-CBBF}", StringComparison.OrdinalIgnoreCase) Then
                line = line.Replace("{A212044D-CBBF}", String.Empty)
                editable = False
                codeLines.Add(line, True)
            ElseIf line.EndsWith("{9B9317FF-34AE}", StringComparison.OrdinalIgnoreCase) Then
                line = line.Replace("{9B9317FF-34AE}", String.Empty)
                editable = True
                codeLines.Add(line, True)
            ElseIf line.EndsWith("{D62AA8D4-DA59}", StringComparison.OrdinalIgnoreCase) Then
                line = line.Replace("{D62AA8D4-DA59}", String.Empty)
                editable = False
                codeLines.Add(line, True)
            ElseIf line.EndsWith("{AC616A7F-4164}", StringComparison.OrdinalIgnoreCase) Then
                line = line.Replace("{AC616A7F-4164}", String.Empty)
                ' The last two markers open and close a hidden region; their own lines and every
                ' line between them are left out of the editor.
                binary = True
            ElseIf line.EndsWith("{5A6A1B50-F4A1}", StringComparison.OrdinalIgnoreCase) Then
                line = line.Replace("{5A6A1B50-F4A1}", String.Empty)
                binary = False
            Else
                If binary Then Continue For
                ' The flag passed is Not editable, so True marks a locked line.
                codeLines.Add(line, Not editable)
            End If
        Next

        editor.SetSourceCode(codeLines)
        ' Collapses every outline, then expands the one after the first editable line.
        editor.srcScript.Outlining.FullCollapse()
        editor.srcScript.Outlining.EnsureExpanded(codeLines.FirstNonReadOnlyIndex + 1)
        GH_WindowsFormUtil.CenterFormOnCursor(editor, True)

        ' Resets the cursor before the editor window opens.
        Me.SetCursor(False)

        ' The editor reports back through SourceCodeChanged and is shown modeless, owned by the
        ' document editor.
        AddHandler editor.SourceCodeChanged, AddressOf SourceCodeChanged
        editor.Show(Grasshopper.GH_InstanceServer.DocumentEditor)

    End Sub
    Private Sub SourceCodeChanged(ByVal sender As ScriptEditor)
        ' Unhooked first so one editor instance reports only once.
        RemoveHandler sender.SourceCodeChanged, AddressOf Me.SourceCodeChanged
        ' Autosaves before the new code is applied.
        Me.TriggerAutoSave(GH_AutoSaveTrigger.undefined)

        Dim script_source As String = sender.GetScriptCode()
        Dim additional_source As String = sender.GetAdditionalCode()

        sender.Hide()
        sender.Close()

        ' Lets the closed window clear before any recompile and re-solve.
        System.Windows.Forms.Application.DoEvents()
        ' With both texts unchanged by ordinal comparison nothing is recompiled.
        If Me.m_script.m_script_source.Equals(script_source, StringComparison.Ordinal) AndAlso Me.m_script.m_additional_source.Equals(additional_source, StringComparison.Ordinal) Then Exit Sub

        Me.m_script.m_script_source = script_source
        Me.m_script.m_additional_source = additional_source
        ' Marks the assembly stale and re-solves so CreateType compiles the new text.
        Me.m_assembly_expired = True
        Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Script data goes before the base component data; Read reads in the same order.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        Me.m_script.Write(writer)
        Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        Me.m_script.Read(reader)
        ' An empty source after reading falls back to the default code, so SolveInstance's default
        ' check applies.
        If String.IsNullOrEmpty(Me.m_script.m_script_source) Then Me.m_script.m_script_source = Me.DefaultCode

        'Support for older variable parameter files.
        If reader.ChunkExists("InputCache") Then
            Dim input_parameters As New List(Of Grasshopper.Kernel.IGH_Param)
            input_parameters.Add(Me.Params.Output(0))
            Me.Params.Output.Clear() : Me.Params.Output.AddRange(input_parameters)
            Me.Params.Input.Clear()

            Dim r1 As GH_IO.Serialization.GH_IReader = reader.FindChunk("InputCache")
            If Not r1 Is Nothing Then
                Dim it_count As Integer = r1.GetInt32("Count")
                For i As Integer = 0 To it_count - 1
                    Dim str As String = r1.GetString("Param", i)
                    Dim param As Grasshopper.Kernel.IGH_Param = Me.ConstructVariable(GH_VarParamSide.Input, str)
                    Me.Params.RegisterInputParam(param)
                Next
            End If

            Dim r2 As GH_IO.Serialization.GH_IReader = reader.FindChunk("OutputCache")
            If Not r2 Is Nothing Then
                Dim it_count As Integer = r2.GetInt32("Count")
                For i As Integer = 0 To it_count - 1
                    Dim str As String = r2.GetString("Param", i)
                    Dim param As Grasshopper.Kernel.IGH_Param = Me.ConstructVariable(GH_VarParamSide.Output, str)
                    Me.Params.RegisterOutputParam(param)
                Next
            End If
            ' Notifies of the new parameter set and marks the assembly stale so the next solve
            ' recompiles against it.
            Me.Params.OnParametersChanged()
            Me.m_assembly_expired = True
        End If
        ' Base data is read after the script data and legacy parameters are handled.
        Return MyBase.Read(reader)
    End Function

End Class
End Namespace
