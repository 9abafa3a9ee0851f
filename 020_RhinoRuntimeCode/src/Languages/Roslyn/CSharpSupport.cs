/*
 * Answers editor requests for C# scripts by parsing the whole current text as a script, compiling
 * it against the core framework assemblies plus the platforms' references, and querying the
 * resulting semantic model. Completion picks symbols by where the position falls: after a dot it
 * looks up members of what is on the left, elsewhere it lists every name in scope. Signature help
 * finds the argument list around the position and lists the public overloads of the called method
 * or constructor. The model is rebuilt from scratch on every request.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.CSharp.Syntax;

using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Languages.Roslyn
{
  /// <summary>
  /// Editor support for C# scripts: the members after a "." (or the names in scope elsewhere),
  /// and the signatures of the call the position is in. Both come from a Roslyn model of the
  /// script's text, compiled as a C# script against the framework and the platforms' references.
  /// </summary>
  public sealed class CSharpSupport : LanguageSupport<CSharpScriptCode>
  {
    /// <summary>
    /// These are the same three namespaces CSharpScriptCode writes above every script, so the model
    /// resolves names as a run would.
    /// </summary>
    static readonly string[] s_usings = { "System", "System.Collections.Generic", "System.Linq" };

    public override SupportCapabilities Capabilities { get; } = SupportCapabilities.Completion;

    public override IEnumerable<char> GetCompletionTriggers() => new[] { '.', '(' };

    public override IEnumerable<CompletionInfo> Complete(SupportRequest request, CSharpScriptCode code, int position, CompleteOptions options)
    {
      var model = GetModel(code, out var root);
      // The token before the position is the one just typed, such as the dot in "x."; at position
      // 0 the lookup is clamped to the start of the text.
      var token = root.FindToken(Math.Max(0, position - 1));

      IEnumerable<ISymbol> symbols;
      if (token.Parent is MemberAccessExpressionSyntax access && position >= access.OperatorToken.Span.End)
      {
        var left = access.Expression;
        var at = access.OperatorToken.Span.End;
        var symbol = model.GetSymbolInfo(left).Symbol;
        if (symbol is INamespaceOrTypeSymbol container)
        {
          // A namespace or a type name: its namespaces, types and static members.
          symbols = model.LookupSymbols(at, container).Where(s => s is INamespaceOrTypeSymbol || s.IsStatic);
        }
        else if (model.GetTypeInfo(left).Type is { } type && type.TypeKind != TypeKind.Error)
        {
          // A value: its instance members, and the extension methods that apply to it.
          symbols = model.LookupSymbols(at, type, includeReducedExtensionMethods: true).Where(s => !s.IsStatic || s is IMethodSymbol { MethodKind: MethodKind.ReducedExtension });
        }
        else
          symbols = Enumerable.Empty<ISymbol>();
      }
      else
        symbols = model.LookupSymbols(position);

      // Overloads share one entry: the many overloads of Math.Max give a single "Max", whose kind
      // comes from the first. CanBeReferencedByName drops constructors and operators.
      return symbols
        .Where(s => s.CanBeReferencedByName && !s_exclude.Contains(s.Name) && !s.IsImplicitlyDeclared)
        .GroupBy(s => s.Name)
        .Select(g => new CompletionInfo(g.Key, ToKind(g.First())))
        .ToList();
    }

    public override IEnumerable<SignatureInfo> CompleteSignature(SupportRequest request, CSharpScriptCode code, int position, CompleteSignatureOptions options)
    {
      var model = GetModel(code, out var root);
      var token = root.FindToken(Math.Max(0, position - 1));

      // Takes the innermost argument list holding the position. A missing close paren still
      // counts, so "Foo(a, " typed so far matches.
      var arguments = token.Parent?.AncestorsAndSelf().OfType<ArgumentListSyntax>()
        .FirstOrDefault(a => position > a.OpenParenToken.SpanStart && (a.CloseParenToken.IsMissing || position <= a.CloseParenToken.SpanStart));
      if (arguments is null)
        return Enumerable.Empty<SignatureInfo>();

      IEnumerable<IMethodSymbol> methods;
      // A call lists every overload in its member group, and an object creation lists the created
      // type's instance constructors. Any other owner of an argument list gives nothing.
      switch (arguments.Parent)
      {
        case InvocationExpressionSyntax invocation:
          methods = model.GetMemberGroup(invocation.Expression).OfType<IMethodSymbol>();
          break;
        case ObjectCreationExpressionSyntax creation when model.GetTypeInfo(creation).Type is INamedTypeSymbol type:
          methods = type.InstanceConstructors;
          break;
        default:
          return Enumerable.Empty<SignatureInfo>();
      }

      // The parameter the position is at: the number of commas before it.
      var active = arguments.Arguments.GetSeparators().Count(s => s.SpanStart < position);
      // Only public overloads are listed. In "Foo(1, |", one comma precedes the position, so the
      // active parameter is 1, the second one.
      return methods
        .Where(m => m.DeclaredAccessibility == Accessibility.Public)
        .Select(m => new SignatureInfo(
          m.ToDisplayString(SymbolDisplayFormat.CSharpShortErrorMessageFormat),
          m.ContainingType?.ToDisplayString() ?? string.Empty,
          m.Parameters.Select(p => new SignatureParamInfo($"{p.Type.ToDisplayString(SymbolDisplayFormat.MinimallyQualifiedFormat)} {p.Name}")),
          active))
        .ToList();
    }

    static SemanticModel GetModel(CSharpScriptCode code, out SyntaxNode root)
    {
      var tree = CSharpSyntaxTree.ParseText(code.Text, new CSharpParseOptions(LanguageVersion.Latest, kind: SourceCodeKind.Script));
      root = tree.GetRoot();
      // The script compilation kind accepts top-level statements like a script body. Nothing is
      // emitted, because the model only serves lookups.
      var compilation = CSharpCompilation.CreateScriptCompilation(
        "completion", tree, GetReferences(),
        new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary, usings: s_usings));
      return compilation.GetSemanticModel(tree);
    }

    static IEnumerable<MetadataReference> GetReferences()
    {
      // The set ignores case, so a platform reference repeating a core assembly path is added
      // once.
      var paths = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
      {
        typeof(object).Assembly.Location,
        typeof(Uri).Assembly.Location,
        typeof(Enumerable).Assembly.Location,
      };
      // If the platforms fail to report references, the error is logged and completion still works
      // against the core assemblies.
      try
      {
        foreach (var reference in RhinoCode.Platforms.GetReferences(RhinoCode.GetTargetRuntimeFramework()))
          if (!string.IsNullOrEmpty(reference.Path))
            paths.Add(reference.Path);
      }
      catch (Exception e)
      {
        RhinoCode.Logger.Error($"Error getting platform references for completion | {e.Message}");
      }
      // Paths with no file on disk are dropped, since MetadataReference.CreateFromFile throws for
      // a missing file.
      return paths.Where(File.Exists).Select(p => MetadataReference.CreateFromFile(p));
    }

    static CompletionKind ToKind(ISymbol symbol)
    {
      switch (symbol)
      {
        case INamespaceSymbol: return CompletionKind.Module;
        case IMethodSymbol: return CompletionKind.Method;
        case IPropertySymbol: return CompletionKind.Property;
        // Enum members are tested before other fields because they are also constants and would
        // otherwise come out as Constant.
        case IFieldSymbol { ContainingType.TypeKind: TypeKind.Enum }: return CompletionKind.EnumMember;
        case IFieldSymbol f: return f.IsConst ? CompletionKind.Constant : CompletionKind.Field;
        case IEventSymbol: return CompletionKind.Event;
        case ILocalSymbol:
        case IParameterSymbol: return CompletionKind.Variable;
        // Classes, delegates and any other named type kind fall to Class.
        case INamedTypeSymbol t:
          switch (t.TypeKind)
          {
            case TypeKind.Interface: return CompletionKind.Interface;
            case TypeKind.Struct: return CompletionKind.Struct;
            case TypeKind.Enum: return CompletionKind.Enum;
            default: return CompletionKind.Class;
          }
        // Anything else, such as labels or aliases, is Text.
        default: return CompletionKind.Text;
      }
    }
  }
}
