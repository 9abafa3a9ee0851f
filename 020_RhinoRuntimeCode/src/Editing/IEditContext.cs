using System;

namespace Rhino.Runtime.Code.Editing
{
    /// <summary>
    /// Common base for code and template editors: an identity, a presenting control and a theme
    /// that can be swapped at runtime.
    /// </summary>
    public interface IEditContext<out TControl> : IDisposable
    {
        /// <summary>
        /// Gets the identity of the editor.
        /// </summary>
        EditorIdentity Id { get; }

        /// <summary>
        /// Gets the control used to present the edit view.
        /// </summary>
        TControl Control { get; }

        /// <summary>
        /// Gets the theme applied to the Editor.
        /// </summary>
        EditorTheme Theme { get; set; }
    }
}
