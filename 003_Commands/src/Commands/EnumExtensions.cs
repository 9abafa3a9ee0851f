/*
 * Turns ContinuityType and ConduitItems values into localized display text, passing each English
 * string with its own numeric id to Localization.LocalizeString; any value not matched falls back
 * to a localized "None".
 */
using Rhino.UI;

namespace Commands.Commands
{
    internal static class EnumExtensions
    {
        public static string ToFriendlyString(this ContinuityType type)
        {
            return type switch
            {
                ContinuityType.G0 => Localization.LocalizeString("These edges don't meet G0 tolerance:", 2815),
                ContinuityType.G1 => Localization.LocalizeString("These edges meet G0 but not G1 tolerance:", 2816),
                ContinuityType.G2 => Localization.LocalizeString("These edges meet G0 and G1 but not G2 tolerance:", 2817),
                _ => Localization.LocalizeString("None", 2818)
            };
        }

        public static string ToFriendlyString(this ConduitItems model)
        {
            // Both gets its own text here, while the conduit tests these values with HasFlag for
            // Graphs and Labels.
            return model switch
            {
                ConduitItems.Graphs => Localization.LocalizeString("Graphs", 2819),
                ConduitItems.Labels => Localization.LocalizeString("Labels", 2820),
                ConduitItems.Both => Localization.LocalizeString("Both", 2821),
                _ => Localization.LocalizeString("None", 2822)
            };
        }
    }
}
