using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Editing
{
    /// <summary>
    /// Contract an editor control must meet to be plugged in; the control type is covariant, so a
    /// context can be used as one for a base control type.
    /// </summary>
    public interface ICodeEditContext<out TControl> : IEditContext<TControl>, IDisposable
    {
        /// <summary>
        /// Gets the code.
        /// </summary>
        Code Code { get; }

        /// <summary>
        /// Gets or sets the editor options.
        /// </summary>
        EditorOptions Options { get; set; }

        /// <summary>
        /// Triggers when the editor view should display its context menu.
        /// </summary>
        event EditContextHandler<EditorContextMenuEventArgs> ContextMenu;

        /// <summary>
        /// Triggers when the editor view should open code.
        /// </summary>
        event EditContextHandler<EditorContextOpenCodeArgs> OpenCode;

        /// <summary>
        /// Triggers when the expanded error has been interacted with.
        /// </summary>
        event EditContextHandler<EditorContextErrorExpandedArgs> ErrorExpanded;

        void SetText(string text);

        void Goto(Text.TextPosition position);

        Text.TextPosition GetPosition();

        string GetSelected();

        void TransformSelectedToCase(TextCasing casing);

        void SetReadOnly(bool readOnly);

        void Find(Text.TextSearchCriteria criteria);

        void GotoFind(Text.TextPosition position);

        void ClearFind();

        void SetDiagnostics(IEnumerable<Diagnostics.Diagnostic> diagnostics);

        void SetBreakpoints(IEnumerable<Execution.Debugging.DebugBreakpoint> breakpoints);

        /// <summary>
        /// Marks the given line as the current debug stop.
        /// </summary>
        void Break(int lineNumber);

        void BreakWithException(int lineNumber, string message, string description);

        /// <summary>
        /// Removes the break mark from the given line only; the overload without a line clears
        /// every break mark.
        /// </summary>
        void ClearBreak(int lineNumber);

        void ClearBreak();

        void FoldAll();

        void UnfoldAll();

        /// <summary>
        /// Folds the blocks at the given nesting level; UnfoldLevel reverses it for the same level.
        /// </summary>
        void FoldLevel(int level);

        void UnfoldLevel(int level);

        void FoldRegions();

        void UnfoldRegions();

        Task<IEnumerable<Diagnostics.Diagnostic>> DiagnoseAsync();

        /// <summary>
        /// The overload without options diagnoses with the editor's own settings.
        /// </summary>
        Task<IEnumerable<Diagnostics.Diagnostic>> DiagnoseAsync(Languages.DiagnoseOptions options);

        Task<string> FormatAsync();

        /// <summary>
        /// Returns the formatted text as a string.
        /// </summary>
        Task<string> FormatAsync(Languages.FormatOptions options);
    }
}
