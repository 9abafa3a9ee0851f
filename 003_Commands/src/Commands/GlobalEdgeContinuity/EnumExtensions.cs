/*
 * Turns continuity levels and conduit display choices into localized text for the panel. Each text
 * has its own numeric localization id. Any value without its own case falls back to a localized
 * "None". The continuity texts name which tolerances an edge meets and fails.
 */
using Rhino.UI;

namespace Commands.Commands.GlobalEdgeContinuity
{
    internal static class EnumExtensions
    {
        public static string ToFriendlyString(this ContinuityType type) => type switch
        {
            ContinuityType.G0 => Localization.LocalizeString("These edges don't meet G0 tolerance:", 2815),
            ContinuityType.G1 => Localization.LocalizeString("These edges meet G0 but not G1 tolerance:", 2816),
            ContinuityType.G2 => Localization.LocalizeString("These edges meet G0 and G1 but not G2 tolerance:", 2817),
            _ => Localization.LocalizeString("None", 2818)
        };

        public static string ToFriendlyString(this ConduitItems model) => model switch
        {
            ConduitItems.Graphs => Localization.LocalizeString("Graphs", 2819),
            ConduitItems.Labels => Localization.LocalizeString("Labels", 2820),
            ConduitItems.Both => Localization.LocalizeString("Both", 2821),
            _ => Localization.LocalizeString("None", 2822)
        };
    }
}
