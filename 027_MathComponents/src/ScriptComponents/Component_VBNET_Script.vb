' Generates, compiles and documents VB.NET script code for a scriptable component, and also
' defines a hidden legacy component that only rebuilds its parameter layout and reports warnings.
' The current class fills a template resource by replacing placeholder tokens with code blocks
' built from the component's parameters: typed input declarations, ByRef output declarations,
' per-input assignment code and per-output result code. Output index 0 is skipped by every output
' block, so only outputs from index 1 onward appear in the generated code. CreateSource assembles
' the text, and CompileSource hands it to the VB code provider with the base class's compiler
' parameters.
Imports System.Text
Imports System.CodeDom.Compiler
Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints

Namespace ScriptComponents

  ''' <summary>
  ''' Supplies the VB-specific pieces the generic script base asks for: type-hints, source
  ''' generation, compilation, help text and editor settings.
  ''' </summary>
  Public Class Component_VBNET_Script
    Inherits Component_DotNET_GenericScript

    Public Sub New()
      MyBase.New("DotNET VB Script", "VB", "A VB.NET scriptable component")
    End Sub

#Region "Add default type-hints"
    ''' <summary>
    ''' A new list is built on every read, so each caller gets its own copy; separators split it
    ''' into value types, coordinate and transform types, and geometry types.
    ''' </summary>
    Protected Overrides ReadOnly Property AvailableTypeHints() As List(Of IGH_TypeHint)
      Get
        Dim th As New List(Of IGH_TypeHint)
        th.Add(New GH_DefaultHint())
        th.Add(New GH_HintSeparator())
        th.Add(New GH_BooleanHint_VB())
        th.Add(New GH_IntegerHint_VB())
        th.Add(New GH_DoubleHint_VB())
        th.Add(New GH_StringHint_VB())
        th.Add(New GH_DateTimeHint())
        th.Add(New GH_ColorHint())
        th.Add(New GH_HintSeparator())
        th.Add(New GH_On3dPointHint())
        th.Add(New GH_On3dVectorHint())
        th.Add(New GH_OnPlaneHint())
        th.Add(New GH_OnIntervalHint())
        th.Add(New GH_OnXFormHint())
        th.Add(New GH_HintSeparator())
        th.Add(New GH_OnLineHint())
        th.Add(New GH_OnCircleHint())
        th.Add(New GH_OnArcHint())
        th.Add(New GH_OnCurveHint())
        th.Add(New GH_OnSurfaceHint())
        th.Add(New GH_OnBrepHint())
        th.Add(New GH_OnMeshHint())
        th.Add(New GH_OnGeometryHint())
        Return th
      End Get
    End Property
#End Region

#Region "Compiler Interop"
    ''' <summary>
    ''' A new provider is created per call, CompilerParams() from the base supplies options and
    ''' references, and the single source string is the only compilation unit; compile errors come
    ''' back inside CompilerResults rather than as exceptions.
    ''' </summary>
    Protected Overrides Function CompileSource(ByVal source As String) As CompilerResults
      Dim provider As New Microsoft.VisualBasic.VBCodeProvider()
      Return provider.CompileAssemblyFromSource(CompilerParams(), New String() {source})
    End Function
#End Region

#Region "Source Code Generation"
    ''' <summary>
    ''' Each Replace swaps every occurrence of its token, so a token used several times in the
    ''' template is filled everywhere; the year token takes the current year at generation time, and
    ''' the user script and additional source are inserted verbatim with no escaping.
    ''' </summary>
    Protected Overrides Function CreateSource(ByVal script As Script_UserData) As String

      ' Fails early with a named argument rather than a NullReferenceException on the first member
      ' access below.
      If script Is Nothing Then Throw New ArgumentNullException("script")

      Dim source As String = My.Resources.VB_Script_Template
      source = source.Replace("{F1E9C364-7C5C}", CodeBlock_Imports(script))
      source = source.Replace("{D02A6304-4F0B}", DateTime.Now.Year.ToString)

      source = source.Replace("{C5D44693-359B}", CodeBlock_Parameters())
      source = source.Replace("{661C96CD-DE31}", script.m_script_source)
      source = source.Replace("{5EFBB44A-673A}", script.m_additional_source)
      source = source.Replace("{9DA6A9FD-EDED}", CodeBlock_InputParameterAssignment())
      source = source.Replace("{64702E61-FE2B}", CodeBlock_OutputParameterDeclarations())
      source = source.Replace("{1A0040B5-9A3F}", CodeBlock_ParameterSignature())
      source = source.Replace("{04BE4B3A-3ED4}", CodeBlock_ParameterAssignment())
      Return source

    End Function

    ''' <summary>
    ''' Turns each referenced assembly path into one Imports line per namespace it contains;
    ''' problems become VB comment lines (starting with an apostrophe) rather than exceptions, so
    ''' generation continues and the message shows up in the generated source. A null or empty
    ''' reference list yields an empty string.
    ''' </summary>
    Private Function CodeBlock_Imports(ByVal script As Script_UserData) As String

      If script Is Nothing Then
        Throw New ArgumentNullException("script")
      End If

      If script.m_ref_assemblies Is Nothing Then
        Return String.Empty
      End If
      If script.m_ref_assemblies.Count = 0 Then
        Return String.Empty
      End If

      Dim sb As New StringBuilder()
      For Each _file As String In script.m_ref_assemblies

        ' A missing file is reported as a comment line instead of being skipped silently.
        If System.IO.File.Exists(_file) Then

          Try

            ' Reflection-only loading reads metadata without running the assembly's code; any load
            ' failure, such as a file that is not a valid assembly, falls into the Catch below.
            Dim _assembly As System.Reflection.Assembly = System.Reflection.Assembly.ReflectionOnlyLoadFrom(_file)
            Dim _name_spaces As List(Of String) = GH_ScriptComponentUtilities.FindAllNameSpaces(_assembly)

            ' An assembly with no namespaces still gets a comment line, so the user can see why no
            ' Imports appear for it.
            If _name_spaces Is Nothing OrElse _name_spaces.Count = 0 Then
              sb.AppendLine(String.Format("'No namespaces could be found for '{0}'", _file))
            Else
              For Each _name_space As String In _name_spaces
                sb.AppendLine(String.Format("Imports {0}", _name_space))
              Next
            End If

          Catch ex As Exception
            ' The exception message is embedded in the comment so the cause is visible in the
            ' exported source.
            sb.AppendLine(String.Format("'Import failed for '{0}': {1}", _file, ex.Message))
          End Try

        Else
          sb.AppendLine(String.Format("'Import failed for '{0}'. File not found.", _file))
        End If

      Next
      Return sb.ToString()

    End Function

    ''' <summary>
    ''' Joins the input and output declaration fragments, adding the comma only when both are
    ''' non-empty: "ByVal x As Object, ByVal y As Object" and "ByRef A As Object" give "ByVal x As
    ''' Object, ByVal y As Object, ByRef A As Object", and with no outputs past index 0 only the
    ''' input half is returned.
    ''' </summary>
    Private Function CodeBlock_Parameters() As String

      Dim _in As String = CodeBlock_InputParameters()
      Dim _out As String = CodeBlock_OutputParameters()

      If String.IsNullOrEmpty(_in) AndAlso String.IsNullOrEmpty(_out) Then Return String.Empty
      If String.IsNullOrEmpty(_in) Then Return _out
      If String.IsNullOrEmpty(_out) Then Return _in

      Return _in & ", " & _out

    End Function
    ''' <summary>
    ''' Each input becomes "ByVal name As Type", using the type-hint's TypeName or Object when there
    ''' is none; list access wraps the type, so a list input pts without a hint gives "ByVal pts As
    ''' List(Of Object)". The CType cast throws InvalidCastException if an input is not a
    ''' Param_ScriptVariable.
    ''' </summary>
    Private Function CodeBlock_InputParameters() As String

      Dim rc As New List(Of String)
      Dim code As String = String.Empty

      ' No inputs yields an empty string, which CodeBlock_Parameters treats as an absent half.
      If Params.Input.Count = 0 Then Return code

      For i As Integer = 0 To Params.Input.Count - 1

        'Grab a reference to the input param and the current type-hint for it
        Dim p As Param_ScriptVariable = CType(Params.Input(i), Param_ScriptVariable)
        Dim t As String = "Object"
        If p.TypeHint IsNot Nothing Then
          t = p.TypeHint.TypeName
        End If
        ' A hint can exist yet return an empty TypeName; that case also falls back to Object.
        If String.IsNullOrEmpty(t) Then t = "Object"

        Dim x As String = Nothing
        ' Any access other than list is declared as a single item here.
        If p.Access = GH_ParamAccess.list Then
          x = String.Format("ByVal {0} As List(Of {1})", p.NickName, t)
        Else
          x = String.Format("ByVal {0} As {1}", p.NickName, t)
        End If

        rc.Add(x)
      Next

      If rc.Count = 0 Then
        code = rc(0)
      Else
        code = String.Join(", ", rc.ToArray)
      End If

      Return code
    End Function
    ''' <summary>
    ''' Each output from index 1 onward becomes "ByRef name As Object" so the script can set it;
    ''' outputs take no type-hints, so they are always declared as Object.
    ''' </summary>
    Private Function CodeBlock_OutputParameters() As String

      Dim rc As New List(Of String)
      Dim code As String = String.Empty

      ' With only output 0 the result is empty; with no outputs at all the loop from 1 to -1 does
      ' not run, so the result is empty as well.
      If Params.Output.Count = 1 Then Return code

      For i As Integer = 1 To Params.Output.Count - 1

        'Grab a reference to the output param
        Dim p As IGH_Param = Params.Output(i)
        rc.Add(String.Format("ByRef {0} As Object", p.NickName))
      Next

      If rc.Count = 0 Then
        code = rc(0)
      Else
        code = String.Join(", ", rc.ToArray)
      End If

      Return code
    End Function

    ''' <summary>
    ''' For each input, picks the list or item template resource and fills its name, type and
    ''' zero-based index tokens; the index is written as text, so the generated code refers to each
    ''' input by its position and reordering inputs changes the generated code.
    ''' </summary>
    Private Function CodeBlock_InputParameterAssignment() As String
      Dim strInput As New StringBuilder
      For x As Integer = 0 To Params.Input.Count - 1
        Dim VariableName As String = Params.Input(x).NickName

        'Grab a reference to the type-hint on the input param.
        Dim hnt As IGH_TypeHint = CType(Params.Input(x), Param_ScriptVariable).TypeHint
        Dim VariableType As String = "System.Object"
        If hnt IsNot Nothing Then VariableType = hnt.TypeName

        Dim assignment As String = String.Empty
        If (Params.Input(x).Access = GH_ParamAccess.list) Then
          assignment = My.Resources.VB_InputParamList_Template

        ElseIf (Params.Input(x).Access = GH_ParamAccess.item) Then
          assignment = My.Resources.VB_InputParam_Template

        Else
          ' Any access other than list or item aborts the whole block with an empty string,
          ' discarding assignments already built for earlier inputs.
          ASSERT(New Guid("{59BDA08B-E7BD-42e5-B72F-4740E62311B6}"), "Invalid Parameter Access flag. Source code generation failed.")
          Return String.Empty
        End If

        assignment = assignment.Replace("{7F0A2DDA-D43D}", VariableName)
        assignment = assignment.Replace("{C62D29C7-F213}", VariableType)
        assignment = assignment.Replace("{C9474A41-931A}", x.ToString)

        strInput.Append(assignment & lf)
      Next x
      Return strInput.ToString
    End Function
    ''' <summary>
    ''' One Object local initialised to Nothing per output from index 1 onward, under the same names
    ''' used in the declaration fragment and the argument list.
    ''' </summary>
    Private Function CodeBlock_OutputParameterDeclarations() As String
      Dim strDeclaration As New StringBuilder

      For x As Integer = 1 To Params.Output.Count - 1

        strDeclaration.AppendLine(String.Format("  Dim {0} As System.Object = Nothing", Params.Output(x).NickName))
      Next

      Return strDeclaration.ToString
    End Function


    ''' <summary>
    ''' Produces the argument names in the same order as CodeBlock_Parameters declares them: all
    ''' inputs, then outputs from index 1. Inputs x, y and outputs out, A give "x, y, A"; changing
    ''' either ordering means changing both.
    ''' </summary>
    Private Function CodeBlock_ParameterSignature() As String

      Dim names As New List(Of String)

      For i As Integer = 0 To Params.Input.Count - 1
        names.Add(Params.Input(i).NickName)
      Next

      For i As Integer = 1 To Params.Output.Count - 1
        names.Add(Params.Output(i).NickName)
      Next

      Return String.Join(", ", names.ToArray)

    End Function
    ''' <summary>
    ''' For each output from index 1, fills the output template with the name and the output's own
    ''' index, so A at output index 1 gets "1"; unlike the input assignments, no line feed is
    ''' appended between entries.
    ''' </summary>
    Private Function CodeBlock_ParameterAssignment() As String
      Dim sb As New StringBuilder
      For i As Integer = 1 To Params.Output.Count - 1
        Dim outputName As String = Params.Output(i).NickName

        Dim code As String = My.Resources.VB_OutputParam_Template
        code = code.Replace("{7F0A2DDA-D43D}", outputName)
        code = code.Replace("{C9474A41-931A}", i.ToString)
        sb.Append(code)
      Next i
      Return sb.ToString
    End Function
#End Region

#Region "Default Code"
    ''' <summary>
    ''' Body text shown for a new component; the leading spaces indent it inside the generated
    ''' method.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultCode() As String
      Get
        Return "    'your code goes here…"
      End Get
    End Property
#End Region

#Region "Component"
    ''' <summary>
    ''' Must stay constant across builds because it identifies this component type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{FB6ABA99-FEAD-4e42-B5D8-C6DE5FF90EA6}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_VBNET_Script
      End Get
    End Property
#End Region

#Region "Documentation"
    ''' <summary>
    ''' The formatter receives HTML fragments: doubled quotes produce literal quote marks inside
    ''' attributes, and &lt;BR&gt; tags produce line breaks in the rendered help.
    ''' </summary>
    Protected Overrides Function HtmlHelp_Source() As String

      Dim html As New GUI.HTML.GH_HtmlFormatter()

      html.Title = "VB.NET Scripting"
      html.Description = "This component attempts to compile and run user specified VB.NET code. By default, the component contains no code. You can supply code by double-clicking the component or by picking the ""Edit…"" menu item. " &
                         "<BR><BR>Any errors that occur during compilation are sent to the 'out' output parameter and the component menu. " &
                         "<BR><BR> By default, there are two input parameters {x,y} and one output parameter {A}, all of which are of type <a href=""http://msdn.microsoft.com/en-us/library/system.object.aspx"" target=""_blank"">System.Object</a>. Input and output parameters can be added, deleted and renamed through the component menu."

      html.ContactURI = "support@plugin-vendor.example"

      html.AddRemark("If you are certain that a specific input parameter always provides data of the same type (say, Integer or OnCircle), then you can specify a type-hint for that parameter. Type-hints improve type-fidelity and runtime performance by removing some late-binding issues. " &
                     "<BR> Output parameters do not support type-hints at this point in spacetime.")

      html.AddRemark("You can use the Print() functions to echo strings to the 'out' parameter. Print works similar to <a href=""http://msdn.microsoft.com/en-us/library/system.string.format.aspx"" target=""_blank"">System.String.Format()</a>.")
      html.AddRemark("You can use the Reflect() functions to gain information regarding classes and methods. For example, if you wish to get more information about the data that is available through the input parameter 'x', write:" &
                     " <BR> Reflect(x) " &
                     "<BR><BR> A string with type method information will be written to the 'out' parameter. Overloaded methods will appear only once in this list. " &
                     "<BR><BR> If you want additional information about a specific method, then use:" &
                     " <BR> Reflect(x, ""MethodName"") <BR><BR> Which does provide information for all overloads.")
      html.AddRemark("Inside your code you can use the 'app' field which references the currently active MRhinoApp instance.")
      html.AddRemark("Inside your code you can use the 'doc' field which references the currently active MRhinoDoc instance.")
      html.AddRemark("Since your custom code ends up inside a method of a class definition, you cannot define additional custom classes or methods. If you want more information about how the compiled source code looks, you can export the code via the component menu.")
      html.AddRemark("All VB.NET user code is placed inside a dynamically generated class template which is then compiled into an assembly using the <a href=""http://en.wikipedia.org/wiki/Common_Language_Runtime"" target=""_blank"">CLR</a> compiler that ships with the DotNET framework. This assembly exists purely in the memory of the computer and will not be unloaded until Rhino exits.")

      Return html.HtmlFormat()
    End Function
#End Region

#Region "Dialog Box Providers"
    Protected Overrides ReadOnly Property SourceCodeDialogTitle() As String
      Get
        Return "VB Source code output"
      End Get
    End Property
    ''' <summary>
    ''' Uses the "description|pattern" format expected by Windows Forms file dialogs.
    ''' </summary>
    Protected Overrides ReadOnly Property SourceCodeFileFilter() As String
      Get
        Return "Visual Basic code (*.vb)|*.vb"
      End Get
    End Property
    Protected Overrides ReadOnly Property SourceCodeProductName() As String
      Get
        Return "Visual Basic"
      End Get
    End Property
    ''' <summary>
    ''' Selects VB syntax handling in the script editor.
    ''' </summary>
    Protected Overrides ReadOnly Property EditorLexer() As ScriptEditor.ScriptLanguage
      Get
        Return ScriptEditor.ScriptLanguage.VB
      End Get
    End Property
#End Region

  End Class

  ''' <summary>
  ''' Legacy component that keeps the old layout (a Code string input followed by the out and err
  ''' outputs plus user arguments) but never compiles or runs any code; it is hidden from the
  ''' toolbar and only warns when solved.
  ''' </summary>
  Public Class Component_VBNET_Script_OBSOLETE
    Inherits GH_Component

    Protected m_prevcode As String = Nothing
    Protected m_prevobj As IGH_ScriptInstance = Nothing
    Protected m_prevtype As Type = Nothing

    Public Sub New()
      MyBase.New("VB.NET Script [OBSOLETE]", "VB", "A VB.NET scriptable component", "Logic", "Script")
    End Sub

#Region "Component"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
#End Region

#Region "Parameters"
    ''' <summary>
    ''' Input 0 is the code string; CreateArgumentParams then appends x and y after it, leaving
    ''' outputs alone because the output list passed is Nothing.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)

      pManager.Register_StringParam("Code", "C", "VB.NET script code", False)

      'Add additional parameters
      Dim in_args As New List(Of String) : in_args.Add("x") : in_args.Add("y")
      CreateArgumentParams(in_args, Nothing)

    End Sub
    ''' <summary>
    ''' The two fixed string outputs occupy indices 0 and 1; user outputs such as A are appended
    ''' after them, and inputs are left alone because the input list passed is Nothing.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

      pManager.Register_StringParam("Output", "out", "Print() function output")
      pManager.Register_StringParam("Errors", "err", "Compiler and runtime errors")

      'Add additional parameters
      Dim out_args As New List(Of String) : out_args.Add("A")
      CreateArgumentParams(Nothing, out_args)

    End Sub
#End Region

#Region "All Solutions"

    ''' <summary>
    ''' Only posts two warnings; nothing is read from iData and no output is set.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal iData As IGH_DataAccess)
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "This is an obsolete version of the VB component.")
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Please move the code into a new VB component.")
    End Sub

#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Removes every argument parameter while keeping the fixed ones by repeatedly removing the
    ''' first argument index, since each removal shifts the rest down; inputs Code, x, y loop twice,
    ''' removing x and then y. The loop bound is fixed before the first removal.
    ''' </summary>
    Protected Function DestroyArgumentParams(ByVal destroy_input As Boolean, ByVal destroy_output As Boolean) As Boolean

      If destroy_input Then
        If Params.Input.Count > 1 Then 'Never delete the code parameter
          For i As Integer = 1 To Params.Input.Count - 1
            DestroyInputArgument(1)
          Next
        End If
      End If

      If destroy_output Then
        If Params.Output.Count > 2 Then 'Never delete the first two result parameters
          For i As Integer = 2 To Params.Output.Count - 1
            DestroyOutputArgument(2)
          Next
        End If
      End If

      Params.OnParametersChanged()
      Return True
    End Function
    ''' <summary>
    ''' A non-null list replaces that side entirely, while Nothing leaves that side untouched;
    ''' Integer.MaxValue is clamped to the current count, so names are appended in list order.
    ''' </summary>
    Protected Function CreateArgumentParams(ByVal [in] As List(Of String), ByVal [out] As List(Of String)) As Boolean

      DestroyArgumentParams((Not [in] Is Nothing), (Not [out] Is Nothing))

      If Not [in] Is Nothing Then
        For Each n As String In [in]
          CreateInputArgument(Integer.MaxValue, n)
        Next
      End If

      If Not [out] Is Nothing Then
        For Each n As String In [out]
          CreateOutputArgument(Integer.MaxValue, n)
        Next
      End If

      Params.OnParametersChanged()
      Return True
    End Function

    ''' <summary>
    ''' The handler is detached before removal so the removed parameter no longer calls back into
    ''' this component, and connections are severed so no wire keeps pointing at it.
    ''' </summary>
    Protected Function DestroyInputArgument(ByVal index As Integer) As Boolean

      If index <= 0 Then
        ASSERT(New Guid("{CCC3C846-18B6-4bd3-9A84-E956F7D28A3B}"), "Parameter index too low.")
      End If

      If index >= Params.Input.Count Then
        ASSERT(New Guid("{2CA544C3-732D-43ef-A1F0-0C4D3A01F7AA}"), "Parameter index too high.")
      End If

      RemoveHandler Params.Input(index).ParamEvent, AddressOf OnParamEvent
      Params.Input(index).SeverAllConnections()
      Params.Input.RemoveAt(index)
      Params.OnParametersChanged()

      Return True
    End Function
    ''' <summary>
    ''' New script inputs are optional single items with hints shown and none preset; index 0 is
    ''' reserved for the Code input, hence the low-index check.
    ''' </summary>
    Protected Function CreateInputArgument(ByVal index As Integer, ByVal name As String) As Boolean

      If index <= 0 Then
        ASSERT(New Guid("{8BC2B0C1-0CC8-44cb-918F-317201E1A032}"), "Parameter index too low.")
      End If
      index = Math.Min(index, Params.Input.Count) 'Cannot insert at end of array. This situation is OK.

      Dim expr_in As New Param_ScriptVariable
      With expr_in
        .Name = "Variable " & name
        .NickName = name
        .Optional = True
        .Access = GH_ParamAccess.item
        .ShowHints = True
        .Hints = Nothing

        ' Linked attributes tie the parameter's display to this component's attributes.
        .Attributes = New Attributes.GH_LinkedParamAttributes(expr_in, Attributes)

      End With
      ' Paired with the RemoveHandler in DestroyInputArgument.
      AddHandler expr_in.ParamEvent, AddressOf OnParamEvent
      Params.Input.Insert(index, expr_in)
      Params.OnParametersChanged()

      Return True
    End Function

    Protected Function DestroyOutputArgument(ByVal index As Integer) As Boolean

      If index <= 0 Then
        ASSERT(New Guid("{408942A5-1B9C-4003-B7E7-0530EFD7E155}"), "Parameter index too low.")
      End If

      If index >= Params.Output.Count Then
        ASSERT(New Guid("{CC1B3B64-30AC-4ea1-A7FD-F514A27AF876}"), "Parameter index too high.")
      End If

      Params.Output(index).SeverAllConnections()
      Params.Output.RemoveAt(index)
      Params.OnParametersChanged()

      Return True
    End Function
    Protected Function CreateOutputArgument(ByVal index As Integer, ByVal name As String) As Boolean

      ' Indices 0 and 1 hold out and err, so the lowest valid insertion point is 2.
      If index <= 1 Then
        ASSERT(New Guid("{0AB01C5C-8777-4852-AA37-11E117BD4013}"), "Parameter index too low.")
      End If
      index = Math.Min(index, Params.Output.Count) 'Cannot insert at end of array. This situation is OK.

      ' Outputs are generic item-access objects with no event handler attached, which is why
      ' DestroyOutputArgument has no RemoveHandler.
      Dim expr_out As New Param_GenericObject
      With expr_out
        .Name = "Result " & name
        .NickName = name
        .Access = GH_ParamAccess.item
        .Attributes = New Attributes.GH_LinkedParamAttributes(expr_out, Attributes)

      End With
      Params.Output.Insert(index, expr_out)
      Params.OnParametersChanged()

      Return True
    End Function

    ''' <summary>
    ''' Empty target for the AddHandler and RemoveHandler calls on script inputs.
    ''' </summary>
    Protected Sub OnParamEvent(ByVal sender As IGH_Param, ByVal e As GH_ParamEventArgs)
    End Sub

#End Region

#Region "Obsolete Code"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{BB546C3A-71CA-41c7-A122-07EF017C0BDE}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_VBNET_Script
      End Get
    End Property

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      'Do not allow to execute
    End Sub

    Protected Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter()

      html.Title = "VB.NET Scripting"
      html.Description = "This component is obsolete and has been replaced with a newer version."
      html.ContactURI = "support@plugin-vendor.example"

      Return html.HtmlFormat()
    End Function
    ''' <summary>
    ''' Adds a warning and an info message to the writer, then defers to the base writer for the
    ''' component data.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.AddMessage("This VB Component has been marked as OBSOLETE and will not be serialized.", GH_IO.Serialization.GH_Message_Type.warning)
      writer.AddMessage("You should replace all old VB components with new ones.", GH_IO.Serialization.GH_Message_Type.info)
      Return MyBase.Write(writer)
    End Function
#End Region

  End Class

End Namespace
