/*
 * Holds the single characteristic symbol of a control frame and converts it to and from its boxed
 * text form. ToString writes the symbol followed by underline marks, or, when the frame is one
 * half of a composite pair, a top or bottom composite glyph instead. TryParsePlainText changes
 * Symbol only when a characteristic is recognized in the text. Changes go through the base
 * ViewModel's SetProperty.
 */
using System;
using System.Text;
using Rhino.PlugIns;
using Rhino.UI;

using static Commands.Commands.GeometricTolerance.GeometricTolerance;

namespace Commands.Commands.GeometricTolerance
{ 
    class CharacteristicFrame : FrameBase
    { 
        CharacteristicSymbol m_symbol;

        /// <summary>
        /// Gets or sets the type of characteristic.
        /// </summary>
        public CharacteristicSymbol Symbol
        {
            get => m_symbol;
            set => SetProperty(value, ref m_symbol);
        }

        /// <summary>
        /// A frame holding None counts as empty and renders as an empty string.
        /// </summary>
        public override bool IsEmpty => Symbol == CharacteristicSymbol.None;

        /// <summary>
        /// Gets a text string of the characteristic frame.
        /// </summary>
        /// <returns>The text string with all boxing characters.</returns>
        public override string ToString()
        {
            // The cast selects the bool? overload; null means the frame is not part of a composite
            // pair.
            return ToString((bool?)null);
        }

        /// <summary>
        /// Returns a string of the characteristic frame.
        /// </summary>
        /// <returns>A text string with all boxing characters.</returns>
        public string ToString(bool? isComposite)
        {            
            var sb = new StringBuilder();

            // An empty frame yields "" whatever the composite flag is.
            if (!IsEmpty)
            {
                // In composite mode only the composite glyph is written. For characteristics other
                // than Position, SurfaceProfile and Flatness, CompositeSymbol returns "", so
                // nothing is appended.
                if (isComposite.HasValue)
                {
                    string text = CompositeSymbol(isComposite.Value);
                    if (!string.IsNullOrEmpty(text))
                        sb.Append(text);
                }
                else
                {
                    // BoxSymbol writes the symbol character plus a modifier underline; a letter
                    // underline is added after it.
                    string text = BoxSymbol(Symbol);
                    if (!string.IsNullOrEmpty(text))
                    {
                        sb.Append(text);
                        sb.Append(System.Convert.ToChar(BoxingSymbol.LetterBackwardUnderline));
                    }
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Returns false and leaves Symbol unchanged for null or empty text, or when no
        /// characteristic is found.
        /// </summary>
        public override bool TryParsePlainText(string text)
        {
            var b = false;
            
            if(!string.IsNullOrEmpty(text))
            {
                // get the symbol
                var s = CharacteristicSymbolFromString(text);
                // None is the no-match result, so text can never set the frame back to None.
                if(s != CharacteristicSymbol.None)
                {
                    b = true;
                    Symbol = s;
                }
            }

            return b;
        }

        /// <summary>
        /// Gets the appropriate composite control symbol pattern.
        /// </summary>
        /// <param name="isTop">true pattern is top or low.</param>
        /// <returns>The composite control symbol.</returns>
        string CompositeSymbol(bool isTop)
        {
            var sb = new StringBuilder();
            // Only the three composite-capable characteristics produce a glyph; any other symbol
            // returns an empty string.
            switch(Symbol)
            {
                case CharacteristicSymbol.Position:
                    if (isTop)
                        sb.Append(System.Convert.ToChar(BoxingSymbol.CompositePositionTop));
                    else
                        sb.Append(System.Convert.ToChar(BoxingSymbol.CompositePositionBottom));
                    break;

                case CharacteristicSymbol.SurfaceProfile:
                    if (isTop)
                        sb.Append(System.Convert.ToChar(BoxingSymbol.CompositeProfileTop));
                    else
                        sb.Append(System.Convert.ToChar(BoxingSymbol.CompositeProfileBottom));
                    break;

                case CharacteristicSymbol.Flatness:
                    if(isTop)
                        sb.Append(System.Convert.ToChar(BoxingSymbol.StackedFlatnessTop));
                    else
                        sb.Append(System.Convert.ToChar(BoxingSymbol.StackedFlatnessBottom));
                    break;
            }

            return sb.ToString();
        }
    }

}
