/*
 * Serves as the base for text transforms that rewrite source text for a build. It also maps
 * positions and diagnostics back through an optional PositionConverter. If no converter is set,
 * every Convert overload returns its input unchanged, or maps each position to itself.
 */
using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using System.Linq;

namespace Rhino.Runtime.Code.Text
{
    public abstract class TextTransformer : ITextTransformer, ITextPositionConverter
    {
        /// <summary>
        /// Subclasses write the rewritten text to xformedText and report the outcome through the
        /// returned bool.
        /// </summary>
        public abstract bool Transform(
            BuildContext context,
            ICode code,
            string text,
            out string xformedText
        );

        public ITextPositionConverter PositionConverter
        {
            get; protected set;
        }

        #region ITextPositionConverter
        /// <summary>
        /// Each Convert overload reads PositionConverter into a local once, so the null check and
        /// the call use the same instance.
        /// </summary>
        public IDictionary<TextPosition, TextPosition> Convert(IEnumerable<TextPosition> positions)
        {
            var converter = PositionConverter;
            if (converter != null)
            {
                return converter.Convert(positions);
            }
            // With no converter, each position maps to itself. Positions that are equal to each
            // other make ToDictionary throw.
            return positions.ToDictionary(p => p, p => p);
        }

        public TextPosition Convert(TextPosition position)
        {
            var converter = PositionConverter;
            if (converter != null)
            {
                return converter.Convert(position);
            }

            return position;
        }

        public IEnumerable<Diagnostic> Convert(IEnumerable<Diagnostic> diagnostics)
        {
            var converter = PositionConverter;
            if (converter != null)
            {
                return converter.Convert(diagnostics);
            }

            return diagnostics;
        }

        public Diagnostic Convert(Diagnostic diagnostic)
        {
            var converter = PositionConverter;
            if (converter != null)
            {
                return converter.Convert(diagnostic);
            }

            return diagnostic;
        }
        #endregion
    }
}
