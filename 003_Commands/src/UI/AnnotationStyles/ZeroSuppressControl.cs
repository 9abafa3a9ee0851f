/*
 * A dropdown of DimensionStyle.ZeroSuppression values that shows a localized label for each value
 * and keeps the enum's own order instead of sorting.
 */
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;
using System.Collections.Generic;

namespace Commands.UI.AnnotationStyles
{
  class ZeroSuppressControl : EnumDropDown<DimensionStyle.ZeroSuppression>
  {
    public ZeroSuppressControl()
    {
      // The GetText lambda captures this dictionary, so it lives as long as the control. Besides
      // the single values, it has a combined feet-and-inches entry built with a bitwise OR. Any
      // value the dropdown asks about that is not a key makes the indexer throw
      // KeyNotFoundException.
      var zero_suppress_labels = new Dictionary<DimensionStyle.ZeroSuppression, string>
      {
        {DimensionStyle.ZeroSuppression.None, Localization.LocalizeString("No zero suppression", 449)},
        {DimensionStyle.ZeroSuppression.SuppressLeadingZeros, Localization.LocalizeString("Suppress leading zeros", 450)},
        {DimensionStyle.ZeroSuppression.SuppressTrailingZeros, Localization.LocalizeString("Suppress trailing zeros", 584)},
        {DimensionStyle.ZeroSuppression.SuppressLeadingAndTrailingZeros, Localization.LocalizeString("Suppress leading and trailing zeros", 585)},
        {DimensionStyle.ZeroSuppression.SuppressZeroFeet, Localization.LocalizeString("Suppress zero feet", 586)},
        {DimensionStyle.ZeroSuppression.SuppressZeroInches, Localization.LocalizeString("Suppress zero inches", 587)},
        {DimensionStyle.ZeroSuppression.SuppressZeroFeet|DimensionStyle.ZeroSuppression.SuppressZeroInches, Localization.LocalizeString("Suppress zero feet and zero inches", 588)},
      };
      GetText = v => zero_suppress_labels[v];
      SortAlphabetically = false;
    }
  }
}
