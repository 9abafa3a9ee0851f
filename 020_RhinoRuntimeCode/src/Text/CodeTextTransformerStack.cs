using Rhino.Runtime.Code.Execution;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Text
{
    /// <summary>
    /// Maintains a collection of <see cref="ICodeTextTransformer"/> and exposes a means of applying them and
    /// converting <see cref="CodeReference"/>s for various source groups.
    /// </summary>
    public sealed class CodeTextTransformerStack
    {
        private readonly Stack<ICodeTextTransformer> _text = new Stack<ICodeTextTransformer>();
        private readonly Stack<ICodeSourceTransformer> _trace = new Stack<ICodeSourceTransformer>();
        private readonly Stack<ICodeSourceTransformer> _build = new Stack<ICodeSourceTransformer>();

        public CodeTextTransformerStack()
        {
        }

        /// <summary>
        /// The enumerable is read three times, so a lazy or one-shot sequence is evaluated once per
        /// stack and must yield the same items each time.
        /// </summary>
        public CodeTextTransformerStack(IEnumerable<ICodeTextTransformer> transformers)
        {
            // Source transformers go only to trace or build, as with Push.
            _text = new Stack<ICodeTextTransformer>(transformers.Where(t => !(t is ICodeSourceTransformer)));

            // A Stack built from a sequence pushes in order, so the last transformer given is on
            // top and runs first.
            _trace = new Stack<ICodeSourceTransformer>(
                transformers.OfType<ICodeSourceTransformer>().Where(t => t.SourceGroup == SourceGroup.Trace));

            _build = new Stack<ICodeSourceTransformer>(
                transformers.OfType<ICodeSourceTransformer>().Where(t => t.SourceGroup == SourceGroup.Build));
        }

        /// <summary>
        /// Transform text.
        /// </summary>
        /// <param name="options">Build options used to generate parameters.</param>
        /// <param name="code">Code from which it came.</param>
        /// <param name="text">Text to transform.</param>
        /// <param name="xformedText">The XFormed text.</param>
        /// <returns>True if transformed, false if not.</returns>
        public bool TransformText(BuildOptions options, ICode code, string text, out string xformedText)
        {
            var transformed = false;
            xformedText = text;

            // Each transformer receives the previous one's output, and a stack enumerates
            // last-pushed first, so the most recently pushed transformer sees the raw text.
            foreach (var transformer in _text)
                if (transformer.Transform(options, code, xformedText, out var output))
                {
                    xformedText = output;
                    transformed = true;
                }

            return transformed;
        }

        /// <summary>
        /// Transform source.
        /// </summary>
        /// <param name="options">Build options used to generate parameters.</param>
        /// <param name="code">Code from which it came.</param>
        /// <param name="text">Text to transform.</param>
        /// <param name="xformedSource">The xformed source.</param>
        /// <returns>True if transformed, false if not.</returns>
        public bool TransformSource(BuildOptions options, ICode code, string text, out string xformedSource)
        {
            const bool HAS_TRANSFORMED = true;
            var transformed = false;
            xformedSource = text;

            // Trace transformers run before build transformers and are skipped only for Release,
            // whereas ConvertPosition maps through trace only for Debug and QualityAssurance.
            if (options.BuildKind != BuildKind.Release)
                foreach (var transformer in _trace)
                {
                    // Output is adopted only on success, so a transformer returning false cannot
                    // replace the text with whatever it set in its out argument.
                    if (transformer.Transform(options, code, xformedSource, out var output))
                    {
                        xformedSource = output;
                        transformed |= HAS_TRANSFORMED;
                    }
                }

            foreach (var transformer in _build)
            {
                if (transformer.Transform(options, code, xformedSource, out var output))
                {
                    xformedSource = output;
                    transformed |= HAS_TRANSFORMED;
                }
            }

            return transformed;
        }

        /// <summary>
        /// Push a transformer.
        /// </summary>
        /// <param name="transformer">Transformer to push.</param>
        /// <exception cref="ArgumentNullException">The value for <paramref name="transformer"/> is <see langword="null"/>.</exception>
        public void Push(ICodeTextTransformer transformer)
        {
            if (transformer == null)
                throw new ArgumentNullException(nameof(transformer));

            // Anything that is a source transformer goes only to trace or build, never to the text
            // stack.
            if (transformer is ICodeSourceTransformer sourceTransformer)
                switch (sourceTransformer.SourceGroup)
                {
                    case SourceGroup.Trace:
                        _trace.Push(sourceTransformer);
                        break;

                    // Every group other than Trace is treated as Build here, in Pop and in Clear.
                    default:
                        _build.Push(sourceTransformer);
                        break;
                }
            else
                _text.Push(transformer);
        }

        /// <summary>
        /// Pop a transformer.
        /// </summary>
        /// <param name="group">Source group in which was registered.</param>
        public ICodeTextTransformer Pop(SourceGroup group)
        {
            switch (group)
            {
                case SourceGroup.Trace:
                    // Stack.Pop throws InvalidOperationException when the group is empty.
                    return _trace.Pop();

                default:
                    return _build.Pop();
            }
        }

        /// <summary>
        /// Clear transformers in specified group.
        /// </summary>
        /// <param name="group">Transformer source group to clear.</param>
        public void Clear(SourceGroup group)
        {
            switch (group)
            {
                case SourceGroup.Trace:
                    _trace.Clear();
                    break;

                default:
                    _build.Clear();
                    break;
            }
        }

        /// <summary>
        /// Clear all transformers.
        /// </summary>
        public void Clear()
        {
            _build.Clear();
            _trace.Clear();
            _text.Clear();
        }

        /// <summary>
        /// Gets an enumerable over registered textual transformers.
        /// </summary>
        /// <returns>Enumerable that yield return ordered transformers.</returns>
        public IEnumerable<ICodeTextTransformer> OfText()
        {
            foreach (var transformer in _text)
                yield return transformer;
        }

        /// <summary>
        /// Gets an enumerable over registered source transformers.
        /// </summary>
        /// <returns>Enumerable that yield return ordered transformers.</returns>
        public IEnumerable<ICodeSourceTransformer> OfSource(BuildKind buildKind)
        {
            // Build is yielded before trace, the opposite of the order TransformSource applies
            // them.
            foreach (var transformer in _build)
                yield return transformer;

            if (buildKind != BuildKind.Release)
                foreach (var transformer in _trace)
                    yield return transformer;
        }

        /// <summary>
        /// Gets converted positions.
        /// </summary>
        /// <param name="buildKind">Build kind, since trace sources are used.</param>
        /// <param name="position">Original position.</param>
        /// <returns>Converted position for <paramref name="position"/>.  Original position is returned if no text positions was not converted.</returns>
        public TextPosition ConvertPosition(BuildKind buildKind, TextPosition position)
        {
            return ConvertPosition(ToSourceGroup(buildKind), position);
        }

        /// <summary>
        /// Gets converted positions.
        /// </summary>
        /// <param name="group">Source group.</param>
        /// <param name="position">Original position.</param>
        /// <returns>Converted position for <paramref name="position"/>.  Original position is returned if no text positions was not converted.</returns>
        public TextPosition ConvertPosition(SourceGroup group, TextPosition position)
        {
            // The position maps to itself at first, so an unconverted position comes back
            // unchanged.
            var positions = new Dictionary<TextPosition, TextPosition> { [position] = position };

            ConvertPositions(group, ref positions);
            return positions.TryGetValue(position, out var convertedPosition)
                ? convertedPosition
                : position;
        }

        /// <summary>
        /// Gets converted diagnostic.
        /// </summary>
        /// <param name="buildKind">Build kind, since trace sources are used.</param>
        /// <param name="diagnostic">Original diagnostic.</param>
        /// <returns>
        /// New instance with converted text positions.  Original diagnostic is returned if no text positions was not
        /// converted.
        /// </returns>
        public Diagnostics.Diagnostic ConvertPosition(BuildKind buildKind, Diagnostics.Diagnostic diagnostic)
        {
            return ConvertPosition(ToSourceGroup(buildKind), diagnostic);
        }

        /// <summary>
        /// Gets converted diagnostic.
        /// </summary>
        /// <param name="group">Source group.</param>
        /// <param name="diagnostic">Original diagnostic.</param>
        /// <returns>
        /// New instance with converted text positions.  Original diagnostic is returned if no text positions was not
        /// converted.
        /// </returns>
        public Diagnostics.Diagnostic ConvertPosition(SourceGroup group, Diagnostics.Diagnostic diagnostic)
        {
            if (!diagnostic.HasReference)
                return diagnostic;

            var convertedPosition = ConvertPosition(group, diagnostic.Reference.Position);

            return new Diagnostics.Diagnostic(
                diagnostic.Id,
                diagnostic.Severity,
                diagnostic.Message,
                new CodeReference(diagnostic.Reference.Uri, convertedPosition),
                diagnostic.Exception
            );
        }

        /// <summary>
        /// Gets converted positions.
        /// </summary>
        /// <param name="buildKind">Build kind, since trace sources are used.</param>
        /// <param name="positions">Positions to convert.</param>
        /// <returns>Converted positions.  Original positions are returned if not convrted.</returns>
        public IEnumerable<TextPosition> ConvertPositions(BuildKind buildKind, IEnumerable<TextPosition> positions)
        {
            return ConvertPositions(ToSourceGroup(buildKind), positions);
        }

        /// <summary>
        /// Gets converted positions.
        /// </summary>
        /// <param name="group">Source group.</param>
        /// <param name="positions">Positions to convert.</param>
        /// <returns>Converted positions.  Original positions are returned if not convrted.</returns>
        public IEnumerable<TextPosition> ConvertPositions(SourceGroup group, IEnumerable<TextPosition> positions)
        {
            // Distinct is required because ToDictionary throws on duplicate keys; duplicates in
            // the input still each get a result in the original order.
            var positionsTable = positions
                .Distinct()
                .ToDictionary(p => p, p => p);

            ConvertPositions(group, ref positionsTable);

            // Enumerates positions a second time, so the input sequence is read twice.
            foreach (var position in positions)
                if (positionsTable.TryGetValue(position, out var convertedPosition))
                    yield return convertedPosition;
                else
                    yield return position;
        }

        /// <summary>
        /// Gets converted diagnostics.
        /// </summary>
        /// <param name="buildKind">Build kind, since trace sources are used.</param>
        /// <param name="diagnostics">Diagnostics to convert.</param>
        /// <returns>
        /// New instance with converted text positions.  Original diagnostic is returned if no text positions was not
        /// converted.
        /// </returns>
        public IEnumerable<Diagnostics.Diagnostic> ConvertPositions(BuildKind buildKind, IEnumerable<Diagnostics.Diagnostic> diagnostics)
        {
            return ConvertPositions(ToSourceGroup(buildKind), diagnostics);
        }

        /// <summary>
        /// Gets converted diagnostics.
        /// </summary>
        /// <param name="group">Source group.</param>
        /// <param name="diagnostics">Diagnostics to convert.</param>
        /// <returns>
        /// New instance with converted text positions.  Original diagnostic is returned if no text positions was not
        /// converted.
        /// </returns>
        public IEnumerable<Diagnostics.Diagnostic> ConvertPositions(SourceGroup group, IEnumerable<Diagnostics.Diagnostic> diagnostics)
        {
            var positionsTable = diagnostics
                .Where(d => d.HasReference)
                .Select(d => d.Reference.Position)
                .Distinct()
                .ToDictionary(p => p, p => p);

            ConvertPositions(group, ref positionsTable);

            foreach (var diagnostic in diagnostics)
            {
                if (diagnostic.HasReference &&
                    positionsTable.TryGetValue(diagnostic.Reference.Position, out var convertedPosition))
                {
                    // Diagnostics whose position converts to TextPosition.None are dropped from
                    // the output, so the result may have fewer items than the input.
                    if (convertedPosition != TextPosition.None)
                        yield return new Diagnostics.Diagnostic(
                            diagnostic.Id,
                            diagnostic.Severity,
                            diagnostic.Message,
                            new CodeReference(diagnostic.Reference.Uri, convertedPosition),
                            diagnostic.Exception
                        );
                }
                else
                    yield return diagnostic;
            }
        }

        private SourceGroup ToSourceGroup(BuildKind buildKind)
        {
            switch (buildKind)
            {
                // Only Debug and QualityAssurance map through trace transformers; every other
                // build kind uses build only.
                case BuildKind.Debug:
                case BuildKind.QualityAssurance:
                    return SourceGroup.Trace;

                default:
                    return SourceGroup.Build;
            }
        }

        /// <summary>
        /// Keys stay the original positions while values advance one transformer at a time, so
        /// after the loops each key maps to where it sits in the oldest text.
        /// </summary>
        private void ConvertPositions(SourceGroup group, ref Dictionary<TextPosition, TextPosition> positionsTable)
        {
            var primaries = positionsTable.Keys.ToArray();

            // stack is a lifo collection so reverse the enumeration so the oldest are hit first
            foreach (var transformer in _build.Reverse())
                ConvertPositions(transformer, ref primaries, ref positionsTable);

            // Trace runs after build here, undoing TransformSource, which applied trace first;
            // swapping the order would map through the wrong text.
            if (SourceGroup.Trace == group)
                foreach (var transformer in _trace.Reverse())
                    ConvertPositions(transformer, ref primaries, ref positionsTable);
        }

        private void ConvertPositions(ICodeSourceTransformer transformer, ref TextPosition[] primaries, ref Dictionary<TextPosition, TextPosition> positionsTable)
        {
            // Values are snapshotted before conversion so updating the table in the loop cannot
            // disturb the array handed to the converter.
            var secondaries = positionsTable.Values.ToArray();

            // Translate all the primaries to their corresponding secondaries
            if (transformer.PositionConverter is ITextPositionConverter converter)
            {
                var sources = converter.Convert(secondaries);

                foreach (var primary in primaries)
                {
                    var secondary = positionsTable[primary];

                    if (sources.TryGetValue(secondary, out var source))
                        positionsTable[primary] = source;
                }
            }
        }
    }
}
