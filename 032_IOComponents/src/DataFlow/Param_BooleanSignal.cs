/*
 * Reduces all booleans reaching this parameter to one value at path {0}, which the data signal
 * component reads as its pass decision. OnVolatileDataCollected applies the chosen Expression
 * through Pass and the static counting rules, with Skip Nulls deciding whether null entries are
 * dropped or make the whole signal null. The expression and Skip Nulls are edited from the context
 * menu, where each change records undo and re-solves. Both are persisted through Write and Read,
 * which store only non-default values.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using GH_IO.Serialization;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

namespace IOComponents.DataFlow
{
  public class Param_BooleanSignal : Param_Boolean
  {
    /// <summary>
    /// The numbers are the persisted values; Passthrough and Block ignore the inputs entirely, and
    /// an unknown value makes Pass return false.
    /// </summary>
    internal enum Expression
    {
      Passthrough = 0,
      Any = 1,
      Multiple = 2,
      Several = 3,

      Half = 50,
      Majority = 51,

      Almost = 99,
      All = 100,

      Block = int.MaxValue,
    }



    public override GH_Exposure Exposure => GH_Exposure.hidden;
    public override Guid ComponentGuid => new Guid("{FC3719C3-EF01-4A5C-82E9-8E5F464582A8}");



    /// <summary>
    /// Both defaults matter to Write and Read, which omit them from the file.
    /// </summary>
    internal bool SkipNulls = true;
    internal Expression BooleanExpression = Expression.Any;

    public Param_BooleanSignal()
    {
      Name = "Boolean Signal";
      NickName = "Bool Signal";
    }



    /// <summary>
    /// Null when there is no data or when the collected signal is null, since OfType skips null
    /// entries.
    /// </summary>
    public bool? VolatileValue => VolatileData.AllData(false).OfType<GH_Boolean>().FirstOrDefault()?.Value;

    private bool Pass(IEnumerable<GH_Boolean> signals)
    {
      switch (BooleanExpression)
      {
        case Expression.Passthrough: return true;
        case Expression.Any: return Any(signals);
        case Expression.Multiple: return Multiple(signals);
        case Expression.Several: return Several(signals);
        case Expression.Half: return Half(signals);
        case Expression.Majority: return Majority(signals);
        case Expression.Almost: return Almost(signals);
        case Expression.All: return All(signals);
        case Expression.Block: return false;
        default: return false;
      }
    }

    private static bool Any(IEnumerable<GH_Boolean> values)
    {
      foreach (var value in values)
        if (value?.Value == true)
          return true;

      return false;
    }

    /// <summary>
    /// Passes on the second true; false and null entries are not counted.
    /// </summary>
    private static bool Multiple(IEnumerable<GH_Boolean> values)
    {
      var cnt = 0;
      foreach (var value in values)
        if (value != null)
        {
          if (value.Value)
            cnt++;
          
          if (cnt >= 2)
            return true;
        }

      return false;
    }

    private static bool Several(IEnumerable<GH_Boolean> values)
    {
      var cnt = 0;
      foreach (var value in values)
        if (value != null)
        {
          if (value.Value)
            cnt++;
          
          if (cnt >= 3)
            return true;
        }

      return false;
    }

    /// <summary>
    /// Nulls count against the pass, so 2 true, 1 false and 1 null gives 2 &gt;= 2 and passes; an
    /// empty sequence also passes since 0 &gt;= 0.
    /// </summary>
    private static bool Half(IEnumerable<GH_Boolean> values)
    {
      var nul = 0;
      var fal = 0;
      var tru = 0;
      foreach (var value in values)
        if (value != null)
        {
          if (value.Value)
            tru++;
          else
            fal++;
        }
        else
          nul++;

      return tru >= fal + nul;
    }

    private static bool Majority(IEnumerable<GH_Boolean> values)
    {
      var nul = 0;
      var fal = 0;
      var tru = 0;
      foreach (var value in values)
        if (value != null)
        {
          if (value.Value)
            tru++;
          else
            fal++;
        }
        else
          nul++;

      // Strictly more: 2 true against 2 others fails, 3 against 2 passes.
      return tru > fal + nul;
    }

    private static bool Almost(IEnumerable<GH_Boolean> values)
    {
      var nul = 0;
      var fal = 0;
      var tru = 0;
      foreach (var value in values)
        if (value != null)
        {
          if (value.Value)
            tru++;
          else
            fal++;
        }
        else
          nul++;

      // Needs at least one true and at most one false or null, e.g. 4 true and 1 false passes,
      // while 3 true and 2 false does not.
      return tru >= 1 && fal + nul <= 1;
    }

    private static bool All(IEnumerable<GH_Boolean> values)
    {
      var nul = 0;
      var fal = 0;
      var tru = 0;
      foreach (var value in values)
        if (value != null)
        {
          if (value.Value)
            tru++;
          else
            fal++;
        }
        else
          nul++;

      // Requiring one true makes an empty sequence fail.
      return tru >= 1 && fal == 0 && nul == 0;
    }
    protected override void OnVolatileDataCollected()
    {
      if (!VolatileData.IsEmpty)
      {
        GH_Boolean combined;
        switch (BooleanExpression)
        {
          case Expression.Passthrough:
            combined = new GH_Boolean(true);
            break;

          case Expression.Block:
            combined = new GH_Boolean(false);
            break;

          default:
            // With Skip Nulls off, a single null among the collected items makes the combined
            // value null instead of evaluating the rule.
            if (SkipNulls || !VolatileData.AllData(false).Any(x => x == null))
              combined = new GH_Boolean(Pass(VolatileData.AllData(SkipNulls).OfType<GH_Boolean>()));
            else
              combined = null;

            break;
        }

        // The collected items are replaced by the single combined value, so downstream code sees
        // only one item.
        VolatileData.Clear();

        if (SkipNulls && combined == null)
          combined = new GH_Boolean(false);

        // Path {0}, index 0 is added even when combined is null, giving a null signal.
        AddVolatileData(new GH_Path(0), 0, combined);
      }

      base.OnVolatileDataCollected();
    }



    public override GH_StateTagList StateTags
    {
      get
      {
        var list = base.StateTags;

        string expression;
        switch (BooleanExpression)
        {
          case Expression.Passthrough: expression = "True"; break;
          case Expression.Block: expression = "False"; break;
          // Other modes show as the mode name applied to x, e.g. Majority(x).
          default: expression = $"{BooleanExpression}(x)"; break;
        }

        list.Add(new GH_StateTag_Expression(expression));

        return list;
      }
    }

    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);

      // Data-shaping items are removed since the value is collapsed to one item anyway; items not
      // present are skipped by Menu_RemoveItems.
      Menu_RemoveItems(menu, "Principal", "Simplify", "Graft", "Flatten", "Reverse");

      var menuExp = Menu_AppendItem(menu, "Expression", null, My.Resources.Res_ContextMenu.Modifier_Expression_16x16);
      Menu_MoveItem(menuExp, "Invert");
      Menu_AppendItem(menuExp.DropDown, Expression.Passthrough, "Supply data immediately to the output parameters");
      Menu_AppendItem(menuExp.DropDown, Expression.Any, "Supply data to the output parameters when one or more conditions are meet");
      Menu_AppendItem(menuExp.DropDown, Expression.Multiple, "Supply data to the output parameters when more than one condition is meet");
      Menu_AppendItem(menuExp.DropDown, Expression.Several, "Supply data to the output parameters when more than two conditions are meet");
      Menu_AppendItem(menuExp.DropDown, Expression.Half, "Supply data to the output parameters when at least half of the conditions are meet");
      Menu_AppendItem(menuExp.DropDown, Expression.Majority, "Supply data to the output parameters when the majority of the conditions are meet");
      Menu_AppendItem(menuExp.DropDown, Expression.Almost, "Supply data to the output parameters when at least all but one of the conditions are meet");
      Menu_AppendItem(menuExp.DropDown, Expression.All, "Supply data to the output parameters when all the conditions are meet");
      Menu_AppendItem(menuExp.DropDown, Expression.Block, "Never supply data to the output parameters");

      Menu_AppendSeparator(menuExp.DropDown);
      Menu_AppendItem(menuExp.DropDown, "Skip Nulls",
        (s, e) => NullsClicked(),
        null, true, SkipNulls).ToolTipText = "Ignore nulls on this parameter";
    }

    private static void Menu_RemoveItems(ToolStripDropDown menu, params string[] texts)
    {
      foreach (var text in texts)
      {
        // Matching is by exact item text, first match only.
        var item = menu.Items.Cast<ToolStripItem>().FirstOrDefault(x => x.Text == text);
        if (item != null)
          menu.Items.Remove(item);
      }
    }

    private ToolStripItem Menu_AppendItem(ToolStripDropDown menu, Expression expression, string tooltip)
    {
      var item = Menu_AppendItem(menu, expression.ToString(),
        (s, e) => ExpressionClicked(expression),
        null, true, BooleanExpression == expression);

      item.ToolTipText = tooltip;

      return item;
    }

    private void NullsClicked()
    {
      // The undo record is taken before the toggle so undoing restores the previous setting.
      RecordUndoEvent($"Ignore null conditions change");

      SkipNulls = !SkipNulls;
      ExpireSolution(true);
    }

    private void ExpressionClicked(Expression expression)
    {
      // Reselecting the current mode does nothing, avoiding an undo record and a re-solve.
      if (BooleanExpression == expression)
        return;

      RecordUndoEvent($"Mode change");

      BooleanExpression = expression;
      ExpireSolution(true);
    }



    public override bool Write(GH_IWriter writer)
    {
      // Only values that differ from the field defaults are written; Read restores the defaults
      // when a key is absent.
      if (!SkipNulls)
        writer.SetBoolean("SkipNulls", SkipNulls);

      if (BooleanExpression != Expression.Any)
        writer.SetInt32("BooleanExpression", (int) BooleanExpression);

      return base.Write(writer);
    }

    public override bool Read(GH_IReader reader)
    {
      // If the key is missing TryGetBoolean fails and SkipNulls becomes true; otherwise it takes
      // the stored value.
      SkipNulls = !reader.TryGetBoolean("SkipNulls", ref SkipNulls) || SkipNulls;
      var be = (int) Expression.Any;
      // A missing key falls back to Any, matching the omission in Write.
      BooleanExpression = (Expression) (reader.TryGetInt32("BooleanExpression", ref be) ? be : (int) Expression.Any);

      return base.Read(reader);
    }
  }
}
