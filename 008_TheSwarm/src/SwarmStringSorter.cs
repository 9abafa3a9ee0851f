/*
 * Turns strings into numbers for alphabetical ordering and for placement on a circle. Each
 * character, after accents are stripped and it is upper-cased, becomes a base-27 digit: A to Z
 * give 0 to 25 and any other character gives 26, each divided by 27. StringToFactor sums these
 * digits with weights 1, 1/27, 1/729 and so on, so earlier characters dominate and the result
 * stays below 1. StringToCoordinate uses the first three digits for an angle and the fourth for a
 * radial offset.
 */
using System;
using System.Globalization;
using System.Text;

namespace TheSwarm
{
    class SwarmStringSorter
    {
        /// <summary>
        /// Ratio between the weights of successive characters, matching the 27 possible digit
        /// values.
        /// </summary>
        const double char_div = 1.0 / 27.0;

        private SwarmStringSorter() { }
        public static double StringToFactor(string s) { return StringToFactor(s, 0); }
        public static double StringToFactor(string s, int limit)
        {
            // A limit of zero or less, or one not below the length, keeps the whole string;
            // truncation happens before accents are removed.
            if ((limit > 0) && (limit < s.Length)) { s = s.Substring(0, limit); }
            s = RemoveDiacritics(s);

            double factor = 0;
            double scale = 1.0;
            int l = s.Length;

            for (int i = 0; i < l; i++)
            {
                // For "CAB" the sum is 2/27 + 0 + (1/27)/729, so it sorts just after "CA", which
                // gives 2/27.
                factor += CharFactor(s[i]) * scale;
                scale *= char_div;
            }

            return factor;
        }
        public static void StringToCoordinate(string key, out double angle, out double offset)
        {
            angle = 0;
            offset = 1;

            key = RemoveDiacritics(key);

            char ch0 = '#';
            char ch1 = '#';
            char ch2 = '#';
            char ch3 = '#';

            // Missing characters are padded with '#', which maps to the highest digit 26/27.
            if (key.Length > 0) ch0 = key[0];
            if (key.Length > 1) ch1 = key[1];
            if (key.Length > 2) ch2 = key[2];
            if (key.Length > 3) ch3 = key[3];

            double f0 = CharFactor(ch0);
            double f1 = CharFactor(ch1);
            double f2 = CharFactor(ch2);
            double f3 = CharFactor(ch3);

            double aScale = 2.0 * Math.PI;
            double bScale = 2.0 * Math.PI * char_div;
            double cScale = 2.0 * Math.PI * char_div * char_div;

            // The angle is in radians and stays below 2π. For the key "B", f0 is 1/27 and the
            // padded f1 and f2 are 26/27, so the angle is 2π(1/27 + 26/729 + 26/19683).
            angle = (f0 * aScale) + (f1 * bScale) + (f2 * cScale);
            // The offset ranges from 1 for 'A' down to 1/27 for a padded or non-letter fourth
            // character.
            offset = 1.0 - f3;
        }

        private static string RemoveDiacritics(string st)
        {
            //Remove all diacritics, but not decomposed characters.
            var std = st.Normalize(NormalizationForm.FormD);
            // FormD splits "é" into "e" plus a combining accent, and dropping non-spacing marks
            // leaves "e". Letters without a decomposition, such as 'ß', pass through unchanged and
            // then map to the highest digit.
            var ret = new StringBuilder();
            for (int i = 0; i < std.Length; i++)
            {
                if (CharUnicodeInfo.GetUnicodeCategory(std[i]) != UnicodeCategory.NonSpacingMark) ret.Append(std[i]);
            }
            return ret.ToString().Normalize(NormalizationForm.FormC);
        }

        private static double CharFactor(char c)
        {
            // Upper-casing makes the mapping case-insensitive. Digits, spaces, punctuation and
            // non-Latin letters all share the top digit, so they sort after Z.
            c = char.ToUpperInvariant(c);

            switch (c)
            {
                case 'A': return 000.0 / 27;
                case 'B': return 001.0 / 27;
                case 'C': return 002.0 / 27;
                case 'D': return 003.0 / 27;
                case 'E': return 004.0 / 27;
                case 'F': return 005.0 / 27;
                case 'G': return 006.0 / 27;
                case 'H': return 007.0 / 27;
                case 'I': return 008.0 / 27;
                case 'J': return 009.0 / 27;
                case 'K': return 010.0 / 27;
                case 'L': return 011.0 / 27;
                case 'M': return 012.0 / 27;
                case 'N': return 013.0 / 27;
                case 'O': return 014.0 / 27;
                case 'P': return 015.0 / 27;
                case 'Q': return 016.0 / 27;
                case 'R': return 017.0 / 27;
                case 'S': return 018.0 / 27;
                case 'T': return 019.0 / 27;
                case 'U': return 020.0 / 27;
                case 'V': return 021.0 / 27;
                case 'W': return 022.0 / 27;
                case 'X': return 023.0 / 27;
                case 'Y': return 024.0 / 27;
                case 'Z': return 025.0 / 27;
                default: return 026.0 / 27;
            }
        }
    }
}
