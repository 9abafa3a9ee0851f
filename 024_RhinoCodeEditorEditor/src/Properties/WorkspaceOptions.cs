using System.Linq;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Serialization;
using System;

namespace RhinoCodeEditor.Editor.Properties
{
    /// <summary>
    /// Represents the global model for code editor configuration properties from the configuration file.
    /// </summary>
    class WorkspaceOptions : IEquatable<WorkspaceOptions>, ISerializable
    {
        /// <summary>
        /// Initialises an empty <see cref="WorkspaceOptions"/> instance.
        /// </summary>
        public static WorkspaceOptions Empty { get; } = new WorkspaceOptions();

        /// <summary>
        /// Whether to show the default browser explorer panel.
        /// </summary>
        public bool? ShowBrowser { get; set; } = null;

        /// <summary>
        /// Whether to show the default terminal console panel.
        /// </summary>
        public bool? ShowConsole { get; set; } = null;

        /// <summary>
        /// Regular expression filters to be used when searching for a browser panel path.
        /// </summary>
        public IEnumerable<Regex> BrowserFilters { get; set; } = Enumerable.Empty<Regex>();

        /// <summary>
        /// Any editor options for the underlying code editor.
        /// </summary>
        public EditorOptions EditorOptions { get; set; } = EditorOptions.Empty;

        /// <summary>
        /// Whether this instance has any specified editor options.
        /// </summary>
        public bool HasEditorOptions => EditorOptions != EditorOptions.Empty;

        /// <summary>
        /// Any editor theme for the underlying code editor.
        /// </summary>
        public EditorTheme EditorTheme { get; set; } = EditorTheme.Empty;

        /// <summary>
        /// Whether this instance has any specified editor theme.
        /// </summary>
        public bool HasEditorTheme => EditorTheme != EditorTheme.Empty;

        /// <summary>
        /// Any editor layout for the workspace document and windows.
        /// </summary>
        public LayoutOptions EditorLayout { get; set; } = LayoutOptions.Empty;

        /// <summary>
        /// Whether this instance has any specified editor layout.
        /// </summary>
        public bool HasEditorLayout => EditorLayout != LayoutOptions.Empty;

        /// <summary>
        /// Gets a value indicating whether the specified object is not equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>True if the specified object is a different to the current object; otherwise, false.</returns>
        public static bool operator !=(WorkspaceOptions left, WorkspaceOptions right) => !(left == right);

        /// <summary>
        /// Gets a value indicating whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public static bool operator ==(WorkspaceOptions left, WorkspaceOptions right)
        {
            // Null-tolerant so comparing against Empty or a missing option set does not throw.
            if (left is null)
                return right is null;

            return left.Equals(right);
        }

        /// <summary>
        /// Gets an intersection with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static WorkspaceOptions operator &(WorkspaceOptions left, WorkspaceOptions right)
        {
            // When one side is null the other is returned unchanged, not a copy.
            if (left is null || right is null)
                return left ?? right;

            // Intersection keeps a flag only where both sides agree; a disagreement becomes null,
            // meaning unspecified.
            return new WorkspaceOptions
            {
                ShowBrowser = right.ShowBrowser == left.ShowBrowser ? left.ShowBrowser : default,
                ShowConsole = right.ShowConsole == left.ShowConsole ? left.ShowConsole : default,

                EditorOptions = left.EditorOptions & right.EditorOptions,
                EditorTheme = left.EditorTheme & right.EditorTheme,
                EditorLayout = left.EditorLayout & right.EditorLayout
            };
        }

        /// <summary>
        /// Gets a union with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static WorkspaceOptions operator |(WorkspaceOptions left, WorkspaceOptions right)
        {
            if (left is null || right is null)
                return left ?? right;

            // Union lets the right side win for each flag, falling back to the left when the right
            // is unspecified.
            return new WorkspaceOptions
            {
                ShowBrowser = right.ShowBrowser ?? left.ShowBrowser,
                ShowConsole = right.ShowConsole ?? left.ShowConsole,
                BrowserFilters = left.BrowserFilters.Union(right.BrowserFilters).ToList(),

                EditorOptions = left.EditorOptions | right.EditorOptions,
                EditorTheme = left.EditorTheme | right.EditorTheme,
                EditorLayout = left.EditorLayout | right.EditorLayout
            };
        }

        /// <summary>
        /// Gets an exclusion intersection with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static WorkspaceOptions operator ^(WorkspaceOptions left, WorkspaceOptions right)
        {
            if (left is null || right is null)
                return left ?? right;

            // For the flags this resolves the same as union: the right value if set, else the
            // left.
            return new WorkspaceOptions
            {
                ShowBrowser = right.ShowBrowser ?? right.ShowBrowser ?? left.ShowBrowser,
                ShowConsole = right.ShowConsole ?? right.ShowConsole ?? left.ShowConsole,
                EditorOptions = left.EditorOptions ^ right.EditorOptions,
                EditorTheme = left.EditorTheme ^ right.EditorTheme,
                EditorLayout = left.EditorLayout ^ right.EditorLayout
            };
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="other">
        /// Another object to compare with the current object.
        /// </param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public bool Equals(WorkspaceOptions other)
        {
            // Equality compares each property; BrowserFilters compare by pattern text in order.
            return other is not null
                && ShowBrowser == other.ShowBrowser
                && ShowConsole == other.ShowConsole
                && EditorOptions == other.EditorOptions
                && EditorTheme == other.EditorTheme
                && EditorLayout == other.EditorLayout
                && BrowserFilters.Select(f => f.ToString()).SequenceEqual(other.BrowserFilters.Select(f => f.ToString()));
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">
        /// An object to compare with the current object.
        /// </param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public override bool Equals(object obj) => Equals(obj as WorkspaceOptions);

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>A hash code for the the current object.</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                var hash = 17;
                // Hashing a null bool? gives zero, so unspecified flags still contribute a stable
                // value.
                hash = hash * 23 + ShowBrowser.GetHashCode();
                hash = hash * 23 + ShowConsole.GetHashCode();
                hash = hash * 23 + EditorOptions.GetHashCode();
                hash = hash * 23 + EditorTheme.GetHashCode();
                hash = hash * 23 + EditorLayout.GetHashCode();
                return hash;
            }
        }

        /// <summary>
        /// Deserialises from an input stream.
        /// </summary>
        /// <param name="reader">A source reader.</param>
        public virtual void Read(IReader reader)
        {
            if (reader.TryReadBoolean("browser", out var showBrowser))
                ShowBrowser = showBrowser;

            // Both key names are accepted, with "terminal" taking precedence; Write only emits
            // "console".
            if (reader.TryReadBoolean("terminal", out var showConsole) ||
                reader.TryReadBoolean("console", out showConsole))
                ShowConsole = showConsole;

            if (reader.TryRead("editorOptions", out EditorOptions editorOptions))
                EditorOptions = editorOptions;

            if (reader.TryRead("editorTheme", out EditorTheme editorTheme))
                EditorTheme = editorTheme;

            if (reader.TryRead("editorLayout", out LayoutOptions editorLayout))
                EditorLayout = editorLayout;

            if (reader.TryReadStringArray("browserFilters", out var filters))
            {
                // A set drops duplicate Regex instances by reference only, so repeated patterns
                // are still kept.
                var regex = new HashSet<Regex>();

                foreach (var filter in filters)
                {
                    // A pattern that does not compile is skipped rather than failing the whole
                    // read.
                    try
                    {
                        regex.Add(new Regex(filter));
                    }catch { }
                }

                // Filters are replaced only when the key is present; otherwise the existing
                // sequence stays.
                BrowserFilters = regex;
            }
        }

        /// <summary>
        /// Serialises to an output stream.
        /// </summary>
        /// <param name="writer">A target writer.</param>
        public virtual void Write(IWriter writer)
        {
            // Null flags are not written, so they read back as unspecified.
            if (ShowBrowser is not null)
                writer.WriteBoolean("browser", ShowBrowser.Value);

            if (ShowConsole is not null)
                writer.WriteBoolean("console", ShowConsole.Value);

            if (HasEditorOptions)
                writer.Write("editorOptions", EditorOptions);

            if (HasEditorTheme)
                writer.Write("editorTheme", EditorTheme);

            if (HasEditorLayout)
                writer.Write("editorLayout", EditorLayout);

            // Patterns are written back as their source text, which Read recompiles.
            if (BrowserFilters.Any())
                writer.WriteStringArray("browserFilters", BrowserFilters.Select(f => f.ToString()));
        }
    }
}
