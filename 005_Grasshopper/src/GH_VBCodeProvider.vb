Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports Microsoft.CodeAnalysis.Emit

Namespace Grasshopper
  Friend Class GH_VBCodeProvider
    Inherits Microsoft.VisualBasic.VBCodeProvider

    ''' <summary>
    ''' Compiles VB sources with Roslyn and returns CodeDom results. On failure CompiledAssembly
    ''' stays Nothing and only Errors is filled.
    ''' </summary>
    Public Overrides Function CompileAssemblyFromSource(options As CodeDom.Compiler.CompilerParameters, ParamArray sources() As String) As CodeDom.Compiler.CompilerResults

      ' Get all of the sources (VB code).
      Dim trees As List(Of SyntaxTree) = New List(Of SyntaxTree)()

      For Each source As String In sources
        Dim tree As SyntaxTree = Microsoft.CodeAnalysis.VisualBasic.VisualBasicSyntaxTree.ParseText(source)
        trees.Add(tree)
      Next

      ' Gather all of the references.
      Dim references As List(Of MetadataReference) = New List(Of MetadataReference)()

      Dim mscorlibFound As Boolean = False

      For Each reference As String In options.ReferencedAssemblies
        ' Detects a caller-supplied mscorlib so it is not injected a second time below.
        If String.Equals(System.IO.Path.GetFileNameWithoutExtension(reference), "mscorlib", StringComparison.InvariantCultureIgnoreCase) Then
          mscorlibFound = True
        End If

        references.Add(Microsoft.CodeAnalysis.MetadataReference.CreateFromFile(reference))
      Next

      ' Ensure mscorlib gets "injected" into the expected references. This assumes we are not later extended to "compile" for other platforms
      If String.IsNullOrEmpty(options.CoreAssemblyFileName) AndAlso Not mscorlibFound Then

        ' Some hosts do not always have mscorlib loaded in the current AppDomain.
        Dim assem As System.Reflection.Assembly = Rhino.Runtime.HostUtils.LoadAssemblyFromName(New System.Reflection.AssemblyName("mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"))
        If (assem IsNot Nothing) Then
          references.Add(Microsoft.CodeAnalysis.MetadataReference.CreateFromFile(assem.Location))
        End If
        references.Add(Microsoft.CodeAnalysis.MetadataReference.CreateFromFile(GetType(Object).Assembly.Location))
      End If

      ' Raising warnings to errors makes Emit fail on any warning.
      Dim warnings As ReportDiagnostic = If(options.TreatWarningsAsErrors, ReportDiagnostic.Error, ReportDiagnostic.Default)

      Dim compilationOptions As VisualBasicCompilationOptions = New Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilationOptions(Microsoft.CodeAnalysis.OutputKind.DynamicallyLinkedLibrary, scriptClassName:="Script", embedVbCoreRuntime:=True, generalDiagnosticOption:=warnings)

      ' The assembly name is the output file name without its extension, e.g. "C:\t\abc.dll" gives
      ' "abc".
      Dim compilation = Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilation.Create(System.IO.Path.GetFileNameWithoutExtension(options.OutputAssembly), trees, references, compilationOptions)

      Dim results As CodeDom.Compiler.CompilerResults = New CodeDom.Compiler.CompilerResults(options.TempFiles)

      Dim emitResult As EmitResult

      If options.GenerateInMemory Then

        Using ms As System.IO.MemoryStream = New System.IO.MemoryStream()
          ' Emit leaves the stream position at its end, so it must be rewound before loading.
          emitResult = compilation.Emit(ms)

          If emitResult.Success Then
            ' Load the compiled assembly into the current AppDomain.
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            results.CompiledAssembly = Rhino.Runtime.HostUtils.LoadAssemblyFromStream(ms)
          End If
        End Using

      Else
        emitResult = compilation.Emit(options.OutputAssembly)

        If emitResult.Success Then
          ' Load the compiled assembly into the current AppDomain.
          results.CompiledAssembly = Rhino.Runtime.HostUtils.LoadAssemblyFrom(options.OutputAssembly)
        End If
      End If


      ' Add the warnings/errors that may exist.
      For Each e As Diagnostic In emitResult.Diagnostics
        ' Errors (warning level 0) are always kept. A warning is kept only when its level is at
        ' most options.WarningLevel.
        If e.WarningLevel <= 0 OrElse e.WarningLevel <= options.WarningLevel Then
          Dim lineSpan = e.Location.GetLineSpan()

          ' Roslyn positions are zero-based and passed through unchanged, so the first line
          ' reports 0.
          Dim line As Integer = lineSpan.StartLinePosition.Line
          Dim [column] As Integer = lineSpan.StartLinePosition.Character
          Dim sourceTree As SyntaxTree = e.Location.SourceTree
          ' Diagnostics with no syntax tree, such as those from references, are reported with no
          ' file.
          Dim file As String = Nothing
          If sourceTree IsNot Nothing Then
            file = sourceTree.FilePath
          End If
          Dim ce As CodeDom.Compiler.CompilerError = New CodeDom.Compiler.CompilerError(file, line, [column], e.Id, e.GetMessage())
          ' With TreatWarningsAsErrors set, every entry is flagged as an error.
          ce.IsWarning = (e.WarningLevel > 0) AndAlso Not (options.TreatWarningsAsErrors)
          results.Errors.Add(ce)
        End If
      Next

      Return results
    End Function
  End Class
End Namespace
