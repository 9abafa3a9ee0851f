/*
 * Models one feature control frame made of a characteristic, two tolerances and three datum
 * references. ToString joins the boxed text of each non-empty part between opening and closing
 * glyphs, with vertical bars between parts. In a composite pair, the opening glyph and the mark
 * after the characteristic change to top or bottom variants. TryParsePlainText splits plain text
 * on those separators and assigns groups to sub-frames in their fixed order, filling each
 * sub-frame at most once.
 */
using static Commands.Commands.GeometricTolerance.GeometricTolerance;

namespace Commands.Commands.GeometricTolerance
{
    class ControlFrame : FrameBase
    {
        public ControlFrame()
        {
            // The sub-frames are created once and have private setters, so parsing and editing
            // change these instances in place.
            Characteristic = new CharacteristicFrame();
            PrimaryTolerance = new ToleranceFrame();
            SecondaryTolerance = new ToleranceFrame();
            PrimaryDatum = new DatumReferenceFrame();
            SecondaryDatum = new DatumReferenceFrame();
            TertiaryDatum = new DatumReferenceFrame();
        }

        /// <summary>
        /// Gets the frame's characteristic frame.
        /// </summary>
        public CharacteristicFrame Characteristic { get; private set; }

        /// <summary>
        /// Gets the frame's primary tolerance.
        /// </summary>
        public ToleranceFrame PrimaryTolerance { get; private set; }

        /// <summary>
        /// Gets the frame's secondary tolerance.
        /// </summary>
        public ToleranceFrame SecondaryTolerance { get; private set; }

        /// <summary>
        /// Gets the frame's primary datum.
        /// </summary>
        public DatumReferenceFrame PrimaryDatum { get; private set; }

        /// <summary>
        /// Gets the frame's secondary datum.
        /// </summary>
        public DatumReferenceFrame SecondaryDatum { get; private set; }

        /// <summary>
        /// Gets the frame's tertiary datum.
        /// </summary>
        public DatumReferenceFrame TertiaryDatum { get; private set; }

        /// <summary>
        /// The frame is empty only when all six parts are empty.
        /// </summary>
        public override bool IsEmpty => Characteristic.IsEmpty 
            && PrimaryTolerance.IsEmpty
            && SecondaryTolerance.IsEmpty
            && PrimaryDatum.IsEmpty
            && SecondaryDatum.IsEmpty
            && TertiaryDatum.IsEmpty;

        /// <summary>
        /// Gets a text string of the control frame.
        /// </summary>
        /// <returns>The text string with all boxing characters.</returns>
        public override string ToString()
        {
            // Null selects the non-composite rendering with ordinary braces.
            return ToString(null);
        }

        /// <summary>
        /// Returns a string of the control frame.
        /// </summary>
        /// <returns>A text string with all boxing characters.</returns>
        public string ToString(bool? isComposite)
        {
            var sb = new System.Text.StringBuilder();

            // An empty frame yields "" with no braces at all.
            if (!IsEmpty)
            {
                var sepChar = System.Convert.ToChar(BoxingSymbol.VerticalBar);
                // isSep records that something has been written which needs a vertical bar before
                // the next part.
                bool isSep = false;

                
                // get the opening symbol
                var openingChar = isComposite.HasValue 
                    ? (isComposite.Value ? System.Convert.ToChar(BoxingSymbol.EvenCompositeTopStart) : System.Convert.ToChar(BoxingSymbol.EvenCompositeLowStart)) 
                    : System.Convert.ToChar(BoxingSymbol.OpeningBrace);
                // Composite top uses EvenCompositeTopStart, composite bottom uses
                // EvenCompositeLowStart, and a plain frame uses OpeningBrace.
                sb.Append(openingChar);


                // add the characteristic frame
                string text = Characteristic.ToString(isComposite);
                if (!string.IsNullOrEmpty(text))
                {
                    sb.Append(text);
                    // add the composition control character
                   if(isComposite.HasValue)
                    {
                        // In composite mode this mid glyph takes the place of the separator after
                        // the characteristic.
                        var compChar = isComposite.Value ? System.Convert.ToChar(BoxingSymbol.EvenCompositeTopMid) : System.Convert.ToChar(BoxingSymbol.EvenCompositeLowMid);
                        sb.Append(compChar);
                    }

                    // Composite frames already have the mid glyph, so the next part gets no bar.
                    // For example, a plain frame with a characteristic and a primary datum renders
                    // as brace, characteristic, bar, datum, brace.
                    isSep = !isComposite.HasValue;
                }

                // add the primary tolerance frame
                text = PrimaryTolerance.ToString();
                // Each later part follows the same pattern: skip it if empty, otherwise write a
                // bar when needed, then the text.
                if (!string.IsNullOrEmpty(text))
                {
                    if (isSep)
                        sb.Append(sepChar);
                    sb.Append(text);
                    isSep = true;
                }

                // add the secondary tolerance frame
                text = SecondaryTolerance.ToString();
                if (!string.IsNullOrEmpty(text))
                {
                    if (isSep)
                        sb.Append(sepChar);
                    sb.Append(text);
                    isSep = true;
                }

                // add the primary datum frame
                text = PrimaryDatum.ToString();
                if (!string.IsNullOrEmpty(text))
                {
                    if (isSep)
                        sb.Append(sepChar);
                    sb.Append(text);
                    isSep = true;
                }

                // add the secondary datum frame
                text = SecondaryDatum.ToString();
                if (!string.IsNullOrEmpty(text))
                {
                    if (isSep)
                        sb.Append(sepChar);
                    sb.Append(text);
                    isSep = true;
                }

                // add the tertiary datum frame
                text = TertiaryDatum.ToString();
                if (!string.IsNullOrEmpty(text))
                {
                    if (isSep)
                        sb.Append(sepChar);
                    // The tertiary datum is the last part, so isSep is not updated.
                    sb.Append(text);
                }

                // close the control frame
                sb.Append(System.Convert.ToChar( BoxingSymbol.ClosingBrace));
            }

            return sb.ToString();
        }

        public override bool TryParsePlainText(string text)
        {
            if (string.IsNullOrEmpty(text))
                return false;

            // Splitting on the composite mid glyphs as well as bars lets composite lines parse
            // like plain ones. The view model strips braces and start glyphs before calling this.
            var separators = new char[] {
                System.Convert.ToChar( BoxingSymbol.VerticalBar), 
                System.Convert.ToChar( BoxingSymbol.EvenCompositeTopMid),
                System.Convert.ToChar( BoxingSymbol.EvenCompositeLowMid) };
            string[] groups = text.Split(separators, System.StringSplitOptions.RemoveEmptyEntries);

            // we need at least something
            if (groups.Length == 0)
                return false;

            bool ret = false;
            int lastParsed = -1;
            // At most six groups are examined, one per sub-frame; any extra groups are ignored.
            for (int i = 0; i < groups.Length && i < 6; i++)
            {
                string line = groups[i];

                // first try and parse the main frame
                if(lastParsed < 0 && Characteristic.TryParsePlainText(line))
                {
                    lastParsed = 0;
                    ret = true;
                }
                else if(lastParsed < 1 && PrimaryTolerance.TryParsePlainText(line))
                {
                    lastParsed = 1;
                    ret = true;
                }
                else if (lastParsed < 2 && SecondaryTolerance.TryParsePlainText(line))
                {
                    lastParsed = 2;
                    ret = true;
                }
                else if (lastParsed < 3 && PrimaryDatum.TryParsePlainText(line))
                {
                    lastParsed = 3;
                    ret = true;
                }
                else if (lastParsed < 4 && SecondaryDatum.TryParsePlainText(line))
                {
                    lastParsed = 4;
                    ret = true;
                }
                else if (lastParsed < 5 && TertiaryDatum.TryParsePlainText(line))
                {
                    lastParsed = 5;
                    ret = true;
                }
            }

            // True when at least one group matched some sub-frame.
            return ret;
        }
    }    
}
