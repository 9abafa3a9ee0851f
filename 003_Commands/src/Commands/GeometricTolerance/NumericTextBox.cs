/*
 * A masked text box for double values that uses the invariant culture, so numbers are entered and
 * shown with '.' as the decimal separator whatever the user's locale.
 */
using System.Globalization;

using Eto.Forms;

using Rhino;

namespace Commands.Commands.GeometricTolerance
{
    class NumericTextBox : NumericMaskedTextBox<double>
    {
        public NumericTextBox()
        {
            Culture = System.Globalization.CultureInfo.InvariantCulture;
        }
    }
}
