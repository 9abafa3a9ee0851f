/*
 * Paints the signature help by pulling a tuple of items, active signature index and active
 * parameter index from the owner's function on every paint, so the owner's changes appear after
 * Invalidate. The first line reads "(n of m) name(" followed by the parameters separated by
 * commas, with the active one in bold, and then ") ". The second line holds the signature's
 * description. A third line shows the active parameter's title in bold, followed by its
 * documentation.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using Ed.Common;
using Eto.Drawing;
using Eto.Forms;

namespace Ed.Eto.forms
{
    internal class SignatureHelpDrawable : Drawable
    {
        /// <summary>
        /// Returns the item list, the active signature index and the active parameter index, in
        /// that order.
        /// </summary>
        Func<(ObservableCollection<SignatureHelpItem>, int, int)> getSigDataFunc;
        Action<int, int> setClientSize;

        public SignatureHelpDrawable(Func<(ObservableCollection<SignatureHelpItem>, int, int)> getSigDataFunc, Action<int, int> setClientSize) : base()
        {
            this.getSigDataFunc = getSigDataFunc;
            this.setClientSize = setClientSize;
            // Initial size of 100 by 20 until a layout resizes it.
            this.ClientSize = new Size(100, 20);
            this.setClientSize = setClientSize;

        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Both fonts are rebuilt at size 12 on every paint, with the bold one sharing the
            // regular font's family.
            var fnt_regular = new Font(SystemFont.Default, 12);
            var fnt_bold_param = new Font(fnt_regular.Family, 12, FontStyle.Bold);

            var ft_signature_space = new FormattedText
            {
                Font = fnt_regular,
                Text = " "
            };
            var ft_signature_open_paren = new FormattedText
            {
                Font = fnt_regular,
                Text = "("
            };
            var ft_signature_close_paren = new FormattedText
            {
                Font = fnt_regular,
                Text = ") "
            };

            float top = 2;

            var sigData = getSigDataFunc();
            var signatureHelpItems = sigData.Item1;
            var activeSignature = sigData.Item2;
            var activeParamIndex = sigData.Item3;
            // The list must be non-empty and activeSignature must be a valid index, or the indexer
            // throws.
            var activeSignatureHelpItem = signatureHelpItems[activeSignature];

            // E.g. the first of three signatures gives "(1 of 3) ".
            string sigDisplay = string.Format("({0} of {1}) ", activeSignature + 1, signatureHelpItems.Count);
            // The method name is the label up to its first "("; the label must contain "(", or
            // IndexOf returns -1 and Substring throws.
            string methodName = activeSignatureHelpItem.label.Substring(0, activeSignatureHelpItem.label.IndexOf("("));
            // write the signature
            var pf_sig = new FormattedText
            {
                Font = fnt_regular,
                Text = sigDisplay + methodName + "("
            };

            var pf_sigDescription = new FormattedText
            {
                Font = fnt_regular,
                Text = activeSignatureHelpItem.description
            };
            float left = 2;
            e.Graphics.DrawText(pf_sig, new PointF(left, top));
            // Advancing left by each measured width keeps the pieces on one line.
            left += pf_sig.Measure().Width;

            var idx = 0;
            // Only the first parameter has no leading comma, e.g. "(1 of 2) Foo(" then "a", ", b"
            // and ") ".
            foreach (var param in activeSignatureHelpItem.parameters)
            {
                var pf = new FormattedText
                {
                    Font = idx == activeParamIndex ? fnt_bold_param : fnt_regular,
                    Text = (idx == 0 ? "" : ", ") + param.label
                };
                e.Graphics.DrawText(pf, new PointF(left, top));
                left += pf.Measure().Width;
                idx++;
            }
            e.Graphics.DrawText(ft_signature_close_paren, new PointF(left, top));
            var width = ft_signature_close_paren.Measure().Width;
            // Returns to the left margin and moves down one line height plus a 2-pixel gap.
            left = 2;
            top += pf_sig.Measure().Height + 2;
            // write the method description
            e.Graphics.DrawText(pf_sigDescription, new PointF(left, top));
            top += pf_sig.Measure().Height + 2;

            // write the active parameter description

            if (activeSignatureHelpItem.parameters.Count > 0)
            {
                // just if the selected signature is found in the range of parameter collections - it might be out of range
                // if the method is a user defined method, and the undefined method was detected (i.e. params weren't recorded for it.)
                Func<string, string> parameterTitlePrep = (lbl) =>
                {
                    // Splits the label on spaces; exactly two words gives the second, e.g. "int
                    // count" becomes "count", while any other count gives the first word.
                    var words = lbl.Split(' ');

                    return words.Length != 2 ? words[0] : words[1];
                };
                Func<string, string> parameterDescriptionPrep = (doc) =>
                {
                    // Documentation is passed through unchanged.
                    return doc;
                };
                // Clamps to the last parameter, so an index beyond the end shows it, e.g. 2
                // parameters and index 5 gives 1.
                var paramIndex = Math.Min(activeParamIndex, activeSignatureHelpItem.parameters.Count - 1);
                var pf_activeParamTitle = new FormattedText
                {
                    Font = fnt_bold_param,
                    Text = parameterTitlePrep(activeSignatureHelpItem.parameters[paramIndex].label)
                };
                e.Graphics.DrawText(pf_activeParamTitle, new PointF(left, top));

                // The documentation is drawn on the same line, right after the title.
                left += pf_activeParamTitle.Measure().Width;

                var pf_activeParamDescription = new FormattedText
                {
                    Font = fnt_regular,
                    Text = parameterDescriptionPrep(activeSignatureHelpItem.parameters[paramIndex].documentation)
                };
                e.Graphics.DrawText(pf_activeParamDescription, new PointF(left, top));
            }
        }
    }
}
