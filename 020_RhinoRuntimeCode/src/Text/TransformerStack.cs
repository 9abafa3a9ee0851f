/*
 * Keeps two LIFO stacks of text transformers, one for trace builds and one for ordinary builds,
 * plus a separate stack of support transformers, and chains them over source text. Transform feeds
 * the text through each transformer in turn, and each one receives the previous output; it then
 * reports whether any of them changed it. The ConvertPosition and ConvertPositions overloads go
 * the other way. They build a table from each requested position to itself, then let each
 * transformer's position converter rewrite the values. They walk the transformers in the reverse
 * of the order Transform applies them.
 */
namespace Rhino.Runtime.Code.Text
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using Rhino.Runtime.Code.Diagnostics;
  using Rhino.Runtime.Code.Execution;

  /// <summary>
  /// The base implementation for the <see cref="ITransformerStack"/> interface.
  /// </summary>
  public class TransformerStack : ITransformerStack
  {
    #region members

    /// <summary>
    /// Holds on to the trace source transformers.
    /// </summary>
    protected Stack<ITextTransformer>   m_trace = new Stack<ITextTransformer>();
    /// <summary>
    /// Holds on to the build source transformers.
    /// </summary>
    protected Stack<ITextTransformer>   m_build = new Stack<ITextTransformer>();

    #endregion

    #region properties

    /// <inheritdoc/>
    public ISupportTransformerStack Support { get; protected set; } = new SupportStack();

    #endregion

    #region ITransformerStack implementation

    /// <inheritdoc/>
    public bool Transform(BuildContext context, ICode code, string text, out string xformedSource)
    {
      const bool yes = true;
      xformedSource = null;
      bool hasXform = false;
      var xSource = text;

      // Trace transformers run only for build kinds above Standard, and they run before the build
      // transformers, so the build transformers see the traced text.
      if (BuildKind.Standard < context.BuildKind)
      {
        // Stack enumeration goes from top to bottom, so the last pushed transformer is applied
        // first and each later one receives the previous output.
        foreach (var transformer in GetTraceSupportStack())
        {
          string xform;
          if (transformer.Transform(context, code, xSource, out xform))
          {
            xSource = xform;
            hasXform |= yes;
          }
        }
      }

      foreach (var transformer in GetBuildSupportStack())
      {
        string xform;
        if (transformer.Transform(context, code, xSource, out xform))
        {
          xSource = xform;
          hasXform |= yes;
        }
      }

      // xformedSource stays null unless at least one transformer reported a change.
      if (hasXform)
      {
        xformedSource = xSource;
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <inheritdoc/>
    public void Push(SourceGroup group, ITextTransformer transformer)
    {
      if (null == transformer)
        throw new ArgumentNullException("transformer");

      // Any group other than Trace goes to the build stack.
      if (SourceGroup.Trace == group)
        GetTraceSupportStack().Push(transformer);
      else
        GetBuildSupportStack().Push(transformer);
    }

    /// <inheritdoc/>
    public ITextTransformer Pop(SourceGroup group)
    {
      // Stack.Pop throws InvalidOperationException when the chosen stack is empty.
      if (SourceGroup.Trace == group)
        return GetTraceSupportStack().Pop();
      else
        return GetBuildSupportStack().Pop();
    }

    /// <inheritdoc/>
    public void Clear(SourceGroup group)
    {
      if (SourceGroup.Trace == group)
      {
        // Tests for null rather than calling the lazy getters, so a field set to null stays null
        // here.
        if (null != m_trace)
          m_trace.Clear();
      }
      else
      {
        if (null != m_build)
          m_build.Clear();
      }
    }

    /// <inheritdoc/>
    public void Clear()
    {
      if (null != m_build)
        m_build.Clear();
      if (null != m_trace)
        m_trace.Clear();
    }

    /// <inheritdoc/>
    public IEnumerable<ITextTransformer> OfSource(BuildKind buildKind)
    {
      // Build transformers are listed before trace ones, the opposite of the order Transform
      // applies the groups; trace ones appear only for kinds above Standard.
      foreach (var transformer in GetBuildSupportStack())
      {
        yield return transformer;
      }

      if (BuildKind.Standard < buildKind)
      {
        foreach (var transformer in GetTraceSupportStack())
        {
          yield return transformer;
        }
      }
    }

    /// <inheritdoc/>
    public TextPosition ConvertPosition(BuildKind buildKind, TextPosition position)
    {
      return ConvertPosition(ToSourceGroup(buildKind), position);
    }

    /// <inheritdoc/>
    public TextPosition ConvertPosition(SourceGroup group, TextPosition position)
    {
      // A one-entry identity table, so if no converter maps the position it is returned as given.
      var positions = new Dictionary<TextPosition, TextPosition>
      {
        { position, position }
      };

      ConvertPositions(group, ref positions);

      if (positions.TryGetValue(position, out TextPosition conv))
      {
        return conv;
      }

      return position;
    }

    /// <inheritdoc/>
    public Diagnostic ConvertPosition(BuildKind buildKind, Diagnostic diagnostic)
    {
      return ConvertPosition(ToSourceGroup(buildKind), diagnostic);
    }

    /// <inheritdoc/>
    public Diagnostic ConvertPosition(SourceGroup group, Diagnostic diagnostic)
    {
      // A diagnostic without a reference is returned as the same instance.
      if (false == diagnostic.HasReference)
      {
        return diagnostic;
      }

      var position = ConvertPosition(group, diagnostic.Reference.Position);

      // A new Diagnostic is built rather than changing the given one; only the position changes,
      // and the Uri is kept.
      return new Diagnostic(diagnostic.Id, diagnostic.Severity, diagnostic.Message,
        new CodeReference(diagnostic.Reference.Uri, position));
    }

    /// <inheritdoc/>
    public IEnumerable<TextPosition> ConvertPositions(BuildKind buildKind, IEnumerable<TextPosition> positions)
    {
      return ConvertPositions(ToSourceGroup(buildKind), positions);
    }

    /// <inheritdoc/>
    public IEnumerable<TextPosition> ConvertPositions(SourceGroup group, IEnumerable<TextPosition> positions)
    {
      // Distinct keeps ToDictionary from throwing on repeated positions; every position starts
      // mapped to itself. Being an iterator, none of this runs until the result is enumerated.
      var positionsTable = positions.Distinct().ToDictionary(p => p, p => p);

      ConvertPositions(group, ref positionsTable);

      // Output keeps the input order and count, duplicates included, because it walks the input
      // rather than the table.
      foreach (var position in positions)
      {
        if (positionsTable.TryGetValue(position, out TextPosition conv))
        {
          yield return conv;
        }
        else
        {
          yield return position;
        }
      }
    }

    /// <inheritdoc/>
    public IEnumerable<Diagnostic> ConvertPositions(BuildKind buildKind, IEnumerable<Diagnostic> diagnostics)
    {
      return ConvertPositions(ToSourceGroup(buildKind), diagnostics);
    }

    /// <inheritdoc/>
    public IEnumerable<Diagnostic> ConvertPositions(SourceGroup group, IEnumerable<Diagnostic> diagnostics)
    {
      // Only diagnostics with a reference contribute positions, deduplicated so ToDictionary
      // cannot throw.
      var positionsTable = diagnostics.Where(d => d.HasReference)
        .Select(d => d.Reference.Position)
        .Distinct().ToDictionary(p => p, p => p);

      ConvertPositions(group, ref positionsTable);

      foreach (var diagnostic in diagnostics)
      {
        if (diagnostic.HasReference
          && positionsTable.TryGetValue(diagnostic.Reference.Position, out TextPosition conv))
        {
          // A diagnostic whose position converts to TextPosition.None is dropped, so the result
          // can be shorter than the input; diagnostics with no reference pass through unchanged.
          if(conv != TextPosition.None)
          {
            yield return new Diagnostic(diagnostic.Id, diagnostic.Severity, diagnostic.Message,
              new CodeReference(diagnostic.Reference.Uri, conv));
          }
        }
        else
        {
          yield return diagnostic;
        }
      }
    }
    #endregion

    #region protected methods

    /// <summary>
    /// The method used to convert <paramref name="positionsTable"/> based on the
    /// <paramref name="group"/> and the collection of <see cref="ITextTransformer"/>
    /// items.
    /// </summary>
    protected void ConvertPositions(SourceGroup group, ref Dictionary<TextPosition, TextPosition> positionsTable)
    {
      // primaries are the fixed original positions; only the table values change as each
      // transformer is applied.
      var primaries = positionsTable.Keys.ToArray();

      // Reverse walks from the first pushed transformer to the last. Transform applies trace ones
      // first and build ones after, each from the top, so this undoes the last transformer to
      // touch the text first.
      foreach (var transformer in GetBuildSupportStack().Reverse())
      {
        ConvertPositions(transformer, ref primaries, ref positionsTable);
      }

      // Trace transformers are undone only when the group is Trace, after all build ones.
      if (SourceGroup.Trace == group)
      {
        foreach (var transformer in GetTraceSupportStack().Reverse())
        {
          ConvertPositions(transformer, ref primaries, ref positionsTable);
        }
      }
    }

    /// <summary>
    /// Gets the trace source transformer stack.
    /// </summary>
    /// <returns>The stack object.</returns>
    protected Stack<ITextTransformer> GetTraceSupportStack()
    {
      // Recreates the stack if the field was set to null.
      if (null == m_trace)
        m_trace = new Stack<ITextTransformer>();

      return m_trace;
    }

    /// <summary>
    /// Gets the build source transformer stack.
    /// </summary>
    /// <returns>The stack object.</returns>
    protected Stack<ITextTransformer> GetBuildSupportStack()
    {
      if (null == m_build)
        m_build = new Stack<ITextTransformer>();

      return m_build;
    }

    /// <summary>
    /// Converts the positions using the <paramref name="transformer"/>
    /// and modifies the <paramref name="positionsTable"/>.
    /// </summary>
    /// <param name="transformer">The transformer.</param>
    /// <param name="primaries">The keys of the positions table.</param>
    /// <param name="positionsTable">The dictionary.</param>
    protected static void ConvertPositions(ITextTransformer transformer,
      ref TextPosition[] primaries, ref Dictionary<TextPosition, TextPosition> positionsTable)
    {
      // The converter gets the current values, that is, the positions as already mapped by earlier
      // transformers, not the original keys.
      var secondaries = positionsTable.Values.ToArray();
      var converter = transformer.PositionConverter;

      // A transformer without a converter leaves every position as it is.
      if (null != converter)
      {
        var newPositions = converter.Convert(secondaries);

        foreach (var primary in primaries)
        {
          var secondary = positionsTable[primary];

          // Positions the converter does not return keep their previous value. For example, with P
          // mapped to P, a converter returning P to Q gives P to Q, and a next one returning Q to
          // R gives P to R.
          if (newPositions.TryGetValue(secondary, out TextPosition newPosition))
          {
            positionsTable[primary] = newPosition;
          }
        }
      }
    }

    /// <summary>
    /// Converts the <paramref name="buildKind"/> to a <see cref="SourceGroup"/>.
    /// </summary>
    /// <param name="buildKind">The kind of build.</param>
    /// <returns>A corresponding <see cref="SourceGroup"/> value.</returns>
    protected static SourceGroup ToSourceGroup(BuildKind buildKind)
    {
      // Only Standard maps to Build; every other kind, including any below Standard, maps to
      // Trace.
      return (buildKind == BuildKind.Standard) ? SourceGroup.Build : SourceGroup.Trace;
    }

    #endregion

    /// <summary>
    /// The base implementation of the <see cref="ISupportTransformerStack"/>
    /// interface.
    /// </summary>
    protected class SupportStack : ISupportTransformerStack
    {
      #region members

      /// <summary>
      /// Holds on to the transformers of source support.
      /// </summary>
      protected Stack<ISupportTextTransformer> m_stack;

      #endregion

      #region ISupportTransformerStack implementation

      /// <inheritdoc/>
      public bool Transform(ICode code, string text, int position, out string xformedText, out int xformedPosition)
      {
        const bool yes = true;
        xformedText = null;
        xformedPosition = 0;
        bool hasXform = false;
        var xText = text;
        int xPosition = position;

        // Unlike the outer Transform, Reverse makes the first pushed transformer run first.
        foreach (var transformer in GetStack().Reverse())
        {
          string xform; int xformPosition;
          if (transformer.Transform(code, xText, xPosition, out xform, out xformPosition))
          {
            xText = xform;
            xPosition = xformPosition;
            hasXform |= yes;
          }
        }

        // When nothing changed, xformedText is null and xformedPosition is 0.
        if (hasXform)
        {
          xformedText = xText;
          xformedPosition = xPosition;
          return true;
        }
        else
        {
          return false;
        }
      }

      /// <inheritdoc/>
      public void Push(ISupportTextTransformer transformer)
      {
        GetStack().Push(transformer);
      }

      /// <inheritdoc/>
      public ISupportTextTransformer Pop()
      {
        // Stack.Pop throws InvalidOperationException when the stack is empty.
        return GetStack().Pop();
      }

      /// <inheritdoc/>
      public void Clear()
      {
        GetStack().Clear();
      }

      #endregion

      /// <summary>
      /// Gets the stack of transformers.
      /// </summary>
      /// <returns>The stack object.</returns>
      protected Stack<ISupportTextTransformer> GetStack()
      {
        if (null == m_stack)
          m_stack = new Stack<ISupportTextTransformer>();

        return m_stack;
      }
    }
  }
}
