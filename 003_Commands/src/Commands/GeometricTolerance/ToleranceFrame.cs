using System;

using static Commands.Commands.GeometricTolerance.GeometricTolerance;

namespace Commands.Commands.GeometricTolerance
{
    /// <summary>
    /// One tolerance cell: an optional diameter, a value and an optional material condition.
    /// </summary>
    class ToleranceFrame : FrameBase
    {
        private DiameterSymbol m_diameter;
        private string m_tolerance;
        private ConditionSymbol m_condition;

        /// <summary>
        /// Gets or sets the diameter symbol.
        /// </summary>
        public DiameterSymbol Diameter
        {
            get => m_diameter; 
            set => SetProperty(value, ref m_diameter);
        }

        /// <summary>
        /// Gets or sets the tolerance value.
        /// </summary>
        public string Tolerance
        {
            get => m_tolerance; 
            set
            {
                // The value is stored trimmed, so "0.5 " and "0.5" compare equal in SetProperty.
                var val = value.Trim();
                SetProperty(val, ref m_tolerance);
            }
        }

        /// <summary>
        /// Gets or sets the tolerance condition
        /// </summary>
        public ConditionSymbol Condition
        {
            get => m_condition; 
            set => SetProperty(value, ref m_condition);
        }

        /// <summary>
        /// Whitespace-only values never get here untrimmed, because the setter trims them first.
        /// </summary>
        public override bool IsEmpty => Diameter == DiameterSymbol.None
            && string.IsNullOrEmpty(Tolerance)
            && Condition == ConditionSymbol.None;

        /// <summary>
        /// Gets a text string of the tolerance frame.
        /// </summary>
        /// <returns>The text string with all boxing characters.</returns>
        public override string ToString()
        {
            var sb = new System.Text.StringBuilder();

            if (!IsEmpty)
            {
                // add the diameter symbol if any
                if (Diameter != DiameterSymbol.None)
                {
                    // The diameter glyph is written as its enum value, followed by a letter
                    // underline.
                    sb.Append(System.Convert.ToChar(Diameter));
                    sb.Append(System.Convert.ToChar(BoxingSymbol.LetterBackwardUnderline));
                }

                // add the tolerance value
                string text = BoxString(Tolerance);
                if (!string.IsNullOrEmpty(text))
                    sb.Append(text);

                // add the material condition if any
                if (Condition != ConditionSymbol.None)
                {
                    text = BoxSymbol(Condition);
                    if (!string.IsNullOrEmpty(text))
                        sb.Append(text);
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Strips a diameter and then a condition symbol, and treats what remains as the value. A
        /// condition on its own does not make the parse succeed.
        /// </summary>
        public override bool TryParsePlainText(string text)
        {
            var isPlain = false;

            if (string.IsNullOrEmpty(text))
                return isPlain;

            var diam = DiameterSymbol.None;
            var tol = string.Empty;
            var mc = ConditionSymbol.None;

            // parse the diameter
            var ds = DiameterSymbolFromString(text);
            if (ds != DiameterSymbol.None)
            {
                isPlain = true;
                diam = ds;
                // Every occurrence of the diameter character is removed before the condition is
                // looked for.
                text = RemoveSymbols(text, new char[] { System.Convert.ToChar(ds) }, false);
            }

            // parse the condition modifier
            var cm = ConditionSymbolFromString(text);
            if(cm != ConditionSymbol.None)
            {
                mc = cm;
                text = RemoveSymbols(text, new char[] { System.Convert.ToChar(cm) }, false);
            }

            // parse the tolerance value if any
            if (!string.IsNullOrEmpty(text) && IsNumeric(text))
            {
                isPlain = true;
                tol = text;
            }

            // All three fields are overwritten together, and only on success. A missing part is
            // reset to None or empty.
            if (isPlain)
            {
                Diameter = diam;
                Tolerance = tol;
                Condition = mc;
            }

            return isPlain;
        }
    }
}
