using System;
using System.Linq;
using System.Text;

using Rhino.UI;

using static Commands.Commands.GeometricTolerance.GeometricTolerance;

namespace Commands.Commands.GeometricTolerance
{
    /// <summary>
    /// Base for the frame models. It provides the emptiness test, parsing and the shared helpers
    /// that add and remove the boxing characters.
    /// </summary>
    abstract class FrameBase : ViewModel
    {
        protected FrameBase() { }

        /// <summary>
        /// Gets a value that determines whether the tolerance frame is empty.
        /// </summary>
        public abstract bool IsEmpty { get; }

        /// <summary>
        /// Tries to parse a plain text representation of a generic tolerance frame.
        /// </summary>
        /// <param name="value">The serialized version of the tolerance frame.</param>
        /// <returns>true if the source could successfully be parsed; false if it could not.</returns>
        public abstract bool TryParsePlainText(string value);

        /// <summary>
        /// Gets the letter with the box underline decorations.
        /// </summary>
        /// <param name="ch">The letter.</param>
        /// <returns>The boxed letter.</returns>
        protected static string BoxCharacter(char ch)
        {
            // Returns null for anything that is not a letter.
            string s = null;

            if (char.IsLetter(ch))
            {
                var sb = new StringBuilder();
                // The layout is space, letter, space, then the modifier underline.
                sb.Append(System.Convert.ToChar(BoxingSymbol.ForthSpace));
                sb.Append(ch);
                sb.Append(System.Convert.ToChar(BoxingSymbol.ForthSpace));
                sb.Append(System.Convert.ToChar(BoxingSymbol.ModifierBackwardUnderline));
                s = sb.ToString();
            }

            return s;
        }

        /// <summary>
        /// Gets the boxed string.
        /// </summary>
        /// <param name="text">The string to serialize with the box decorations.</param>
        /// <returns>The string with the box decorations.</returns>
        protected static string BoxString(string text)
        {
            string s = null;

            // Returns null for null, empty or all-whitespace input.
            if (!string.IsNullOrEmpty(text))
            {
                string txt = text.Trim();

                if (!string.IsNullOrEmpty(txt))
                {
                    var sb = new StringBuilder();

                    foreach (var ch in txt)
                    {
                        sb.Append(ch);

                        char underlineChar = '\0';
                        // Each character is followed by the underline of its class. For example,
                        // "0.5" becomes 0,N,.,P,5,N. A '-' is treated as a letter. Whitespace and
                        // other symbols get no underline.
                        if (char.IsLetter(ch) || ch=='-')
                            underlineChar = System.Convert.ToChar(BoxingSymbol.LetterBackwardUnderline);
                        else if (char.IsNumber(ch))
                            underlineChar = System.Convert.ToChar(BoxingSymbol.NumericBackwardUnderline);
                        else if (char.IsPunctuation(ch))
                            underlineChar = System.Convert.ToChar(BoxingSymbol.PunctuationBackwardUnderline);

                        if (underlineChar != '\0')
                            sb.Append(underlineChar);
                    }

                    s = sb.ToString();
                }
            }

            return s;
        }

        /// <summary>
        /// Gets the unboxed string.
        /// </summary>
        /// <param name="text">The string to unbox</param>
        /// <returns>The unboxed string.</returns>
        protected static string UnboxString(string text)
        {
            string s = null;

            if (!string.IsNullOrEmpty(text))
            {
                string txt = text.Trim();

                if (!string.IsNullOrEmpty(txt))
                {
                    var sb = new StringBuilder();

                    foreach (var ch in txt)
                    {
                        // Removes every BoxingSymbol character, wherever it appears.
                        if (!IsBoxingCharacter(ch))
                            sb.Append(ch);
                    }

                    s = sb.ToString();
                }
            }

            return s;
        }

        /// <summary>
        /// Boxes any symbol by appending the modifier underline character.
        /// </summary>
        /// <typeparam name="T">The symbol type</typeparam>
        /// <param name="symbol">The symbol to serialize.</param>
        /// <returns>The boxed symbol.</returns>
        protected static string BoxSymbol<T>(T symbol)
        {
            string s = null;

            // Returns null for non-enum types. For enums, the underlying value is written as the
            // character.
            if (typeof(T).IsEnum)
            {
                var sb = new StringBuilder();
                sb.Append(System.Convert.ToChar(symbol));
                sb.Append(System.Convert.ToChar(BoxingSymbol.ModifierBackwardUnderline));
                s = sb.ToString();
            }

            return s;
        }

        /// <summary>
        /// Gets a value that determines whether a character is a boxing character.
        /// </summary>
        /// <param name="ch">The character.</param>
        /// <returns>true if the character is a boxing character; false if it is a normal character.</returns>
        static bool IsBoxingCharacter(char ch)
        {
            // None is skipped, so its value never counts as a boxing character.
            foreach (BoxingSymbol symbol in Enum.GetValues(typeof(BoxingSymbol)).Cast<BoxingSymbol>())
                if (symbol != BoxingSymbol.None)
                    if (ch == System.Convert.ToChar(symbol))
                        return true;

            return false;
        }

        /// <summary>
        /// Removes all characters in the collection from a string and returns the
        /// sanitized string, optionally without whitespace.
        /// </summary>
        /// <param name="text">The text string to clean.</param>
        /// <param name="chars">The characters to remove.</param>
        /// <returns>A sanitized string without the chars in the collection.</returns>
        public static string RemoveSymbols(string text, char[] chars, bool removeWhiteSpace)
        {
            // Text must not be null.
            var sb = new StringBuilder();

            for (int i = 0; i < text.Length; i++)
            {
                if (removeWhiteSpace && char.IsWhiteSpace(text[i]))
                    continue;

                if (!chars.Contains(text[i]))
                    sb.Append(text[i]);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Tests if a string value is a convertable number.
        /// </summary>
        /// <param name="text">The text to test.</param>
        /// <returns>true if the string is convertible; false otherwise.</returns>
        public static bool IsNumeric(string text)
        {
            bool isNumeric = false;

            if(!string.IsNullOrEmpty(text))
            {
                double d;
                // NumberStyles.Any also accepts signs, thousands separators, currency symbols,
                // parentheses and exponents.
                isNumeric = Double.TryParse(text, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, out d);
            }

            return isNumeric;
        }
    }
}
