/*
 * Set of flags describing what a language supports, combined and compared by value. The setters
 * are protected, so instances cannot be changed from outside. The With methods copy the current
 * instance through the protected copy constructor and change one property, which leaves shared
 * presets like ExecutableText unaltered. The | and & operators merge two sets field by field, and
 * equality compares all seven properties.
 */
using System;

namespace Rhino.Runtime.Code.Languages;

public class LanguageCapabilities : IEquatable<LanguageCapabilities>
{
  #region Constructors

  protected LanguageCapabilities() { }

  /// <summary>
  /// Copies all seven properties; a property left out here would be reset by every With method.
  /// </summary>
  protected LanguageCapabilities(LanguageCapabilities capabilities)
  {
    CanExecute = capabilities.CanExecute;
    CanTrace = capabilities.CanTrace;
    CanTest = capabilities.CanTest;
    EditorKind = capabilities.EditorKind;
    Support = capabilities.Support;
    HasDotTitles = capabilities.HasDotTitles;
    HasEnviron = capabilities.HasEnviron;
  }

  #endregion

  public static LanguageCapabilities Execution { get; } = new() { CanExecute = true };
  public static LanguageCapabilities Tracing { get; } = new() { CanTrace = true };
  public static LanguageCapabilities None { get; } = new() { CanExecute = false, CanTrace = false };

  /// <summary>
  /// Uses Execution and Tracing, and static initializers run in textual order, so these presets
  /// must stay below the ones they build on. Example: Execution | Tracing gives CanExecute and
  /// CanTrace true, then WithEditor sets the Text editor.
  /// </summary>
  public static LanguageCapabilities ExecutableTracableText { get; } =
    (Execution | Tracing).WithEditor(Editing.EditorKind.Text);

  public static LanguageCapabilities ExecutableText { get; } =
    Execution.WithEditor(Editing.EditorKind.Text);

  public static LanguageCapabilities NonExecutableText { get; } =
    None.WithEditor(Editing.EditorKind.Text);

  public bool CanExecute { get; protected set; }
  public bool CanTrace { get; protected set; }
  public bool CanTest { get; protected set; }
  public Editing.EditorKind EditorKind { get; protected set; }
  /// <summary>
  /// Overwritten by the copy constructor and by both merge operators, so this default only holds
  /// for instances built from scratch.
  /// </summary>
  public SupportCapabilities Support { get; protected set; } = SupportCapabilities.None;
  public bool HasDotTitles { get; protected set; }
  public bool HasEnviron { get; protected set; }

  #region Methods

  public LanguageCapabilities WithSupport(SupportCapabilities support)
  {
    return new(this) { Support = support };
  }

  public LanguageCapabilities WithDotTitles()
  {
    return new(this) { HasDotTitles = true };
  }

  public LanguageCapabilities WithEnviron()
  {
    return new(this) { HasEnviron = true };
  }

  public LanguageCapabilities WithTesting()
  {
    return new(this) { CanTest = true };
  }

  public LanguageCapabilities WithEditor(Editing.EditorKind editorKind)
  {
    return new(this) { EditorKind = editorKind };
  }

  #endregion

  #region Operators

  public static bool operator ==(LanguageCapabilities l, LanguageCapabilities r) => l.Equals(r);
  public static bool operator !=(LanguageCapabilities l, LanguageCapabilities r) => !l.Equals(r);

  /// <summary>
  /// Alias for |, so a + b is the union of both sets.
  /// </summary>
  public static LanguageCapabilities operator +(LanguageCapabilities l, LanguageCapabilities r) =>
    l | r;

  public static LanguageCapabilities operator &(LanguageCapabilities l, LanguageCapabilities r)
  {
    return new()
    {
      CanExecute = r.CanExecute && l.CanExecute,
      CanTrace = r.CanTrace && l.CanTrace,
      CanTest = r.CanTest && l.CanTest,

      EditorKind = r.EditorKind == l.EditorKind ? r.EditorKind : l.EditorKind,
      Support = r.Support & l.Support,
      HasDotTitles = r.HasDotTitles && l.HasDotTitles,
      HasEnviron = r.HasEnviron && l.HasEnviron
    };
  }

  /// <summary>
  /// Union: each flag is true if either side has it, Support flags are merged bitwise, and the
  /// larger EditorKind value wins.
  /// </summary>
  public static LanguageCapabilities operator |(LanguageCapabilities l, LanguageCapabilities r)
  {
    return new()
    {
      CanExecute = r.CanExecute || l.CanExecute,
      CanTrace = r.CanTrace || l.CanTrace,
      CanTest = r.CanTest || l.CanTest,

      EditorKind = r.EditorKind > l.EditorKind ? r.EditorKind : l.EditorKind,
      Support = r.Support | l.Support,
      HasDotTitles = r.HasDotTitles || l.HasDotTitles,
      HasEnviron = r.HasEnviron || l.HasEnviron
    };
  }

  #endregion

  #region Equality

  public virtual bool Equals(LanguageCapabilities other)
  {
    if(other is null)
      return false;

    return CanExecute == other.CanExecute
           && CanTrace == other.CanTrace
           && CanTest == other.CanTest
           && EditorKind == other.EditorKind
           && Support == other.Support
           && HasDotTitles == other.HasDotTitles
           && HasEnviron == other.HasEnviron;
  }

  /// <summary>
  /// The same instance short-circuits to true; any other type becomes null under the as cast and
  /// compares unequal.
  /// </summary>
  public override bool Equals(object obj)
  {
    if(obj == null)
      return false;
    if(ReferenceEquals(this, obj))
      return true;

    return Equals(obj as LanguageCapabilities);
  }

  /// <summary>
  /// Hashes only EditorKind, which equal instances share, so it agrees with Equals; sets that
  /// differ only in flags get the same hash.
  /// </summary>
  public override int GetHashCode()
  {
    return EditorKind.GetHashCode();
  }

  #endregion
}
