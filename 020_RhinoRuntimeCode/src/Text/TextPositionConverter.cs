using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Provides a mechanism for converting <see cref="TextPosition"/> information offline (from the executed code).
  /// </summary>
  public abstract class TextPositionConverter : ITextPositionConverter
  {
    /// <summary>
    /// Converts a collection of <see cref="TextPosition"/> instances in the context of the instance.
    /// </summary>
    /// <param name="positions">The collection to convert.</param>
    /// <returns>Dictionary of position conversions, where key represents the original and value is the converted position.</returns>
    public abstract IDictionary<TextPosition, TextPosition> Convert(IEnumerable<TextPosition> positions);

    /// <summary>
    /// Converts a <see cref="TextPosition"/> in the context of the instance.
    /// </summary>
    /// <param name="position">The <see cref="TextPosition"/> to convert.</param>
    /// <returns>The converted <see cref="TextPosition"/> based on the implemention in this instance.</returns>
    public abstract TextPosition Convert(TextPosition position);

    /// <summary>
    /// Converts a collection of <see cref="Diagnostic"/> instances in the context of the instance.
    /// </summary>
    /// <param name="diagnostics">The collection of <see cref="Diagnostic"/> instances containing <see cref="TextPosition"/> objects to convert.</param>
    /// <returns>The collection of converted <see cref="Diagnostic"/> instances based on the implemention in this instance.</returns>
    public virtual IEnumerable<Diagnostic> Convert(IEnumerable<Diagnostic> diagnostics)
    {
      // The input is enumerated here and again in the loop below, so it must yield the same items
      // both times. Distinct is required because ToDictionary throws on duplicate keys, and it
      // also means each position is converted only once. The identity mapping lets
      // ConvertPositions overwrite just the values. Being an iterator, none of this runs until the
      // result is enumerated.
      var positionsTable = diagnostics.Where(d => d.HasReference).Select(d => d.Reference.Position).Distinct().ToDictionary(p => p, p => p);
      ConvertPositions(ref positionsTable);

      foreach (var diag in diagnostics)
      {   // Performance hack!
        // A referenced diagnostic whose position was not converted is still rebuilt with its
        // original position.
        if (diag.HasReference && positionsTable.TryGetValue(diag.Reference.Position, out var position))
        {
          if (position == TextPosition.None)
          {   // Here because this is for an imported reference file, which is not relevant to the conversion.
            continue;
          }
          yield return new Diagnostic(diag.Id, diag.Severity, diag.Message, new CodeReference(diag.Reference.Uri, position));
        }
        else
        {
          yield return diag;
        }
      }
    }
    /// <summary>
    /// Converts a collection of <see cref="Diagnostic"/> instances in the context of the instance.
    /// </summary>
    /// <param name="diagnostic">The <see cref="Diagnostic"/> instance to convert.</param>
    /// <returns>The converted <see cref="Diagnostic"/> instance based on the implemention in this instance.</returns>
    public virtual Diagnostic Convert(Diagnostic diagnostic)
    {
      if (!diagnostic.HasReference)
        return diagnostic;

      // Unlike the collection overload, a position converted to None is not filtered out here.
      var position = Convert(diagnostic.Reference.Position);
      return new Diagnostic(diagnostic.Id, diagnostic.Severity, diagnostic.Message, new CodeReference(diagnostic.Reference.Uri, position));
    }


    /// <summary>
    /// Updates the positions contained in <paramref name="positionsTable"/> as long as there are valid translations 
    /// determined in <see cref="Convert(IEnumerable{TextPosition})"/>.
    /// </summary>
    /// <param name="positionsTable"></param>
    protected void ConvertPositions(ref Dictionary<TextPosition, TextPosition> positionsTable)
    {
      // The keys are copied first because assigning through the indexer while enumerating Keys
      // throws in .NET Framework.
      var originalPositions = positionsTable.Keys.ToArray();
      // The lookup is keyed by the current values. Positions missing from the result keep their
      // old value.
      var lookups = Convert(positionsTable.Values);
      foreach (var original in originalPositions)
      {
        var valuePosition = positionsTable[original];

        if (lookups.TryGetValue(valuePosition, out var converted))
        {
          positionsTable[original] = converted;
        }
      }
    }
  }
}
