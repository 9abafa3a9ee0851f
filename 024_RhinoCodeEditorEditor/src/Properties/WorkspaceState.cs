using System;
using System.Linq;
using System.Collections.Generic;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Languages;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Properties
{
    /// <summary>
    /// Represents the model for the code editor state properties saved to the Rhino user document file.
    /// </summary>
    class WorkspaceState : IEquatable<WorkspaceState>, ISerializable
    {
        /// <summary>
        /// Kept non-null: the setter maps null to Any, and Write skips Any.
        /// </summary>
        LanguageSpec _languageSpec = LanguageSpec.Any;
        /// <summary>
        /// A set, so duplicate snapshots are collapsed and order is not preserved.
        /// </summary>
        HashSet<Snapshot> _codes = new HashSet<Snapshot>();

        /// <summary>
        /// Gets a static representation of an empty <see cref="WorkspaceState"/>.
        /// </summary>
        public static WorkspaceState Empty { get; } = new WorkspaceState();

        /// <summary>
        /// Gets or sets the full lnaguage specification for the current code editor.
        /// </summary>
        public LanguageSpec LanguageSpec
        {
            get => _languageSpec;
            // Null is replaced by Any so readers of the property never see null.
            set => _languageSpec = value ?? LanguageSpec.Any;
        }

        /// <summary>
        /// Gets or sets the currently active code index.
        /// </summary>
        public int? ActiveCodeIndex { get; set; }

        /// <summary>
        /// Gets or sets the the project folder associated with the code editor.
        /// </summary>
        public Uri Project { get; set; } = null;

        /// <summary>
        /// Gets or sets the sequence of <see cref="Snapshot"/> instances that provide information about
        /// individual code editors. This does not preserve their order. 
        /// </summary>
        public IEnumerable<Snapshot> Codes
        {
            // Returns a copy, so callers cannot change the internal set through it.
            get => _codes.ToList();
            // Takes a new set each time; a null sequence here throws.
            set => _codes = new HashSet<Snapshot>(value);
        }

        /// <summary>
        /// Gets or sets the visibility state of the explorer panel within the code editor.
        /// </summary>
        public BrowsersTray BrowserTray { get; set; } = BrowsersTray.Explorer;

        /// <summary>
        /// Gets or sets the visibility state of the terminal console panel within the code editor.
        /// </summary>
        public ConsoleTray ConsoleTray { get; set; } = ConsoleTray.Hidden;

        /// <summary>
        /// Gets or sets the source folder for the explorer panel within the code editor.
        /// </summary>
        public Uri ExplorerFolder { get; set; } = null;

        /// <summary>
        /// Gets or sets the source folder for the template panel within the code editor.
        /// </summary>
        public Uri TemplatesFolder { get; set; } = null;

        /// <summary>
        /// Gets or sets the source folder for the example panel within the code editor.
        /// </summary>
        public Uri ExamplesFolder { get; set; } = null;

        /// <summary>
        /// Initialises a new instance of the <see cref="WorkspaceState"/> class.
        /// </summary>
        public WorkspaceState() { }

        /// <summary>
        /// Initialises a new instance of the <see cref="WorkspaceState"/> class.
        /// </summary>
        /// <param name="codes">A list of snapshots.</param>
        public WorkspaceState(IEnumerable<Snapshot> codes) => Codes = codes;

        /// <summary>
        /// Gets a value indicating whether the specified object is not equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>True if the specified object is a different to the current object; otherwise, false.</returns>
        public static bool operator !=(WorkspaceState left, WorkspaceState right) => !(left == right);

        /// <summary>
        /// Gets a value indicating whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public static bool operator ==(WorkspaceState left, WorkspaceState right)
        {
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
        public static WorkspaceState operator &(WorkspaceState left, WorkspaceState right)
        {
            // When one side is null the other is returned as is.
            if (left is null || right is null)
                return left ?? right;

            // Only the codes are intersected; every other property of the result takes its
            // default.
            var codes = new HashSet<Snapshot>(left.Codes);
            codes.IntersectWith(right.Codes);
            return new WorkspaceState(codes);
        }

        /// <summary>
        /// Gets a union with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static WorkspaceState operator |(WorkspaceState left, WorkspaceState right)
        {
            if (left is null || right is null)
                return left ?? right;

            // Only the codes are combined; language, folders and trays fall back to defaults.
            var codes = new HashSet<Snapshot>(left._codes);
            codes.UnionWith(right.Codes);
            return new WorkspaceState(codes);
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="other">
        /// An object to compare with the current object.
        /// </param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public bool Equals(WorkspaceState other)
        {
            // Equals compares the language, trays, index, project, codes and folders, while
            // GetHashCode uses only LanguageSpec.
            if (other is null)
                return false;

            if (LanguageSpec != other.LanguageSpec)
                return false;

            if (BrowserTray != other.BrowserTray || ConsoleTray != other.ConsoleTray)
                return false;

            if (ActiveCodeIndex != other.ActiveCodeIndex)
                return false;

            // Exactly one project being null makes the states different.
            if (Project is null ^ other.Project is null)
                return false;

            if (Project is not null && Project != other.Project)
                return false;

            // Both states must hold the same set of codes.
            if (!_codes.SetEquals(other._codes))
                return false;

            if (!ExplorerFolder.TryEquals(other.ExplorerFolder))
                return false;

            if (!TemplatesFolder.TryEquals(other.TemplatesFolder))
                return false;

            if (!ExamplesFolder.TryEquals(other.ExamplesFolder))
                return false;

            return true;
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">
        /// An object to compare with the current object.
        /// </param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public override bool Equals(object obj) => Equals(obj as WorkspaceState);

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>A hash code for the the current object.</returns>
        public override int GetHashCode()
        {
            // The hash depends only on the language spec, which Equals also compares.
            return LanguageSpec.GetHashCode();
        }

        /// <summary>
        /// Deserialises from an input stream.
        /// </summary>
        /// <param name="reader">A source reader.</param>
        public void Read(IReader reader)
        {
            if (reader.TryRead("languageSpec", out LanguageSpec spec))
                LanguageSpec = spec;

            // A project string that does not convert to a Uri is ignored, keeping the current
            // value.
            if (reader.TryReadString("project", out var project))
            {
                var projectFile = project.ToUri(null);

                if (projectFile is not null)
                    Project = projectFile;
            }

            // The active index is read only alongside codes, mirroring Write, which emits it only
            // when codes exist.
            if (reader.TryReadArray<Snapshot>("codes", out var codes))
            {
                Codes = codes;

                if (reader.TryReadInt32("active", out var active))
                    ActiveCodeIndex = active;
            }

            if (reader.TryReadEnum("browserTray", out BrowsersTray browserTray))
                BrowserTray = browserTray;

            if (reader.TryReadEnum("consoleTray", out ConsoleTray consoleTray))
                ConsoleTray = consoleTray;

            if (reader.TryReadString("explorer", out var explorer))
            {
                var explorerFolder = explorer.ToUri(null);

                if (explorerFolder is not null)
                    ExplorerFolder = explorerFolder;
            }

            if (reader.TryReadString("templates", out var templates))
            {
                var templatesFolder = templates.ToUri(null);

                if (templatesFolder is not null)
                    TemplatesFolder = templatesFolder;
            }

            if (reader.TryReadString("examples", out var examples))
            {
                var examplesFolder = examples.ToUri(null);

                if (examplesFolder is not null)
                    ExamplesFolder = examplesFolder;
            }
        }

        /// <summary>
        /// Serialises to an output stream.
        /// </summary>
        /// <param name="writer">A target writer.</param>
        public void Write(IWriter writer)
        {
            // Any is the default and is omitted so it reads back unchanged.
            if (LanguageSpec is not null && LanguageSpec != LanguageSpec.Any)
                writer.Write("languageSpec", LanguageSpec);

            // Only absolute URIs are written, since AbsoluteUri throws for relative ones.
            if (Project is not null && Project.IsAbsoluteUri)
                writer.WriteString("project", Project.AbsoluteUri);

            // The active index is only meaningful with codes, so both are skipped when there are
            // none.
            if (Codes.Any())
            {
                writer.WriteArray("codes", Codes);

                if (ActiveCodeIndex.HasValue)
                    writer.WriteInt32("active", ActiveCodeIndex.Value);
            }

            // Default tray values are omitted and restored by the property initialisers on read.
            if (BrowserTray != BrowsersTray.Explorer)
                writer.WriteEnum("browserTray", BrowserTray);

            if (ConsoleTray != ConsoleTray.Hidden)
                writer.WriteEnum("consoleTray", ConsoleTray);

            if (ExplorerFolder is not null && ExplorerFolder.IsAbsoluteUri)
                writer.WriteString("explorer", ExplorerFolder.AbsoluteUri);

            if (TemplatesFolder is not null && TemplatesFolder.IsAbsoluteUri)
                writer.WriteString("templates", TemplatesFolder.AbsoluteUri);

            if (ExamplesFolder is not null && ExamplesFolder.IsAbsoluteUri)
                writer.WriteString("examples", ExamplesFolder.AbsoluteUri);
        }
    }
}
