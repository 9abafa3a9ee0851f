/*
 * Compares two OptionBundle items by a string key that a caller-supplied function pulls from each
 * one, for sorting bundles.
 */
using Commands.Commands.ImportExportSettings;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using System;
using System.Collections.Generic;

namespace Commands.Commands.ImportExportSettings;

internal class BundleComparer : IComparer<OptionBundle>
{
    private Func<OptionBundle, string> Property { get; }

    private bool ToggleValue { get; set; } = true;

    public BundleComparer(Func<OptionBundle, string> property)
    {
        Property = property;
    }

    public int Compare(OptionBundle? x, OptionBundle? y)
    {
        // ToggleValue starts true, giving ascending order by key; when false, x and y swap places,
        // giving descending order.
        if (ToggleValue)
            return Property(x).CompareTo(Property(y));
        else
            return Property(y).CompareTo(Property(x));
    }
}
