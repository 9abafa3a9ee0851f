/*
 * Base classes for editor contexts that report caret position and selection asynchronously. The
 * synchronous GetPosition and GetSelected always return fixed values (start of text, empty
 * string), so callers needing real values must await GetPositionAsync and GetSelectedAsync, which
 * subclasses implement. The one-parameter form fixes the code type to Code.
 */
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Editing
{
    public abstract class CodeEditAsyncContext<TControl> : CodeEditAsyncContext<TControl, Code>
    {
        protected CodeEditAsyncContext(EditorIdentity id, Code code, EditorOptions options, EditorTheme theme) 
            : base(id, code, options, theme)
        {
        }
    }

    public abstract class CodeEditAsyncContext<TControl, TCode> : CodeEditContext<TControl>, ICodeEditAsyncContext where TCode : Code
    {
        public abstract Task<Text.TextPosition> GetPositionAsync();

        public CodeEditAsyncContext(EditorIdentity id, TCode code, EditorOptions options, EditorTheme theme)
            : base(id, code, options, theme)
        {
        }

        /// <summary>
        /// Ignores the actual caret and always returns Start, so synchronous callers never see
        /// where the caret is.
        /// </summary>
        public override Text.TextPosition GetPosition()
        {
            return Text.TextPosition.Start;
        }

        public override string GetSelected()
        {
            return string.Empty;
        }

        public abstract Task<string> GetSelectedAsync();
    }
}
