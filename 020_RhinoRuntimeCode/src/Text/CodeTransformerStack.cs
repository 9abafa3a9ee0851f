/*
 * Holds three stacks of transformers: text transformers for raw code text, and source transformers
 * split into a trace group and a build group that run during a build. Each Transform call passes
 * the text through every applicable transformer in stack order, most recently pushed first, and
 * feeds each output into the next. The position conversion methods walk the source transformers in
 * the exact reverse of that order and run positions through each transformer's converter, so
 * positions and diagnostics are remapped across every stage the source went through.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;

using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Text
{
  // Code-text buffer transformer
  public sealed class CodeTransformerStack
  {
    /// <summary>
    /// Stack enumeration yields the most recently pushed transformer first, and that fixes the
    /// order in which transformers are applied.
    /// </summary>
    private readonly Stack<ICodeTextTransformer> _text = new Stack<ICodeTextTransformer>();
    private readonly Stack<ICodeSourceTransformer> _trace = new Stack<ICodeSourceTransformer>();
    private readonly Stack<ICodeSourceTransformer> _build = new Stack<ICodeSourceTransformer>();
    /// <summary>
    /// Shared context handed to text transformers, since this overload takes no context from the
    /// caller.
    /// </summary>
    static private readonly BuildContext s_transformCtx = new BuildContext();
    
    public SupportTransformerStack Support { get; } = new SupportTransformerStack();

    #region Transform

    /// <summary>
    /// Transformers that return false are skipped and their output ignored. Returns true with the
    /// final text when at least one reported a change; otherwise returns false and xformedText
    /// stays null.
    /// </summary>
    public bool Transform(ICode code, string text, out string xformedText,
      CodeTransformOptions options)
    {
      var ok = true;
      xformedText = null;
      var wasXformed = false;

      var xformText = text;
      foreach (var xformer in _text)
      {
        string xformed;
        if (xformer.Transform(s_transformCtx, code, xformText, out xformed, options))
        {
          xformText = xformed;
          wasXformed |= ok;
        }
      }

      if (wasXformed)
      {
        xformedText = xformText;
        return true;
      }
      return false;
    }

    public bool Transform(BuildContext context, ICode code, string text, out string xformedSource,
      CodeTransformOptions options)
    {
      var ok = true;
      xformedSource = null;
      var wasXformed = false;

      var xformText = text;
      // Trace transformers run only for build kinds ordered after Build, and they all run before
      // any build transformer.
      if (context.BuildKind > BuildKind.Build)
      foreach (var xformer in _trace)
      {
        string xformed;
        if (xformer.Transform(context, code, xformText, out xformed, options))
        {
          xformText = xformed;
          wasXformed = ok;
        }
      }
      foreach (var xformer in _build)
      {
        string xformed;
        if (xformer.Transform(context, code, xformText, out xformed, options))
        {
          xformText = xformed;
          wasXformed = ok;
        }
      }

      if (wasXformed)
      {
        xformedSource = xformText;
        return true;
      }
      return false;
    }

    /// <summary>
    /// Null is rejected here so the transform loops never meet one.
    /// </summary>
    public void Push(ICodeTextTransformer transformer)
    {
      if (transformer == null)
        throw new ArgumentNullException("transformer");
      _text.Push(transformer);
    }

    public void Push(SourceGroup group, ICodeSourceTransformer transformer)
    {
      if (transformer == null)
        throw new ArgumentNullException("transformer");

      if (group == SourceGroup.Trace)
        _trace.Push(transformer);
      else
        _build.Push(transformer);
    }

    /// <summary>
    /// Stack.Pop throws InvalidOperationException when the chosen group is empty.
    /// </summary>
    public ICodeSourceTransformer Pop(SourceGroup group)
    {
      return
        group == SourceGroup.Trace ?
        _trace.Pop() :
        _build.Pop();
    }

    public void Clear(SourceGroup group)
    {
      if (group == SourceGroup.Trace)
        _trace.Clear();
      else
        _build.Clear();
    }

    public void Clear()
    {
      _build.Clear();
      _trace.Clear();
      _text.Clear();
    }

    #endregion

    #region Iterate

    public IEnumerable<ICodeTextTransformer> OfText()
    {
      foreach (var transformer in _text)
        yield return transformer;
    }

    /// <summary>
    /// Lists build transformers first, then trace ones for kinds after Build; Transform runs the
    /// trace group first.
    /// </summary>
    public IEnumerable<ICodeSourceTransformer> OfSource(BuildKind buildKind)
    {
      foreach (var transformer in _build)
        yield return transformer;

      if (buildKind > BuildKind.Build)
      foreach (var transformer in _trace)
        yield return transformer;
    }
    #endregion

    #region Position Conversions

    public TextPosition ConvertPosition(BuildKind buildKind, TextPosition position) =>
      ConvertPosition(ToSourceGroup(buildKind), position);

    /// <summary>
    /// Wraps the single position in a one-entry table; after conversion the loop returns that
    /// entry's value immediately.
    /// </summary>
    public TextPosition ConvertPosition(SourceGroup group, TextPosition position)
    {
      var positionsTable = new Dictionary<TextPosition, TextPosition>() { [position] = position };

      ConvertPositions(group, ref positionsTable);

      for (var kvp = positionsTable.GetEnumerator(); kvp.MoveNext();)
        return kvp.Current.Value;

      return position;
    }

    public Diagnostic ConvertPosition(BuildKind buildKind, Diagnostic diagnostic) =>
      ConvertPosition(ToSourceGroup(buildKind), diagnostic);

    /// <summary>
    /// Diagnostics without a reference come back unchanged; otherwise a new diagnostic carries the
    /// converted position and copies every other field.
    /// </summary>
    public Diagnostic ConvertPosition(SourceGroup group, Diagnostic diagnostic)
    {
      if (!diagnostic.HasReference)
        return diagnostic;
      var position = ConvertPosition(group, diagnostic.Reference.Position);

      return new Diagnostic(diagnostic.Id, diagnostic.Severity, diagnostic.Message,
        new CodeReference(diagnostic.Reference.Uri, position), diagnostic.Exception);
    }

    public IEnumerable<TextPosition> ConvertPositions(BuildKind buildKind, IEnumerable<TextPosition> positions) =>
      ConvertPositions(ToSourceGroup(buildKind), positions);

    public IEnumerable<TextPosition> ConvertPositions(SourceGroup group, IEnumerable<TextPosition> positions)
    {
      // Distinct keeps ToDictionary from throwing on repeated positions; each input is then looked
      // up in turn, so duplicates and order are kept in the output.
      var positionsTable = positions.Distinct().ToDictionary(p => p, p => p);

      ConvertPositions(group, ref positionsTable);

      foreach (var position in positions)
        if (positionsTable.TryGetValue(position, out var edited))
          yield return edited;
        else
          yield return position;
    }

    public IEnumerable<Diagnostic> ConvertPositions(BuildKind buildKind, IEnumerable<Diagnostic> diagnostics) =>
      ConvertPositions(ToSourceGroup(buildKind), diagnostics);

    public IEnumerable<Diagnostic> ConvertPositions(SourceGroup group, IEnumerable<Diagnostic> diagnostics)
    {
      var positionsTable = diagnostics.Where(d => d.HasReference).Select(d => d.Reference.Position).Distinct()
        .ToDictionary(p => p, p => p);

      ConvertPositions(group, ref positionsTable);

      foreach (var diagnostic in diagnostics)
      {
        if (diagnostic.HasReference &&
          positionsTable.TryGetValue(diagnostic.Reference.Position, out var edited))
        {
          // A reference that converts to TextPosition.None drops the diagnostic from the output
          // entirely instead of passing it on unmapped.
          if (edited != TextPosition.None)
            yield return new Diagnostic(diagnostic.Id, diagnostic.Severity, diagnostic.Message,
              new CodeReference(diagnostic.Reference.Uri, edited), diagnostic.Exception);
          // else no position available
        }
        else
          yield return diagnostic;
      }
    }

    /// <summary>
    /// Trace and Emit map to the trace group, and every other kind maps to the build group.
    /// </summary>
    private SourceGroup ToSourceGroup(BuildKind buildKind) =>
      buildKind switch
      {
        BuildKind.Trace or BuildKind.Emit => SourceGroup.Trace,
        _ => SourceGroup.Build,
      };

    // positionsTable will have primary positions as keys and edited as values
    // edited will be updated for subsequent positions conversion
    private void ConvertPositions(SourceGroup group, ref Dictionary<TextPosition, TextPosition> positionsTable)
    {
      // The keys are copied once; each stage then updates the value stored under each original
      // key.
      var primaries = positionsTable.Keys.ToArray();

      // Build transformers are unwound first, earliest pushed first, then trace ones for the trace
      // group, which is Transform's order reversed.
      foreach (var transformer in _build.Reverse())
        ConvertPositions(transformer, ref primaries, ref positionsTable);
      if (SourceGroup.Trace == group)
      foreach (var transformer in _trace.Reverse())
        ConvertPositions(transformer, ref primaries, ref positionsTable);
    }

    /// <summary>
    /// Converts all current edited values in one batch and stores each result under its original
    /// key. Values the converter does not map, and transformers without a converter, leave entries
    /// unchanged. Example: a key holding position B becomes a key holding C when the converter maps
    /// B to C.
    /// </summary>
    private void ConvertPositions(ICodeSourceTransformer transformer, ref TextPosition[] primaries,
      ref Dictionary<TextPosition, TextPosition> positionsTable)
    {
      var edited = positionsTable.Values.ToArray();
      var converter = transformer.PositionConverter;

      if (converter != null)
      {
        var editedPositionsMap = converter.Convert(edited);

        foreach (var primary in primaries)
          if (editedPositionsMap.TryGetValue(positionsTable[primary], out var converted))
            positionsTable[primary] = converted;
      }
    }

    #endregion
  }
}
