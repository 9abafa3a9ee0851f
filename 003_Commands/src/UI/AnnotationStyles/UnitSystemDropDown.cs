/*
 * Drop-down of unit systems whose items are built once in the constructor from UnitSystemNamesDict
 * rather than from the enum's own values. Each entry first passes through OnAddValue so AddValue
 * handlers can filter it out.
 */
using Eto.Forms;
using Rhino;
using Rhino.UI.Annotations;
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Commands.UI.AnnotationStyles
{
  class UnitSystemDropDown : EnumDropDown<UnitSystem>
  {
    public UnitSystemDropDown()
    {
      DataStore = CreateUnitSystemDataStore();
    }

    IEnumerable<object> CreateUnitSystemDataStore()
    {
      // Get unit system strings
      var unit_system_model_strings = new UnitSystemNamesDict();

      var item_collection = new ListItemCollection();

      foreach (var unit_system in unit_system_model_strings)
      {
        // ShouldAdd starts as true, so an entry is kept unless a handler clears it.
        var add_value_args = new AddValueEventArgs<UnitSystem>(unit_system.Key, true);
        OnAddValue(add_value_args);
        bool should_add = add_value_args.ShouldAdd;
        // CustomUnits is left out even when the handlers allow it.
        if (should_add && add_value_args.Value != UnitSystem.CustomUnits)
        {
          var list_item = new ListItem()
          {
            Text = GetText != null ? GetText(unit_system.Key) : unit_system.Value,
            Key = Convert.ToString((Convert.ToInt32(unit_system.Key, CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
          };
          item_collection.Add(list_item);
        }
      }
      return item_collection;
    }
  }
}
