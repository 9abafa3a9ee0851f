/*
 * Holds editor settings in which every scalar is nullable, so null means the setting is not
 * specified, alongside five nested option groups. The operators combine two settings. Both | and +
 * take each set value from the right and fall back to the left. & keeps a value only where both
 * sides agree. - keeps the left value only where it differs from the right. The nested groups are
 * combined with their own matching operators. Read and Write exchange only specified values under
 * fixed keys, so a null scalar or an empty nested group travels as an absent entry.
 */
using System;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Container for data/options sent from server to client
  /// </summary>
  public struct EditorOptions : IEquatable<EditorOptions>, ISerializable

  {
    /// <summary>
    /// Empty options
    /// </summary>
    public static EditorOptions Empty { get; } = new();

    #region Options


    /// <summary>
    /// True to show line numbers
    /// </summary>
    public bool? LineNumbers { get; set; }

    /// <summary>
    /// True to show space and tabs, and mark end of line
    /// </summary>
    public bool? WhiteSpaces { get; set; }

    /// <summary>
    /// True to show white space indentation
    /// </summary>
    public bool? WhiteSpaceIndent { get; set; }

    /// <summary>
    /// True to show indentation guides
    /// </summary>
    public bool? IndentationGuides { get; set; }

    /// <summary>
    /// True to show minimap
    /// </summary>
    public bool? MiniMap { get; set; }

    /// <summary>
    /// Tab size in number of columns, 0 for off
    /// </summary>
    public int? TabSize { get; set; }

    /// <summary>
    /// The number of columns for the ruler
    /// </summary>
    public int? Ruler { get; set; }

    /// <summary>
    /// Open diagnostics if needs initial action
    /// </summary>
    public bool? Diagnostics { get; set; }

    /// <summary>
    /// Configure formatting feature
    /// </summary>
    public bool? Formatting { get; set; }

    /// <summary>
    /// Configure hover feature
    /// </summary>
    public bool? Hover { get; set; }

    /// <summary>
    /// Configure completion feature
    /// </summary>
    public bool? Completion { get; set; }

    /// <summary>
    /// Configure diagnostic options
    /// </summary>
    public DiagnoseOptions DiagnoseOptions { get; set; }

    /// <summary>
    /// Configure format options
    /// </summary>
    public FormatOptions FormatOptions { get; set; }

    /// <summary>
    /// Configure hover behavior
    /// </summary>
    public HoverOptions HoverOptions { get; set; }

    /// <summary>
    /// Configure Auto complete behavior
    /// </summary>
    public CompleteOptions CompleteOptions { get; set; }

    /// <summary>
    /// Configure Auto complete signature behavior
    /// </summary>
    public CompleteSignatureOptions CompleteSignatureOptions { get; set; }
    #endregion


    /// <summary>
    /// Copy constructor
    /// </summary>
    public EditorOptions(EditorOptions options)
    {
      // Each of the sixteen properties is assigned from the source one by one. A property added to
      // the struct needs a line here, and also in Equals, every operator, Read and Write;
      // otherwise copies, combinations and serialization will drop it without warning.
      LineNumbers = options.LineNumbers;
      WhiteSpaces = options.WhiteSpaces;
      WhiteSpaceIndent = options.WhiteSpaceIndent;
      IndentationGuides = options.IndentationGuides;
      MiniMap = options.MiniMap;
      TabSize = options.TabSize;
      Ruler = options.Ruler;
      Diagnostics = options.Diagnostics;
      Formatting = options.Formatting;
      Hover = options.Hover;
      Completion = options.Completion;
      // The nested option groups are assigned as whole values rather than merged, so the copy
      // carries whatever the source group held, including an empty one.
      DiagnoseOptions = options.DiagnoseOptions;
      FormatOptions = options.FormatOptions;
      HoverOptions = options.HoverOptions;
      CompleteOptions = options.CompleteOptions;
      // Because EditorOptions is a struct, plain assignment already copies every field; this
      // constructor spells the same copy out member by member.
      CompleteSignatureOptions = options.CompleteSignatureOptions;
    }

    /// <summary>
    /// Equals operator
    /// </summary>
    public static bool operator ==(EditorOptions l, EditorOptions r) => l.Equals(r);
    /// <summary>
    /// Not equals operator
    /// </summary>
    public static bool operator !=(EditorOptions l, EditorOptions r) => !l.Equals(r);

    // Uses these symbols
    // - symmetric difference
    // ^ difference
    // & intersection
    // | union

    /// <summary>
    /// <para>Union (|) operator</para>
    /// uses '|' symbols
    /// </summary>
    public static EditorOptions operator +(EditorOptions l, EditorOptions r) => l | r;
    /// <summary>
    /// <para>Symmetric difference (-) operator</para>
    /// uses '-' symbol
    /// </summary>
    public static EditorOptions operator -(EditorOptions l, EditorOptions r)
      => new()
      {
        LineNumbers = r.LineNumbers == l.LineNumbers ? default : l.LineNumbers,
        WhiteSpaces = r.WhiteSpaces == l.WhiteSpaces ? default : l.WhiteSpaces,
        WhiteSpaceIndent = r.WhiteSpaceIndent == l.WhiteSpaceIndent ? default : l.WhiteSpaceIndent,
        IndentationGuides = r.IndentationGuides == l.IndentationGuides ? default : l.IndentationGuides,
        MiniMap = r.MiniMap == l.MiniMap ? default : l.MiniMap,
        TabSize = r.TabSize == l.TabSize ? default : l.TabSize,
        Ruler = r.Ruler == l.Ruler ? default : l.Ruler,
        Diagnostics = r.Diagnostics == l.Diagnostics ? default : l.Diagnostics,
        Formatting = r.Formatting == l.Formatting ? default : l.Formatting,
        Hover = r.Hover == l.Hover ? default : l.Hover,
        Completion = r.Completion == l.Completion ? default : l.Completion,
        DiagnoseOptions = l.DiagnoseOptions - r.DiagnoseOptions,
        FormatOptions = l.FormatOptions - r.FormatOptions,
        HoverOptions = l.HoverOptions - r.HoverOptions,
        CompleteOptions = l.CompleteOptions - r.CompleteOptions,
        CompleteSignatureOptions = l.CompleteSignatureOptions - r.CompleteSignatureOptions
      };

    /// <summary>
    /// <para>Intersection (&amp;) operator</para>
    /// uses '&amp;' symbols
    /// </summary>
    public static EditorOptions operator &(EditorOptions l, EditorOptions r)
      => new()
      {
        LineNumbers = r.LineNumbers == l.LineNumbers ? l.LineNumbers : default,
        WhiteSpaces = r.WhiteSpaces == l.WhiteSpaces ? l.WhiteSpaces : default,
        WhiteSpaceIndent = r.WhiteSpaceIndent == l.WhiteSpaceIndent ? l.WhiteSpaceIndent : default,
        IndentationGuides = r.IndentationGuides == l.IndentationGuides ? l.IndentationGuides : default,
        MiniMap = r.MiniMap == l.MiniMap ? l.MiniMap : default,
        TabSize = r.TabSize == l.TabSize ? l.TabSize : default,
        Ruler = r.Ruler == l.Ruler ? l.Ruler : default,
        Diagnostics = r.Diagnostics == l.Diagnostics ? l.Diagnostics : default,
        Formatting = r.Formatting == l.Formatting ? l.Formatting : default,
        Hover = r.Hover == l.Hover ? l.Hover : default,
        Completion = r.Completion == l.Completion ? l.Completion : default,
        DiagnoseOptions = l.DiagnoseOptions & r.DiagnoseOptions,
        FormatOptions = l.FormatOptions & r.FormatOptions,
        HoverOptions = l.HoverOptions & r.HoverOptions,
        CompleteOptions = l.CompleteOptions & r.CompleteOptions,
        CompleteSignatureOptions = l.CompleteSignatureOptions & r.CompleteSignatureOptions,
      };

    /// <summary>
    /// <para>Union (|) operator</para>
    /// uses '|' symbols
    /// </summary>
    public static EditorOptions operator |(EditorOptions l, EditorOptions r)
      => new()
      {
        LineNumbers = r.LineNumbers ?? l.LineNumbers,
        WhiteSpaces = r.WhiteSpaces ?? l.WhiteSpaces,
        WhiteSpaceIndent = r.WhiteSpaceIndent ?? l.WhiteSpaceIndent,
        IndentationGuides = r.IndentationGuides ?? l.IndentationGuides,
        MiniMap = r.MiniMap ?? l.MiniMap,
        TabSize = r.TabSize ?? l.TabSize,
        Ruler = r.Ruler ?? l.Ruler,
        Diagnostics = r.Diagnostics ?? l.Diagnostics,
        Formatting = r.Formatting ?? l.Formatting,
        Hover = r.Hover ?? l.Hover,
        Completion = r.Completion ?? l.Completion,
        DiagnoseOptions = l.DiagnoseOptions | r.DiagnoseOptions,
        FormatOptions = l.FormatOptions | r.FormatOptions,
        HoverOptions = l.HoverOptions | r.HoverOptions,
        CompleteOptions = l.CompleteOptions | r.CompleteOptions,
        CompleteSignatureOptions = l.CompleteSignatureOptions | r.CompleteSignatureOptions
      };

    /// <summary>
    /// <para>Difference (^) operator</para>
    /// uses '^' symbol
    /// </summary>
    public static EditorOptions operator ^(EditorOptions l, EditorOptions r)
      => new()
      {
        LineNumbers = r.LineNumbers ?? l.LineNumbers,
        WhiteSpaces = r.WhiteSpaces ?? l.WhiteSpaces,
        WhiteSpaceIndent = r.WhiteSpaceIndent ?? l.WhiteSpaceIndent,
        IndentationGuides = r.IndentationGuides ?? l.IndentationGuides,
        MiniMap = r.MiniMap ?? l.MiniMap,
        TabSize = r.TabSize ?? l.TabSize,
        Ruler = r.Ruler ?? l.Ruler,
        Diagnostics = r.Diagnostics ?? l.Diagnostics,
        Formatting = r.Formatting ?? l.Formatting,
        Hover = r.Hover ?? l.Hover,
        Completion = r.Completion ?? l.Completion,
        DiagnoseOptions = l.DiagnoseOptions ^ r.DiagnoseOptions,
        FormatOptions = l.FormatOptions ^ r.FormatOptions,
        HoverOptions = l.HoverOptions ^ r.HoverOptions,
        CompleteOptions = l.CompleteOptions ^ r.CompleteOptions,
        CompleteSignatureOptions = l.CompleteSignatureOptions ^ r.CompleteSignatureOptions
      };

    /// <inheritdoc />
    public bool Equals(EditorOptions other) =>
      LineNumbers == other.LineNumbers
      && WhiteSpaces == other.WhiteSpaces
      && WhiteSpaceIndent == other.WhiteSpaceIndent
      && IndentationGuides == other.IndentationGuides
      && MiniMap == other.MiniMap
      && TabSize == other.TabSize
      && Ruler == other.Ruler
      && Diagnostics == other.Diagnostics
      && Formatting == other.Formatting
      && Hover == other.Hover
      && Completion == other.Completion
      && DiagnoseOptions == other.DiagnoseOptions
      && FormatOptions == other.FormatOptions
      && HoverOptions == other.HoverOptions
      && CompleteOptions == other.CompleteOptions
      && CompleteSignatureOptions == other.CompleteSignatureOptions;

    /// <inheritdoc />
    public override bool Equals(object obj) => obj is EditorOptions o && Equals(o);

    /// <inheritdoc />
    public override int GetHashCode() => base.GetHashCode();

    /// <inheritdoc />
    public void Read(IReader reader)
    {
      // Every key is optional, and a property is assigned only when its key is found. Reading into
      // an instance that already holds values therefore overlays the stream onto them instead of
      // clearing what the stream omits. The key strings must match the ones in Write exactly,
      // including the all lower-case spelling of linenumbers.
      if (reader.TryReadBoolean("linenumbers", out var v0))
        LineNumbers = v0;
      if (reader.TryReadBoolean("whitespaces", out var v1))
        WhiteSpaces = v1;
      if (reader.TryReadBoolean("whitespaceIndent", out var v2))
        WhiteSpaceIndent = v2;
      // The property IndentationGuides is stored under the shorter key indentGuides, and that key
      // must stay identical here and in Write for the value to survive a round trip.
      if (reader.TryReadBoolean("indentGuides", out var v3))
        IndentationGuides = v3;
      if (reader.TryReadBoolean("minimap", out var v4))
        MiniMap = v4;
      // Tab size and ruler are read as 32-bit integers with no range check, so a tab size of 0 or
      // a negative number is taken exactly as given.
      if (reader.TryReadInt32("tabSize", out var v5))
        TabSize = v5;
      if (reader.TryReadInt32("ruler", out var v6))
        Ruler = v6;
      // The four feature flags use their own keys, separate from the nested groups read below, so
      // a stream may carry a flag without its group or a group without its flag.
      if (reader.TryReadBoolean("diagnostics", out var v7))
        Diagnostics = v7;
      if (reader.TryReadBoolean("formatting", out var v8))
        Formatting = v8;
      if (reader.TryReadBoolean("hover", out var v9))
        Hover = v9;
      if (reader.TryReadBoolean("completion", out var vA))
        Completion = vA;
      // Nested groups are read through the generic TryRead, which hands the whole group back in
      // the out variable; a missing key leaves the current group untouched rather than resetting
      // it to Empty.
      if (reader.TryRead("diagnoseOptions", out DiagnoseOptions vB))
        DiagnoseOptions = vB;
      if (reader.TryRead("formatOptions", out FormatOptions vC))
        FormatOptions = vC;
      if (reader.TryRead("hoverOptions", out HoverOptions vD))
        HoverOptions = vD;
      // CompleteOptions and CompleteSignatureOptions use different keys, so a stream can carry
      // either group without the other.
      if (reader.TryRead("completeOptions", out CompleteOptions vE))
        CompleteOptions = vE;
      if (reader.TryRead("completeSignatureOptions", out CompleteSignatureOptions vF))
        CompleteSignatureOptions = vF;
    }

    /// <inheritdoc />
    public void Write(IWriter writer)
    {
      // A scalar is written only when it has a value, so a null setting leaves no entry. For
      // example, TabSize = 4 with everything else null writes just the tabSize entry. Reading that
      // back into a fresh instance gives TabSize 4 with every other scalar still null.
      if (LineNumbers.HasValue)
        writer.WriteBoolean("linenumbers", LineNumbers.Value);
      if (WhiteSpaces.HasValue)
        writer.WriteBoolean("whitespaces", WhiteSpaces.Value);
      if (WhiteSpaceIndent.HasValue)
        writer.WriteBoolean("whitespaceIndent", WhiteSpaceIndent.Value);
      if (IndentationGuides.HasValue)
        writer.WriteBoolean("indentGuides", IndentationGuides.Value);
      if (MiniMap.HasValue)
        writer.WriteBoolean("minimap", MiniMap.Value);
      // Only a null is skipped, so a TabSize of 0 or a Ruler of 0 is still written as an explicit
      // value.
      if (TabSize.HasValue)
        writer.WriteInt32("tabSize", TabSize.Value);
      if (Ruler.HasValue)
        writer.WriteInt32("ruler", Ruler.Value);
      // The feature flags follow the same rule as the display settings: false is written as an
      // explicit entry, and only null is left out.
      if (Diagnostics.HasValue)
        writer.WriteBoolean("diagnostics", Diagnostics.Value);
      if (Formatting.HasValue)
        writer.WriteBoolean("formatting", Formatting.Value);
      if (Hover.HasValue)
        writer.WriteBoolean("hover", Hover.Value);
      if (Completion.HasValue)
        writer.WriteBoolean("completion", Completion.Value);
      // A nested group is skipped when it compares equal to its type's Empty value, using that
      // type's own != operator. A group that was changed and then set back to Empty is therefore
      // omitted just like one that was never set.
      if (DiagnoseOptions != Languages.DiagnoseOptions.Empty)
        writer.Write("diagnoseOptions", DiagnoseOptions);
      if (FormatOptions != Languages.FormatOptions.Empty)
        writer.Write("formatOptions", FormatOptions);
      if (HoverOptions != Languages.HoverOptions.Empty)
        writer.Write("hoverOptions", HoverOptions);
      if (CompleteOptions != Languages.CompleteOptions.Empty)
        writer.Write("completeOptions", CompleteOptions);
      // The signature-completion group is the last entry, written under its own key after
      // CompleteOptions so that each can be sent or left out independently.
      if (CompleteSignatureOptions != Languages.CompleteSignatureOptions.Empty)
        writer.Write("completeSignatureOptions", CompleteSignatureOptions);
    }
  }
}
