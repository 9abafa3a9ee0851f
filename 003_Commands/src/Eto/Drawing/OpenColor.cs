/*
 * Holds a fixed palette of colours as static read-only properties, grouped into families that each
 * run through numbered steps from 0 to 9, with a few extra steps in some families. Every property
 * builds its colour when it is read, so nothing is cached and there is no shared state or required
 * call order. The Flat steps are the only derived ones. Each takes the matching Gray step and
 * passes it through the SetSaturation extension, which converts to hue-saturation-brightness,
 * replaces the saturation and converts back. The nested Family enum lists the same families in the
 * same order as the property groups.
 */
namespace Eto.Drawing
{
    /// <summary>
    /// Static so that SetSaturation can be declared as an extension method on Color; callers reach
    /// the palette as OpenColor.Red5 and similar, and the enum as OpenColor.Family.
    /// </summary>
    public static class OpenColor
    {
        /// <summary>
        /// Each Flat step copies the Gray step with the same number and forces saturation to zero,
        /// so editing a Gray value also changes its Flat twin. Under the usual HSB model, zero
        /// saturation keeps only brightness, taken from the largest channel, and the three channels
        /// come out equal. For example, Gray0 has channels 0xF8, 0xF9 and 0xFA, so Flat0 becomes a
        /// neutral grey whose channels all sit at about 0xFA. Each read repeats the round trip
        /// through ColorHSB, so a caller that uses one in a loop can keep the result in a local.
        /// </summary>
        public static Color Flat0 { get { return Gray0.SetSaturation(0.0f); } }
        public static Color Flat1 { get { return Gray1.SetSaturation(0.0f); } }
        public static Color Flat2 { get { return Gray2.SetSaturation(0.0f); } }
        public static Color Flat3 { get { return Gray3.SetSaturation(0.0f); } }
        public static Color Flat4 { get { return Gray4.SetSaturation(0.0f); } }
        public static Color Flat5 { get { return Gray5.SetSaturation(0.0f); } }
        public static Color Flat6 { get { return Gray6.SetSaturation(0.0f); } }
        public static Color Flat7 { get { return Gray7.SetSaturation(0.0f); } }
        public static Color Flat8 { get { return Gray8.SetSaturation(0.0f); } }
        /// <summary>
        /// Flat9 follows the same rule from Gray9, whose largest channel is 0x29, giving an even
        /// grey at about that level.
        /// </summary>
        public static Color Flat9 { get { return Gray9.SetSaturation(0.0f); } }

        /// <summary>
        /// The Gray steps pass red, green and blue in that order, with 0xFF as the final argument
        /// in every entry. All three channels fall at each step, from 0xF8 at step 0 to 0x21 at
        /// step 9, so a higher number means a darker grey. Each step keeps blue slightly above
        /// green and green slightly above red, which is the tint the Flat steps remove.
        /// </summary>
        public static Color Gray0 { get { return Color.FromArgb(0xF8, 0xF9, 0xFA, 0xFF); } }
        public static Color Gray1 { get { return Color.FromArgb(0xF1, 0xF3, 0xF5, 0xFF); } }
        public static Color Gray2 { get { return Color.FromArgb(0xE9, 0xEC, 0xEF, 0xFF); } }
        public static Color Gray3 { get { return Color.FromArgb(0xDE, 0xE2, 0xE6, 0xFF); } }
        public static Color Gray4 { get { return Color.FromArgb(0xCE, 0xD4, 0xDA, 0xFF); } }
        public static Color Gray5 { get { return Color.FromArgb(0xAD, 0xB5, 0xBD, 0xFF); } }
        public static Color Gray6 { get { return Color.FromArgb(0x86, 0x8E, 0x96, 0xFF); } }
        public static Color Gray7 { get { return Color.FromArgb(0x49, 0x50, 0x57, 0xFF); } }
        public static Color Gray8 { get { return Color.FromArgb(0x34, 0x3A, 0x40, 0xFF); } }
        public static Color Gray9 { get { return Color.FromArgb(0x21, 0x25, 0x29, 0xFF); } }

        /// <summary>
        /// Across the families the channels mostly fall as the step number rises, so step 0 is the
        /// lightest tint. In Red, the first channel stays at 0xFF through step 5 and only the other
        /// two drop, so the early steps lighten the colour without changing its red component.
        /// </summary>
        public static Color Red0 { get { return Color.FromArgb(0xFF, 0xF5, 0xF5, 0xFF); } }
        public static Color Red1 { get { return Color.FromArgb(0xFF, 0xE3, 0xE3, 0xFF); } }
        public static Color Red2 { get { return Color.FromArgb(0xFF, 0xC9, 0xC9, 0xFF); } }
        public static Color Red3 { get { return Color.FromArgb(0xFF, 0xA8, 0xA8, 0xFF); } }
        public static Color Red4 { get { return Color.FromArgb(0xFF, 0x87, 0x87, 0xFF); } }
        public static Color Red5 { get { return Color.FromArgb(0xFF, 0x6B, 0x6B, 0xFF); } }
        public static Color Red6 { get { return Color.FromArgb(0xFA, 0x52, 0x52, 0xFF); } }
        public static Color Red7 { get { return Color.FromArgb(0xF0, 0x3E, 0x3E, 0xFF); } }
        public static Color Red8 { get { return Color.FromArgb(0xE0, 0x31, 0x31, 0xFF); } }
        public static Color Red9 { get { return Color.FromArgb(0xC9, 0x2A, 0x2A, 0xFF); } }
        /// <summary>
        /// RedX sits past step 9, and each of its channels is below Red9's: 0xA5 against 0xC9, and
        /// 0x23 against 0x2A.
        /// </summary>
        public static Color RedX { get { return Color.FromArgb(0xA5, 0x23, 0x23, 0xFF); } }

        /// <summary>
        /// Pink keeps the same 0 to 9 pattern, with its first channel held high while the other two
        /// drop.
        /// </summary>
        public static Color Pink0 { get { return Color.FromArgb(0xFF, 0xF0, 0xF6, 0xFF); } }
        public static Color Pink1 { get { return Color.FromArgb(0xFF, 0xDE, 0xEB, 0xFF); } }
        public static Color Pink2 { get { return Color.FromArgb(0xFC, 0xC2, 0xD7, 0xFF); } }
        public static Color Pink3 { get { return Color.FromArgb(0xFA, 0xA2, 0xC1, 0xFF); } }
        public static Color Pink4 { get { return Color.FromArgb(0xF7, 0x83, 0xAC, 0xFF); } }
        public static Color Pink5 { get { return Color.FromArgb(0xF0, 0x65, 0x95, 0xFF); } }
        public static Color Pink6 { get { return Color.FromArgb(0xE6, 0x49, 0x80, 0xFF); } }
        public static Color Pink7 { get { return Color.FromArgb(0xD6, 0x33, 0x6C, 0xFF); } }
        public static Color Pink8 { get { return Color.FromArgb(0xC2, 0x25, 0x5C, 0xFF); } }
        public static Color Pink9 { get { return Color.FromArgb(0xA6, 0x1E, 0x4D, 0xFF); } }

        /// <summary>
        /// PinkX stands apart from the numbered Pink steps and does not continue their sequence of
        /// values, so a caller that walks Pink0 to Pink9 will not reach it.
        /// </summary>
        public static Color PinkX { get { return Color.FromArgb(0xD0, 0x5D, 0x00, 0xFF); } }

        /// <summary>
        /// Grape, Violet and Indigo follow the same light-to-dark ordering. The higher the step,
        /// the lower the first two channels, while the third stays comparatively high.
        /// </summary>
        public static Color Grape0 { get { return Color.FromArgb(0xF8, 0xF0, 0xFC, 0xFF); } }
        public static Color Grape1 { get { return Color.FromArgb(0xF3, 0xD9, 0xFA, 0xFF); } }
        public static Color Grape2 { get { return Color.FromArgb(0xEE, 0xBE, 0xFA, 0xFF); } }
        public static Color Grape3 { get { return Color.FromArgb(0xE5, 0x99, 0xF7, 0xFF); } }
        public static Color Grape4 { get { return Color.FromArgb(0xDA, 0x77, 0xF2, 0xFF); } }
        public static Color Grape5 { get { return Color.FromArgb(0xCC, 0x5D, 0xE8, 0xFF); } }
        public static Color Grape6 { get { return Color.FromArgb(0xBE, 0x4B, 0xDB, 0xFF); } }
        public static Color Grape7 { get { return Color.FromArgb(0xAE, 0x3E, 0xC9, 0xFF); } }
        public static Color Grape8 { get { return Color.FromArgb(0x9C, 0x36, 0xB5, 0xFF); } }
        public static Color Grape9 { get { return Color.FromArgb(0x86, 0x2E, 0x9C, 0xFF); } }

        public static Color Violet0 { get { return Color.FromArgb(0xF3, 0xF0, 0xFF, 0xFF); } }
        public static Color Violet1 { get { return Color.FromArgb(0xE5, 0xDB, 0xFF, 0xFF); } }
        public static Color Violet2 { get { return Color.FromArgb(0xD0, 0xBF, 0xFF, 0xFF); } }
        public static Color Violet3 { get { return Color.FromArgb(0xB1, 0x97, 0xFC, 0xFF); } }
        public static Color Violet4 { get { return Color.FromArgb(0x97, 0x75, 0xFA, 0xFF); } }
        public static Color Violet5 { get { return Color.FromArgb(0x84, 0x5E, 0xF7, 0xFF); } }
        public static Color Violet6 { get { return Color.FromArgb(0x79, 0x50, 0xF2, 0xFF); } }
        public static Color Violet7 { get { return Color.FromArgb(0x70, 0x48, 0xE8, 0xFF); } }
        public static Color Violet8 { get { return Color.FromArgb(0x67, 0x41, 0xD9, 0xFF); } }
        public static Color Violet9 { get { return Color.FromArgb(0x5F, 0x3D, 0xC4, 0xFF); } }

        public static Color Indigo0 { get { return Color.FromArgb(0xED, 0xF2, 0xFF, 0xFF); } }
        public static Color Indigo1 { get { return Color.FromArgb(0xDB, 0xE4, 0xFF, 0xFF); } }
        public static Color Indigo2 { get { return Color.FromArgb(0xBA, 0xC8, 0xFF, 0xFF); } }
        public static Color Indigo3 { get { return Color.FromArgb(0x91, 0xA7, 0xFF, 0xFF); } }
        public static Color Indigo4 { get { return Color.FromArgb(0x74, 0x8F, 0xFC, 0xFF); } }
        public static Color Indigo5 { get { return Color.FromArgb(0x5C, 0x7C, 0xFA, 0xFF); } }
        public static Color Indigo6 { get { return Color.FromArgb(0x4C, 0x6E, 0xF5, 0xFF); } }
        public static Color Indigo7 { get { return Color.FromArgb(0x42, 0x63, 0xEB, 0xFF); } }
        public static Color Indigo8 { get { return Color.FromArgb(0x3B, 0x5B, 0xDB, 0xFF); } }
        public static Color Indigo9 { get { return Color.FromArgb(0x36, 0x4F, 0xC7, 0xFF); } }

        /// <summary>
        /// In Blue, the first two channels fall steadily from step 0 to step 9. The third stays at
        /// 0xFF for the first two steps and then drops more slowly.
        /// </summary>
        public static Color Blue0 { get { return Color.FromArgb(0xE7, 0xF5, 0xFF, 0xFF); } }
        public static Color Blue1 { get { return Color.FromArgb(0xD0, 0xEB, 0xFF, 0xFF); } }
        public static Color Blue2 { get { return Color.FromArgb(0xA5, 0xD8, 0xFF, 0xFF); } }
        public static Color Blue3 { get { return Color.FromArgb(0x74, 0xC0, 0xFC, 0xFF); } }
        public static Color Blue4 { get { return Color.FromArgb(0x4D, 0xAB, 0xF7, 0xFF); } }
        public static Color Blue5 { get { return Color.FromArgb(0x33, 0x9A, 0xF0, 0xFF); } }
        public static Color Blue6 { get { return Color.FromArgb(0x22, 0x8B, 0xE6, 0xFF); } }
        public static Color Blue7 { get { return Color.FromArgb(0x1C, 0x7E, 0xD6, 0xFF); } }
        public static Color Blue8 { get { return Color.FromArgb(0x19, 0x71, 0xC2, 0xFF); } }
        public static Color Blue9 { get { return Color.FromArgb(0x18, 0x64, 0xAB, 0xFF); } }

        /// <summary>
        /// Cyan, Teal, Green and Lime use the same numbering. Their second channel leads
        /// throughout, and the first falls fastest toward the dark end.
        /// </summary>
        public static Color Cyan0 { get { return Color.FromArgb(0xE3, 0xFA, 0xFC, 0xFF); } }
        public static Color Cyan1 { get { return Color.FromArgb(0xC5, 0xF6, 0xFA, 0xFF); } }
        public static Color Cyan2 { get { return Color.FromArgb(0x99, 0xE9, 0xF2, 0xFF); } }
        public static Color Cyan3 { get { return Color.FromArgb(0x66, 0xD9, 0xE8, 0xFF); } }
        public static Color Cyan4 { get { return Color.FromArgb(0x3B, 0xC9, 0xDB, 0xFF); } }
        public static Color Cyan5 { get { return Color.FromArgb(0x22, 0xB8, 0xCF, 0xFF); } }
        public static Color Cyan6 { get { return Color.FromArgb(0x15, 0xAA, 0xBF, 0xFF); } }
        public static Color Cyan7 { get { return Color.FromArgb(0x10, 0x98, 0xAD, 0xFF); } }
        public static Color Cyan8 { get { return Color.FromArgb(0x0C, 0x85, 0x99, 0xFF); } }
        public static Color Cyan9 { get { return Color.FromArgb(0x0B, 0x72, 0x85, 0xFF); } }

        public static Color Teal0 { get { return Color.FromArgb(0xE6, 0xFC, 0xF5, 0xFF); } }
        public static Color Teal1 { get { return Color.FromArgb(0xC3, 0xFA, 0xE8, 0xFF); } }
        public static Color Teal2 { get { return Color.FromArgb(0x96, 0xF2, 0xD7, 0xFF); } }
        public static Color Teal3 { get { return Color.FromArgb(0x63, 0xE6, 0xBE, 0xFF); } }
        public static Color Teal4 { get { return Color.FromArgb(0x38, 0xD9, 0xA9, 0xFF); } }
        public static Color Teal5 { get { return Color.FromArgb(0x20, 0xC9, 0x97, 0xFF); } }
        public static Color Teal6 { get { return Color.FromArgb(0x12, 0xB8, 0x86, 0xFF); } }
        public static Color Teal7 { get { return Color.FromArgb(0x0C, 0xA6, 0x78, 0xFF); } }
        public static Color Teal8 { get { return Color.FromArgb(0x09, 0x92, 0x68, 0xFF); } }
        public static Color Teal9 { get { return Color.FromArgb(0x08, 0x7F, 0x5B, 0xFF); } }

        public static Color Green0 { get { return Color.FromArgb(0xEB, 0xFB, 0xEE, 0xFF); } }
        public static Color Green1 { get { return Color.FromArgb(0xD3, 0xF9, 0xD8, 0xFF); } }
        public static Color Green2 { get { return Color.FromArgb(0xB2, 0xF2, 0xBB, 0xFF); } }
        public static Color Green3 { get { return Color.FromArgb(0x8C, 0xE9, 0x9A, 0xFF); } }
        public static Color Green4 { get { return Color.FromArgb(0x69, 0xDB, 0x7C, 0xFF); } }
        public static Color Green5 { get { return Color.FromArgb(0x51, 0xCF, 0x66, 0xFF); } }
        public static Color Green6 { get { return Color.FromArgb(0x40, 0xC0, 0x57, 0xFF); } }
        public static Color Green7 { get { return Color.FromArgb(0x37, 0xB2, 0x4D, 0xFF); } }
        public static Color Green8 { get { return Color.FromArgb(0x2F, 0x9E, 0x44, 0xFF); } }
        public static Color Green9 { get { return Color.FromArgb(0x2B, 0x8A, 0x3E, 0xFF); } }

        public static Color Lime0 { get { return Color.FromArgb(0xF4, 0xFC, 0xE3, 0xFF); } }
        public static Color Lime1 { get { return Color.FromArgb(0xE9, 0xFA, 0xC8, 0xFF); } }
        public static Color Lime2 { get { return Color.FromArgb(0xD8, 0xF5, 0xA2, 0xFF); } }
        public static Color Lime3 { get { return Color.FromArgb(0xC0, 0xEB, 0x75, 0xFF); } }
        public static Color Lime4 { get { return Color.FromArgb(0xA9, 0xE3, 0x4B, 0xFF); } }
        public static Color Lime5 { get { return Color.FromArgb(0x94, 0xD8, 0x2D, 0xFF); } }
        public static Color Lime6 { get { return Color.FromArgb(0x82, 0xC9, 0x1E, 0xFF); } }
        public static Color Lime7 { get { return Color.FromArgb(0x74, 0xB8, 0x16, 0xFF); } }
        public static Color Lime8 { get { return Color.FromArgb(0x66, 0xA8, 0x0F, 0xFF); } }
        public static Color Lime9 { get { return Color.FromArgb(0x5C, 0x94, 0x0D, 0xFF); } }

        /// <summary>
        /// In Yellow, the first channel stays at 0xFF through step 4 while the third drops to zero
        /// by step 7. The darker steps therefore change only through their first two channels.
        /// </summary>
        public static Color Yellow0 { get { return Color.FromArgb(0xFF, 0xF9, 0xDB, 0xFF); } }
        public static Color Yellow1 { get { return Color.FromArgb(0xFF, 0xF3, 0xBF, 0xFF); } }
        public static Color Yellow2 { get { return Color.FromArgb(0xFF, 0xEC, 0x99, 0xFF); } }
        public static Color Yellow3 { get { return Color.FromArgb(0xFF, 0xE0, 0x66, 0xFF); } }
        public static Color Yellow4 { get { return Color.FromArgb(0xFF, 0xD4, 0x3B, 0xFF); } }
        public static Color Yellow5 { get { return Color.FromArgb(0xFC, 0xC4, 0x19, 0xFF); } }
        public static Color Yellow6 { get { return Color.FromArgb(0xFA, 0xB0, 0x05, 0xFF); } }
        public static Color Yellow7 { get { return Color.FromArgb(0xF5, 0x9F, 0x00, 0xFF); } }
        public static Color Yellow8 { get { return Color.FromArgb(0xF0, 0x8C, 0x00, 0xFF); } }
        public static Color Yellow9 { get { return Color.FromArgb(0xE6, 0x77, 0x00, 0xFF); } }

        /// <summary>
        /// YellowX and YellowY extend Yellow beyond step 9, each darker than the one before: the
        /// first channel goes 0xE6, 0xD6, 0xC1 and the second goes 0x77, 0x60, 0x47, with the third
        /// at zero.
        /// </summary>
        public static Color YellowX { get { return Color.FromArgb(0xD6, 0x60, 0x00, 0xFF); } }
        public static Color YellowY { get { return Color.FromArgb(0xC1, 0x47, 0x00, 0xFF); } }

        /// <summary>
        /// Orange keeps its first channel at 0xFF through step 5 and lowers the others, matching
        /// the pattern of Red and Yellow.
        /// </summary>
        public static Color Orange0 { get { return Color.FromArgb(0xFF, 0xF4, 0xE6, 0xFF); } }
        public static Color Orange1 { get { return Color.FromArgb(0xFF, 0xE8, 0xCC, 0xFF); } }
        public static Color Orange2 { get { return Color.FromArgb(0xFF, 0xD8, 0xA8, 0xFF); } }
        public static Color Orange3 { get { return Color.FromArgb(0xFF, 0xC0, 0x78, 0xFF); } }
        public static Color Orange4 { get { return Color.FromArgb(0xFF, 0xA9, 0x4D, 0xFF); } }
        public static Color Orange5 { get { return Color.FromArgb(0xFF, 0x92, 0x2B, 0xFF); } }
        public static Color Orange6 { get { return Color.FromArgb(0xFD, 0x7E, 0x14, 0xFF); } }
        public static Color Orange7 { get { return Color.FromArgb(0xF7, 0x67, 0x07, 0xFF); } }
        public static Color Orange8 { get { return Color.FromArgb(0xE8, 0x59, 0x0C, 0xFF); } }
        public static Color Orange9 { get { return Color.FromArgb(0xD9, 0x48, 0x0F, 0xFF); } }

        /// <summary>
        /// OrangeX continues past Orange9, and every channel is lower: 0xBE against 0xD9, 0x34
        /// against 0x48, and 0x0E against 0x0F.
        /// </summary>
        public static Color OrangeX { get { return Color.FromArgb(0xBE, 0x34, 0x0E, 0xFF); } }

        /// <summary>
        /// Names the colour families in the same order as the property groups above. This code does
        /// not map a Family value to a property, so any code that turns a family and a step into a
        /// colour has to do that itself.
        /// </summary>
        public enum Family
        {
            /// <summary>
            /// Flat is pinned at -1 so that the implicit numbering starts Gray at 0 and counts up
            /// from there: Red is 1, Blue is 6 and Orange is 12. Inserting a member mid-list shifts
            /// every later value, which matters wherever these values are stored or compared as
            /// integers.
            /// </summary>
            Flat = -1,
            /// <summary>
            /// These members take consecutive values after Flat.
            /// </summary>
            Gray, Red, Pink, Grape, Violet, Indigo, Blue, Cyan, Teal,
            Green, Lime, Yellow, Orange
        }

        /// <summary>
        /// Extension method used by the Flat properties, and callable on any Color. It changes only
        /// saturation and relies on ColorHSB to carry the rest of the colour through the round
        /// trip. The value is not checked or clamped here, so the caller must pass a saturation
        /// that ColorHSB can handle.
        /// </summary>
        public static Color SetSaturation(this Color colour, float saturation)
        {
            // Converting to HSB first is what lets saturation be replaced on its own; setting RGB
            // channels directly would shift hue and brightness as well.
            var hsb = new ColorHSB(colour);
            // Zero, as the Flat properties pass, drops the hue's effect entirely. Other values
            // move the colour toward or away from grey at the same hue and brightness.
            hsb.S = saturation;
            // Returns a newly converted Color rather than altering the argument, so the palette
            // property that supplied the input keeps its own value.
            return hsb.ToColor();
        }
    }
}
