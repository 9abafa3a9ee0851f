/*
 * Adds helpers to any ICode: turning it into a Code instance, resolving its language through the
 * RhinoCode language registry, presence checks on its fields, field-by-field comparisons and a
 * content signature. CreateCode dispatches on the concrete type: a Code is reused or cloned, a
 * Template builds its own, and anything else is first wrapped in SourceCode. The Try variants wrap
 * the throwing calls and turn any exception into false.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
  public static class ICodeExtensions
  {
    /// <summary>
    /// Create a code instance, with a new GUID.
    /// </summary>
    public static Code CreateCode(this ICode icode)
    {
      // An existing Code is returned unchanged, the same object with the same id; other kinds go
      // through their own factories.
      switch (icode)
      {
        case Code code:
          return code;
        case Template template:
          return template.CreateCode();
        default:
          // Any other ICode is first copied into a SourceCode, which then produces the Code.
          return new SourceCode(icode).CreateCode();
      }
    }

    public static bool TryCreateCode(this ICode icode, out Code code)
    {
      code = default;

      // Every exception from creation, of any type, is swallowed; the caller only sees false, and
      // code stays null.
      try
      {
        code = icode.CreateCode();
        return true;
      }
      catch { }

      return false;
    }

    /// <summary>
    /// Create a code instance, with a specific GUID.
    /// </summary>
    public static Code CreateCode(this ICode icode, Guid id)
    {
      switch (icode)
      {
        case Code code:
          // Unlike the id-less overload, an existing Code is cloned under the given id rather than
          // returned as is.
          return code.Clone(id);
        case Template template:
          return template.CreateCode(id);
        default:
          var source = new SourceCode(icode);
          return source.CreateCode(id);
      }
    }

    public static bool TryCreateCode(this ICode icode, Guid id, out Code code)
    {
      code = default;

      try
      {
        code = icode.CreateCode(id);
        return true;
      }
      catch { }

      return false;
    }

    /// <summary>
    /// Finds the matching language for this code.
    /// </summary>
    /// <exception cref="LanguageMissingException"></exception>
    public static ILanguage GetLanguage(this ICode icode)
    {
      // When no language matches, LanguageMissingException is thrown, which TryGetLanguage turns
      // into false.
      if (RhinoCode.Languages.TryResolveLanguage(icode, out var language))
      {
        return language;
      }
      throw new LanguageMissingException(icode);
    }

    /// <summary>
    /// Finds the matching language for this code.
    /// </summary>
    public static bool TryGetLanguage(this ICode icode, out ILanguage language)
    {
      language = default;
      try
      {
        language = icode.GetLanguage();
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Does the registered language for this code support execution?
    /// </summary>
    public static bool IsExecuteCapable(this ICode icode)
    {
      // Resolves only against registered languages and returns false without throwing when none
      // matches; the capability flag comes from the resolved registry entry.
      return RhinoCode.Languages.QueryRegistered()
        .TryResolveLanguage(icode, out var entry)
        && entry.Capabilities.CanExecute;
    }

    /// <summary>
    /// Does the registered language for this code support testing?
    /// </summary>
    public static bool IsTestCapable(this ICode icode)
    {
      return RhinoCode.Languages.QueryRegistered()
        .TryResolveLanguage(icode, out var entry)
        && entry.Capabilities.CanTest;
    }

    public static bool HasId(this ICode icode)
    {
      // Guid.Empty counts as no id; Template.Write skips serializing such an id.
      return icode.Id != Guid.Empty;
    }

    public static bool HasLanguageSpec(this ICode icode)
    {
      // LanguageSpec.Any stands for unspecified, so a code with Any reports no spec.
      return icode.LanguageSpec != LanguageSpec.Any;
    }

    public static bool HasTitle(this ICode icode)
    {
      return !string.IsNullOrWhiteSpace(icode.Title);
    }

    public static bool HasDescription(this ICode icode)
    {
      return !string.IsNullOrWhiteSpace(icode.Description);
    }

    public static bool HasText(this ICode icode)
    {
      return !string.IsNullOrWhiteSpace(icode.Text);
    }

    public static bool HasUriTitle(this ICode icode)
    {
      // True only when the title equals the name taken from the Uri, as Template.SetTitle
      // produces.
      return icode.HasTitle()
        && icode.HasUri()
        && icode.Uri.GetName() == icode.Title;
    }

    public static bool HasUri(this ICode icode)
    {
      // default for the reference type Uri is null, so this is a null check.
      return icode.Uri != default;
    }

    public static bool HasParams(this ICode icode)
    {
      return icode.HasInputs() || icode.HasOutputs();
    }

    public static bool HasInputs(this ICode icode)
    {
      // A null list and an empty list both count as having no inputs.
      return icode.Inputs != null
        && icode.Inputs.Any();
    }

    public static bool HasOutputs(this ICode icode)
    {
      return icode.Outputs != null
        && icode.Outputs.Any();
    }

    #region Equals

    public static bool EqualsLanguage(this ICode icode, ICode other)
    {
      return icode.LanguageSpec.Matches(other.LanguageSpec);
    }

    public static bool EqualsTitle(this ICode icode, ICode other)
    {
      // Two null titles are equal; a null title never equals a present one, even an empty string.
      if (icode.Title is null) return other.Title is null;
      if (other.Title is null) return false;
      return icode.Title == other.Title;
    }

    public static bool EqualsText(this ICode icode, ICode other)
    {
      if (icode.Text is null) return other.Text is null;
      if (other.Text is null) return false;
      return icode.Text == other.Text;
    }

    public static bool EqualsUri(this ICode icode, ICode other)
    {
      if (icode.Uri is null) return other.Uri is null;
      if (other.Uri is null) return false;
      // System.Uri overloads ==, so this compares by value, not by reference.
      return icode.Uri == other.Uri;
    }

    public static bool EqualsParams(this ICode icode, ICode other)
    {
      // Null on both sides counts as equal; otherwise both lists must be present and hold equal
      // Param items in the same order.
      var i = icode.Inputs is null
        ? other.Inputs is null
        : other.Inputs is not null
        && icode.Inputs.SequenceEqual(other.Inputs);

      var o = icode.Outputs is null
        ? other.Outputs is null
        : other.Outputs is not null
        && icode.Outputs.SequenceEqual(other.Outputs);

      return i && o;
    }

    #endregion

    /// <summary>
    /// Creates a unique signature for the contents of this code.
    ///
    /// This is a hash of the text of the code, including all
    /// inputs and outputs, but excluding all metadata.
    /// </summary>
    public static string ComputeSignature(this ICode icode)
    {
      // A Code supplies its own Signature property instead of it being recomputed here.
      if (icode is Code code)
      {
        return code.Signature;
      }

      // For any other ICode the text, then the input signature, then the output signature are
      // concatenated and hashed, so Title, Description, Id and Uri do not affect the result.
      var sb = new System.Text.StringBuilder();
      sb.Append(icode.Text);
      sb.Append(ParamSet<Param>.ComputeSignature(icode.Inputs));
      sb.Append(ParamSet<Param>.ComputeSignature(icode.Outputs));
      return StorageCharData.ComputeSignature(sb.ToString());
    }
  }
}
