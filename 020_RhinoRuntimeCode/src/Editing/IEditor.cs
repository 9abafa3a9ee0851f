/*
 * Contracts linking an editor to the language services behind it. An editor reports the control
 * types it can host and creates an edit context of a chosen control type for a code, given a
 * support provider, options and a theme. The support provider advertises its capabilities and
 * offers diagnostics and formatting that can be cancelled, hover and completion text at a
 * character position, and library lookup by module. Initialize and Shutdown are its lifecycle
 * calls, and the generic variants narrow the code parameter to a specific Code subtype.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Rhino.Runtime.Code.Editing
{
	public interface IEditor
	{
		EditorIdentity Id { get; }

		Type[] GetContextTypes();

		IEditContext<TControl> CreateContext<TControl>(Code code, IEditorSupport support, EditContextOptions options, EditorTheme theme);
	}

	public interface IEditor<TCode> : IEditor where TCode : Code
	{
		IEditContext<TControl> CreateContext<TControl>(TCode code, IEditorSupport support, EditContextOptions options, EditorTheme theme);
	}

	public interface IEditorSupport
	{
		EditorSupportCapabilities Capabilities { get; }

		IEnumerable<Diagnostics.Diagnostic> Diagnose(Code code, EditContextDiagnoseOptions options, CancellationToken token);
		string Format(Code code, EditContextFormatOptions options, CancellationToken token);
		IEnumerable<string> Hover(Code code, int position);
		IEnumerable<string> Complete(Code code, int position);
		
		EditorLibrary GetLibrary(string module);

		void Initialize();
		void Shutdown();
	}

	public interface IEditorSupport<TCode> : IEditorSupport where TCode : Code
	{
		IEnumerable<Diagnostics.Diagnostic> Diagnose(TCode code, EditContextDiagnoseOptions options, CancellationToken token);
		string Format(TCode code, EditContextFormatOptions options, CancellationToken token);
		IEnumerable<string> Hover(TCode code, int position);
		IEnumerable<string> Complete(TCode code, int position);
	}
}
