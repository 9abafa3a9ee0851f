' Turns a user's C# script into a complete source file and compiles it in memory for a scriptable
' component. CreateSource fills placeholder tokens in the CS_Script_Template resource with
' generated blocks: using lines for referenced assemblies, the parameter list, the user code,
' input assignments, output declarations, an argument list and output assignments. Every block is
' derived from the current Params collections, so the source has to be regenerated whenever a
' parameter is added, removed, renamed or re-hinted. CompileSource then hands the text to
' CSharpCodeProvider with the settings from CompilerParams(). Output parameter 0 is skipped by
' every output block; only outputs from index 1 upward become script variables.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

Imports System
Imports System.Text
Imports System.IO
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Linq.Enumerable
Imports ScriptEditor
Imports Grasshopper.Kernel.Parameters

Namespace ScriptComponents
  Public Class Component_CSNET_Script
    Inherits Component_DotNET_GenericScript

#Region "Constructor"
    Public Sub New()
      MyBase.New("DotNET C# Script", "C#", "A C#.NET scriptable component")
    End Sub

#End Region

    ''' <summary>
    ''' Builds a new list on every read, in this fixed order, with GH_HintSeparator entries dividing
    ''' it into groups: plain values, then points, vectors, planes, intervals and transforms, then
    ''' geometry types.
    ''' </summary>
    Protected Overrides ReadOnly Property AvailableTypeHints() As List(Of IGH_TypeHint)
      Get
        Dim lConst As New List(Of IGH_TypeHint)
        lConst.Add(New Parameters.Hints.GH_DefaultHint)
        lConst.Add(New Parameters.Hints.GH_HintSeparator)
        lConst.Add(New Parameters.Hints.GH_BooleanHint_CS)
        lConst.Add(New Parameters.Hints.GH_IntegerHint_CS)
        lConst.Add(New Parameters.Hints.GH_DoubleHint_CS)
        lConst.Add(New Parameters.Hints.GH_StringHint_CS)
        lConst.Add(New Parameters.Hints.GH_DateTimeHint)
        lConst.Add(New Parameters.Hints.GH_ColorHint)
        lConst.Add(New Parameters.Hints.GH_HintSeparator)
        lConst.Add(New Parameters.Hints.GH_On3dPointHint)
        lConst.Add(New Parameters.Hints.GH_On3dVectorHint)
        lConst.Add(New Parameters.Hints.GH_OnPlaneHint)
        lConst.Add(New Parameters.Hints.GH_OnIntervalHint)
        lConst.Add(New Parameters.Hints.GH_OnXFormHint)
        lConst.Add(New Parameters.Hints.GH_HintSeparator)
        lConst.Add(New Parameters.Hints.GH_OnLineHint)
        lConst.Add(New Parameters.Hints.GH_OnCircleHint)
        lConst.Add(New Parameters.Hints.GH_OnArcHint)
        lConst.Add(New Parameters.Hints.GH_OnCurveHint)
        lConst.Add(New Parameters.Hints.GH_OnSurfaceHint)
        lConst.Add(New Parameters.Hints.GH_OnBrepHint)
        lConst.Add(New Parameters.Hints.GH_OnMeshHint)
        lConst.Add(New Parameters.Hints.GH_OnGeometryHint)

        Return lConst
      End Get
    End Property

    ''' <summary>
    ''' Compiles the generated text in memory using the options from CompilerParams(); compile
    ''' errors in user code do not throw here but come back inside the returned CompilerResults,
    ''' which the caller has to inspect.
    ''' </summary>
    Protected Overrides Function CompileSource(ByVal source As String) As System.CodeDom.Compiler.CompilerResults
      Dim oCodeProvider As New Microsoft.CSharp.CSharpCodeProvider
      Return oCodeProvider.CompileAssemblyFromSource(CompilerParams(), source)
    End Function

#Region "Source code generation"
    ''' <summary>
    ''' Each Replace swaps one template token for generated text. The year comes from the current
    ''' clock, and the user's main and additional source are inserted unchanged. A null script is
    ''' rejected before any work is done.
    ''' </summary>
    Protected Overrides Function CreateSource(ByVal script As Script_UserData) As String
      If script Is Nothing Then Throw New ArgumentNullException("script")
      Dim source As String = My.Resources.CS_Script_Template
      source = source.Replace("{F1E9C364-7C5C}", CodeBlock_Imports(script))
      source = source.Replace("{D02A6304-4F0B}", DateTime.Now.Year.ToString())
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
    ''' Produces one using line for each namespace found in each referenced assembly path.
    ''' Assemblies are loaded reflection-only, so none of their code runs while they are scanned. A
    ''' missing file, an assembly without namespaces or any load exception becomes a // comment line
    ''' instead, so a bad reference is visible in exported source rather than stopping generation. A
    ''' null or empty reference list gives an empty string.
    ''' </summary>
    Private Function CodeBlock_Imports(ByVal script As Script_UserData) As String
      If script Is Nothing Then Throw New ArgumentNullException("script")
      If script.m_ref_assemblies Is Nothing Then Return String.Empty
      If script.m_ref_assemblies.Count = 0 Then Return String.Empty

      Dim rc As New Text.StringBuilder
      For Each assembly_path As String In script.m_ref_assemblies
        If File.Exists(assembly_path) Then
          Try
            Dim ass As Assembly = Assembly.ReflectionOnlyLoadFrom(assembly_path)
            Dim names As List(Of String) = GH_ScriptComponentUtilities.FindAllNameSpaces(ass)
            If names Is Nothing OrElse names.Count = 0 Then
              rc.AppendLine(String.Format("//No namespaces could be found for '{0}'", assembly_path))
              Continue For
            End If
            For Each name As String In names
              rc.AppendLine(String.Format("using {0};", name))
            Next
          Catch ex As Exception
            rc.AppendLine(String.Format("//Import failed for '{0}': {1}", assembly_path, ex.Message))
          End Try
        Else
          rc.AppendLine(String.Format("//Import failed for '{0}'. File not found.", assembly_path))
        End If
      Next
      Return rc.ToString
    End Function
    ''' <summary>
    ''' Puts a comma between the two halves only when both are non-empty, so a script without extra
    ''' outputs gets no stray separator. Example: inputs 'double x, List&lt;object&gt; y' and
    ''' outputs 'ref object A' join to 'double x, List&lt;object&gt; y, ref object A'.
    ''' </summary>
    Private Function CodeBlock_Parameters() As String
      Dim IN_PARAMS As String = CodeBlock_InputParameters()
      Dim OUT_PARAMS As String = CodeBlock_OutputParameters()

      If String.IsNullOrEmpty(IN_PARAMS) AndAlso String.IsNullOrEmpty(OUT_PARAMS) Then Return String.Empty
      If String.IsNullOrEmpty(IN_PARAMS) Then Return OUT_PARAMS
      If String.IsNullOrEmpty(OUT_PARAMS) Then Return IN_PARAMS
      Return IN_PARAMS & ", " & OUT_PARAMS
    End Function
    ''' <summary>
    ''' Declares each input with its hint's TypeName, falling back to object when there is no hint
    ''' or the name is empty; list access wraps the type in List&lt;&gt;. An item input x hinted
    ''' with TypeName double and an unhinted list input y give 'double x, List&lt;object&gt; y'. The
    ''' cast assumes every input is a Param_ScriptVariable.
    ''' </summary>
    Private Function CodeBlock_InputParameters() As String
      Dim lParameterSignatures As New List(Of String)
      Dim lParameterSignature As String
      Dim tParameterType As String
      Dim p As Parameters.Param_ScriptVariable

      Dim rc As String = String.Empty
      If Params.Input.Count = 0 Then Return rc
      For i As Integer = 0 To Params.Input.Count - 1
        p = CType(Params.Input(i), Parameters.Param_ScriptVariable)
        tParameterType = "object"
        If p.TypeHint IsNot Nothing Then tParameterType = p.TypeHint.TypeName
        If String.IsNullOrEmpty(tParameterType) Then tParameterType = "object"

        If p.Access = GH_ParamAccess.list Then
          lParameterSignature = String.Format("List<{1}> {0}", p.NickName, tParameterType)
        Else
          lParameterSignature = String.Format("{1} {0}", p.NickName, tParameterType)
        End If
        lParameterSignatures.Add(lParameterSignature)
      Next
      If lParameterSignatures.Count = 0 Then
        rc = lParameterSignatures(0)
      Else
        rc = String.Join(", ", lParameterSignatures.ToArray)
      End If
      Return rc
    End Function
    ''' <summary>
    ''' Declares outputs from index 1 onward as 'ref object' so the script can assign them; when
    ''' there is exactly one output the result is empty.
    ''' </summary>
    Private Function CodeBlock_OutputParameters() As String
      Dim lParameterSignatures As New List(Of String)
      Dim rc As String = String.Empty
      If Params.Output.Count = 1 Then
        Return rc
      End If

      For i As Integer = 1 To Params.Output.Count - 1
        Dim p As IGH_Param = Params.Output(i)
        lParameterSignatures.Add(String.Format("ref object {0}", p.NickName))
      Next
      If lParameterSignatures.Count = 0 Then
        rc = lParameterSignatures(0)
      Else
        rc = String.Join(", ", lParameterSignatures.ToArray)
      End If
      Return rc
    End Function
    ''' <summary>
    ''' Emits one line per input from the list or item template, filling in the nickname, the type
    ''' name and the input's index. Any other access, such as tree, triggers ASSERT_Util and
    ''' discards the whole block rather than just that input's line.
    ''' </summary>
    Private Function CodeBlock_InputParameterAssignment() As String
      Dim tParamName As String
      Dim tParamType As String
      Dim intParamIndex As Integer
      Dim iHint As IGH_TypeHint
      Dim strLine As String
      Dim sb As New Text.StringBuilder

      For i As Integer = 0 To Params.Input.Count - 1
        tParamName = Params.Input(i).NickName
        iHint = CType(Params.Input(i), Parameters.Param_ScriptVariable).TypeHint
        tParamType = "object"
        If (iHint IsNot Nothing) Then tParamType = iHint.TypeName

        strLine = String.Empty
        If Params.Input(i).Access = GH_ParamAccess.list Then
          strLine = My.Resources.CS_InputParamList_Template
        ElseIf Params.Input(i).Access = GH_ParamAccess.item Then
          strLine = My.Resources.CS_InputParam_Template
        Else
          ASSERT_Util.ASSERT(New Guid("{A19D1222-F009-46c6-8DB4-70390DF4D1C4}"), "Invalid Parameter Access flag. Source code generation failed.")
          Return String.Empty
        End If

        intParamIndex = i
        strLine = strLine.Replace("{7F0A2DDA-D43D}", tParamName)
        strLine = strLine.Replace("{C62D29C7-F213}", tParamType)
        strLine = strLine.Replace("{C9474A41-931A}", intParamIndex.ToString())
        sb.Append(strLine & ASSERT_Util.lf)
      Next
      Return sb.ToString()
    End Function
    ''' <summary>
    ''' Each extra output gets a local object set to null, so a script that never assigns it still
    ''' passes a definitely assigned variable by ref, as C# requires.
    ''' </summary>
    Private Function CodeBlock_OutputParameterDeclarations() As String
      Dim sb As New Text.StringBuilder
      For i As Integer = 1 To Params.Output.Count - 1
        sb.AppendLine(String.Format("  object {0} = null;", Params.Output(i).NickName))
      Next
      Return sb.ToString()
    End Function
    ''' <summary>
    ''' Builds a comma-separated argument list: input nicknames in order, then 'ref' plus each
    ''' output nickname from index 1. Its order must match CodeBlock_InputParameters and
    ''' CodeBlock_OutputParameters, because the declarations and this list are generated separately.
    ''' Example: inputs x, y and outputs out, A give 'x, y, ref A'.
    ''' </summary>
    Private Function CodeBlock_ParameterSignature() As String
      Dim intInP As Integer = Params.Input.Count - 1
      Dim lParams As New List(Of String)
      For i As Integer = 0 To intInP
        lParams.Add(Params.Input(i).NickName)
      Next

      For i As Integer = 1 To Params.Output.Count - 1
        lParams.Add("ref " & Params.Output(i).NickName)
      Next
      Return String.Join(", ", lParams.ToArray())
    End Function
    ''' <summary>
    ''' Fills the output template once for each output from index 1 with its nickname and index. No
    ''' separator is added between entries, so any line break has to come from the template resource
    ''' itself.
    ''' </summary>
    Private Function CodeBlock_ParameterAssignment() As String
      Dim sb As New Text.StringBuilder
      Dim pNick As String
      Dim strLine As String
      Dim intParamIndex As Integer
      For i As Integer = 1 To Params.Output.Count - 1
        pNick = Params.Output(i).NickName
        strLine = My.Resources.CS_OutputParam_Template
        intParamIndex = i
        strLine = strLine.Replace("{7F0A2DDA-D43D}", pNick)
        strLine = strLine.Replace("{C9474A41-931A}", intParamIndex.ToString())
        sb.Append(strLine)
      Next

      Return sb.ToString
    End Function
    Protected Overrides ReadOnly Property DefaultCode() As String
      Get
        Return "    //your code here…"
      End Get
    End Property

#End Region

#Region "IO and Menu"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{88C3F2B5-27F7-48a2-9528-1397FAD62B93}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_CSNET_Script
      End Get
    End Property

#End Region

#Region "Help"
    Protected Overrides Function HtmlHelp_Source() As String
      Dim h As New GUI.HTML.GH_HtmlFormatter
      h.Title = "C# Scripting"
      h.Description = "This component attempts to compile and run user specified C# code. By default, the component contains no code. You can supply code by double-clicking the component or by picking the ""Edit…"" menu item. <BR><BR>Any errors that occur during compilation are sent to the 'out' output parameter and the component menu. <BR><BR> By default, there are two input parameters {x,y} and one output parameter {A}, all of which are of type <a href=""http://msdn.microsoft.com/en-us/library/system.object.aspx"" target=""_blank"">System.Object</a>. Input and output parameters can be added, deleted and renamed through the component menu."
      h.ContactURI = "help@support.example"

      h.AddRemark("If you are certain that a specific input parameter always provides data of the same type (say, int or OnCircle), then you can specify a type-hint for that parameter. Type-hints improve type-fidelity and runtime performance by removing some late-binding issues. C# is fairly picky about type safety, so chances are you'll have to supply type-hints in order for your script to compile. <BR> Output parameters do not support type-hints at this point in spacetime.")
      h.AddRemark("You can use the Print() functions to echo strings to the 'out' parameter. Print works similar to <a href=""http://msdn.microsoft.com/en-us/library/system.string.format.aspx"" target=""_blank"">System.String.Format()</a>.")
      h.AddRemark("You can use the Reflect() functions to gain information regarding classes and methods. For example, if you wish to get more information about the data that is available through the input parameter 'x', write: <BR><BR> Reflect(x); <BR><BR> A string with type method information will be written to the 'out' parameter. Overloaded methods will appear only once in this list. <BR><BR> If you want additional information about a specific method, then use: <BR><BR> Reflect(x, ""MethodName""); <BR><BR> Which does provide information for all overloads.")
      h.AddRemark("Inside your code you can use the 'app' field which references the currently active MRhinoApp instance.")
      h.AddRemark("Inside your code you can use the 'doc' field which references the currently active MRhinoDoc instance.")
      h.AddRemark("Since your custom code ends up inside a method of a class definition, you cannot define additional custom classes or methods. If you want more information about how the compiled source code looks, you can export the code via the component menu.")
      h.AddRemark("All C# user code is placed inside a dynamically generated class template which is then compiled into an assembly using the <a href=""http://en.wikipedia.org/wiki/Common_Language_Runtime"" target=""_blank"">CLR</a> compiler that ships with the DotNET framework. This assembly exists purely in the memory of the computer and will not be unloaded until Rhino exits.")
      Return h.HtmlFormat()
    End Function
#End Region

    ''' <summary>
    ''' These four properties only supply language-specific values for the editor's highlighting and
    ''' for the source export dialog.
    ''' </summary>
    Protected Overrides ReadOnly Property EditorLexer() As ScriptEditor.ScriptLanguage
      Get
        Return ScriptEditor.ScriptLanguage.CS
      End Get
    End Property
    Protected Overrides ReadOnly Property SourceCodeDialogTitle() As String
      Get
        Return "C# Source code output"
      End Get
    End Property
    Protected Overrides ReadOnly Property SourceCodeFileFilter() As String
      Get
        Return "C# code (*.cs)|*.cs"
      End Get
    End Property
    Protected Overrides ReadOnly Property SourceCodeProductName() As String
      Get
        Return "C#"
      End Get
    End Property
  End Class
End Namespace
