/*
 * Source code services for a language: editor libraries, diagnostics, formatting, hover,
 * completion, signature help and completion trigger characters. The request methods take a
 * SupportRequest, the Code and a matching options object, and hover and both completion methods
 * also take an integer position in that code. BeginSupport and EndSupport take the code being
 * served.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Editing;

namespace Rhino.Runtime.Code.Languages;

public interface ISupport
{
    SupportCapabilities Capabilities { get; }

    LanguageSyntax Syntax { get; }

    EditorLibrary GetLibrary();

    EditorLibrary GetLibrary(string module);

    IEnumerable<Diagnostic> Diagnose(SupportRequest request, Code code, DiagnoseOptions options);

    string Format(SupportRequest request, Code code, FormatOptions options);

    IEnumerable<HoverInfo> Hover(SupportRequest request, Code code, int position, HoverOptions options);

    IEnumerable<CompletionInfo> Complete(SupportRequest request, Code code, int position, CompleteOptions options);

    IEnumerable<SignatureInfo> CompleteSignature(SupportRequest request, Code code, int position, CompleteSignatureOptions options);

    IEnumerable<char> GetCompletionTriggers();

    void BeginSupport(Code code);

    void EndSupport(Code code);
}
