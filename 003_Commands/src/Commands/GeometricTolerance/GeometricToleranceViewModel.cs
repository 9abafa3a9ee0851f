/*
 * Holds a whole geometric tolerance: two control frames, a projected tolerance zone and a datum
 * identifier. ToString renders each non-empty part on its own line, joined by CrLf. When both
 * control frames share Position, SurfaceProfile or Flatness, it passes the composite top and
 * bottom flags. TryParsePlainText splits the text on CrLf, strips boxing glyphs and whitespace
 * from each line, and offers the lines to the parts in order.
 */
using System;

using Rhino;
using Rhino.UI;

using static Commands.Commands.GeometricTolerance.GeometricTolerance;

namespace Commands.Commands.GeometricTolerance
{
    class GeometricToleranceViewModel : ViewModel
    {
        public GeometricToleranceViewModel()
        {
            // ProjectedZone can only be replaced inside this class, while DatumSymbol has a public
            // setter.
            PrimaryControlFrame = new ControlFrame();
            SecondaryControlFrame = new ControlFrame();
            ProjectedZone = new ProjectedToleranceZoneFrame();
            DatumSymbol = new DatumIdentifierFrame();
        }

        public ControlFrame PrimaryControlFrame
        {
            get; private set;
        }

        public ControlFrame SecondaryControlFrame
        {
            get; private set;
        }

        public ProjectedToleranceZoneFrame ProjectedZone
        {
            get; private set;
        }

        public DatumIdentifierFrame DatumSymbol
        {
            get; set;
        }

        /// <summary>
        /// Gets a value that determines whether we are dealing with a composite tolerance.
        /// </summary>
        public bool IsComposite
        {
            get
            {
                // These are exactly the three characteristics that CharacteristicFrame can draw
                // composite glyphs for; mixed or other pairs are not composite.
                if (PrimaryControlFrame.Characteristic.Symbol == CharacteristicSymbol.Position && SecondaryControlFrame.Characteristic.Symbol == CharacteristicSymbol.Position)
                    return true;
                if (PrimaryControlFrame.Characteristic.Symbol == CharacteristicSymbol.SurfaceProfile && SecondaryControlFrame.Characteristic.Symbol == CharacteristicSymbol.SurfaceProfile)
                    return true;
                if (PrimaryControlFrame.Characteristic.Symbol == CharacteristicSymbol.Flatness && SecondaryControlFrame.Characteristic.Symbol == CharacteristicSymbol.Flatness)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Gets a value that determines if any of the frames has content
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                // True only when all four parts are empty.
                return
                    PrimaryControlFrame.IsEmpty &&
                    SecondaryControlFrame.IsEmpty &&
                    ProjectedZone.IsEmpty &&
                    DatumSymbol.IsEmpty;
            }
        }

        /// <summary>
        /// Returns a short textual representation of the tolerance.
        /// </summary>
        public override string ToString()
        {
            var sb = new System.Text.StringBuilder();

            // Composite pairs render the primary frame with true (top) and the secondary frame
            // with false (bottom); otherwise null gives plain braces.
            if (!IsEmpty)
            {
                // Add basic control frame
                string text = PrimaryControlFrame.ToString(IsComposite ? true : default(bool?));
                if (!string.IsNullOrEmpty(text))
                    sb.Append(text);

                // add secondary control frame
                text = SecondaryControlFrame.ToString(IsComposite ? false : default(bool?));
                if (!string.IsNullOrEmpty(text))
                {
                    // CrLf is written only between non-empty parts, so the text never starts or
                    // ends with a line break.
                    if (sb.Length > 0)
                        sb.Append(GeometricTolerance.CrLf);
                    sb.Append(text);
                }

                // add projected tolerance zone
                text = ProjectedZone.ToString();
                if (!string.IsNullOrEmpty(text))
                {
                    if (sb.Length > 0)
                        sb.Append(GeometricTolerance.CrLf);
                    sb.Append(text);
                }

                // add datum symbol
                text = DatumSymbol.ToString();
                if (!string.IsNullOrEmpty(text))
                {
                    if (sb.Length > 0)
                        sb.Append(GeometricTolerance.CrLf);
                    sb.Append(text);
                }
            }

            return sb.ToString();
        }

        public bool TryParsePlainText(string text)
        {
            // Returns false only for null or empty text or when no lines remain; otherwise it
            // returns true.
            if (string.IsNullOrEmpty(text))
                return false;

            // check number of lines
            string[] lines = text.Split(new string[] { GeometricTolerance.CrLf }, System.StringSplitOptions.RemoveEmptyEntries);
            if (lines.Length == 0)
                return false;

            // clean the input string from all control pieces
            var cleanChars = new char[] {
                System.Convert.ToChar(BoxingSymbol.OpeningBrace),
                System.Convert.ToChar(BoxingSymbol.ClosingBrace),
                System.Convert.ToChar(BoxingSymbol.EvenCompositeTopStart),
                System.Convert.ToChar(BoxingSymbol.EvenCompositeLowStart),
                System.Convert.ToChar(BoxingSymbol.LetterBackwardUnderline),
                System.Convert.ToChar(BoxingSymbol.ModifierBackwardUnderline),
                System.Convert.ToChar(BoxingSymbol.PunctuationBackwardUnderline),
                System.Convert.ToChar(BoxingSymbol.NumericBackwardUnderline),
                System.Convert.ToChar(BoxingSymbol.ForthSpace)
            };

            var lastParsed = -1;

            // At most four lines are read, one per part.
            for (int i = 0; i < lines.Length && i < 4; i++)
            {
                string line = lines[i];
                // Removes whitespace and every boxing glyph except the bar and composite mid
                // glyphs, which ControlFrame still needs to split groups.
                line = FrameBase.RemoveSymbols(line, cleanChars, true);

                // A line made only of glyphs is skipped without advancing lastParsed.
                if (!string.IsNullOrEmpty(line))
                {

                // first try and parse the main control frame
                if (lastParsed < 0 && PrimaryControlFrame.TryParsePlainText(line))
                {
                    lastParsed = 0;
                }
                else
                {
                    // try and parse the secondary control frame
                    if (lastParsed < 1)
                    {
                        // check if the last line is projected tolerance zone or datum
                        if (i == lines.Length - 1)
                        {
                            var projectionToleranceZoneFrame = new ProjectedToleranceZoneFrame();
                            // Parsing into a new frame and swapping it in only on success leaves
                            // the existing zone untouched when parsing fails.
                            if (projectionToleranceZoneFrame.TryParsePlainText(line))
                            {
                                ProjectedZone = projectionToleranceZoneFrame;
                                lastParsed = 1;
                                continue;
                            }

                            var datumFrame = new DatumIdentifierFrame();
                            if (DatumSymbol.TryParsePlainText(line))
                            {
                                DatumSymbol = DatumSymbol;
                                lastParsed = 1;
                                continue;
                            }
                        }                        
                        // Any other line not yet claimed is tried as the secondary control frame.
                        if (SecondaryControlFrame.TryParsePlainText(line))
                        {
                            lastParsed = 1;
                            continue;
                        }
                    }

                    // try and parse the projection tolerance zone
                    if (lastParsed < 2 && ProjectedZone.TryParsePlainText(line))
                    {
                        lastParsed = 2;
                    }
                    // try and parse the datum identification symbol
                    else if (lastParsed < 3 && DatumSymbol.TryParsePlainText(line))
                    {
                        lastParsed = 3;
                    }
                }

                } // end if !IsNullOrEmpty[line]
            }
            

            // Returns true even when no line matched any part.
            return true;
        }
    }
}
