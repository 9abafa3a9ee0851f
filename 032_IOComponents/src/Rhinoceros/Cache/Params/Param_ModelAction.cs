/*
 * A Grasshopper parameter that holds model actions. Incoming data is converted through
 * ModelAction.Cast. CurrentActionType works out which action is in effect by checking the wiring
 * and the collected data. When the parameter is unwired, a context menu lets the user pick one
 * action, which replaces the persistent data. The standard prompt, collection and extract menu
 * entries are suppressed.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using My.Resources;

namespace IOComponents.Rhinoceros.Cache.Params
{
  /// <summary>
  /// Offers three objects, identified by their GUIDs, as autocomplete suggestions when connecting
  /// inputs.
  /// </summary>
  [ParameterAutocomplete(GH_ParameterSide.Input, "{00027467-0D24-4fa7-B178-8DC0AC5F42EC}")]
  [ParameterAutocomplete(GH_ParameterSide.Input, "{A8B97322-2D53-47cd-905E-B932C3CCD74E}")]
  [ParameterAutocomplete(GH_ParameterSide.Input, "{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")]
  public class Param_ModelAction : GH_PersistentParam<ModelAction>
  {
    #region Constructors

    public Param_ModelAction()
      : base(new GH_InstanceDescription("Model Action", "Action", "Contains a collection of model actions", "Params", "Rhino"))
    {
    }

    #endregion

    #region GH_PersistentParam

    public override Guid ComponentGuid => new Guid("{10F775D1-AEA0-4CEB-A06E-107607B7522C}");

    protected override Bitmap Icon => Res_ObjectIcons.Param_Generic_24x24;

    public override GH_Exposure Exposure => GH_Exposure.hidden;

    /// <summary>
    /// Returns null for data that ModelAction.Cast cannot convert.
    /// </summary>
    protected override ModelAction PreferredCast(object data)
    {
      return ModelAction.Cast(data);
    }

    /// <summary>
    /// Reports the effective action type, or null when it cannot be determined. An unwired, empty
    /// parameter counts as True, and an unwired parameter holding exactly one action reports that
    /// action's type.
    /// </summary>
    internal ModelAction.Type? CurrentActionType
    {
      get
      {
        switch (SourceCount)
        {
          case 0
            when VolatileData.IsEmpty: return ModelAction.Type.True;

          case 0
            when VolatileData.DataCount == 1 && VolatileData.AllData(false).FirstOrDefault() is ModelAction action:
            action.CastTo(out ModelAction.Type type);
            return type;

          // With one source, the upstream widget's text wins when it names an action: a toggle's
          // "True"/"False" or a value list's "Push". Unparseable text returns null without looking
          // at the data.
          case 1
            when GetSourceExpression(this) is string expression:
            if (Enum.TryParse(expression, out ModelAction.Type parsed))
              return parsed;
            return null;

          // Reached when the single source yields no expression; the one collected action's type
          // is used instead.
          case 1
            when VolatileData.DataCount == 1 && VolatileData.AllData(false).FirstOrDefault() is ModelAction action:
            action.CastTo(out ModelAction.Type type2);
            return type2;

          // Several sources, or several values, leave the action undetermined.
          default:
            return null;
        }
      }
    }

    #endregion

    #region Grasshopper utility

    /// <summary>
    /// Follows chains of single-source parameters back to an unwired object and reads its text.
    /// Only non-checklist value lists, buttons, toggles and panels produce text; anything else, or
    /// a parameter with several sources, gives null.
    /// </summary>
    private static string GetSourceExpression(IGH_Param param)
    {
      switch (param.SourceCount)
      {
        case 0:
          switch (param)
          {
            case GH_ValueList list
              when list.ListMode != GH_ValueListMode.CheckList:
              var item = list.FirstSelectedItem;
              // Quotes are trimmed so a value list expression "\"Bake\"" parses as Bake.
              return item?.Expression.Trim(new char[] { '"' });

            case GH_ButtonObject buton:
              return buton.ExpressionPressed;

            case GH_BooleanToggle toggle:
              // Boolean.ToString yields "True" or "False", matching the True/False enum names.
              return toggle.Value.ToString();

            case GH_Panel panel:
              return panel.UserText;
          }

          break;

        case 1:
          return GetSourceExpression(param.Sources[0]);
      }

      return null;
    }

    #endregion

    #region Grasshopper menus

    /// <summary>
    /// Offers the four concrete actions only when unwired, since a wired value would override the
    /// choice.
    /// </summary>
    protected override void Menu_AppendPromptOne(ToolStripDropDown menu)
    {
      if (SourceCount != 0)
      {
        return;
      }

      ModelAction.Type? currentType = null;
      // The current type is only read when exactly one persistent value exists; otherwise no item
      // is checked.
      if (PersistentData.DataCount == 1)
        PersistentData.FirstOrDefault()?.CastTo(out currentType);

      // False is shown as Pull. True is shown as the owning Component_ContentCache's
      // DefaultAction, or with nothing checked if the top-level object is not one.
      if (currentType == ModelAction.Type.False)
        currentType = ModelAction.Type.Pull;
      else if (currentType == ModelAction.Type.True)
        currentType = (Attributes.GetTopLevel.DocObject as Component_ContentCache)?.DefaultAction;

      Menu_AppendItem(menu, ModelAction.Type.Purge.ToString(), (s, e) => Menu_ActionClicked(ModelAction.Type.Purge),
        true, currentType == ModelAction.Type.Purge);
      Menu_AppendItem(menu, ModelAction.Type.Pull.ToString(), (s, e) => Menu_ActionClicked(ModelAction.Type.Pull),
        true, currentType == ModelAction.Type.Pull);
      Menu_AppendItem(menu, ModelAction.Type.Push.ToString(), (s, e) => Menu_ActionClicked(ModelAction.Type.Push),
        true, currentType == ModelAction.Type.Push);
      Menu_AppendItem(menu, ModelAction.Type.Bake.ToString(), (s, e) => Menu_ActionClicked(ModelAction.Type.Bake),
        true, currentType == ModelAction.Type.Bake);
    }

    /// <summary>
    /// This override and the next two are empty, which removes those standard menu entries.
    /// </summary>
    protected override void Menu_AppendPromptMore(ToolStripDropDown menu)
    {
    }

    protected override void Menu_AppendManageCollection(ToolStripDropDown menu)
    {
    }

    protected override void Menu_AppendExtractParameter(ToolStripDropDown menu)
    {
    }

    /// <summary>
    /// Both prompts cancel, so values can only be set from the action menu.
    /// </summary>
    protected override GH_GetterResult Prompt_Plural(ref List<ModelAction> values)
    {
      return GH_GetterResult.cancel;
    }

    protected override GH_GetterResult Prompt_Singular(ref ModelAction value)
    {
      return GH_GetterResult.cancel;
    }

    /// <summary>
    /// Records undo before clearing, stores the shared static instance for the chosen action, then
    /// notifies and expires so the new action is applied.
    /// </summary>
    private void Menu_ActionClicked(ModelAction.Type action)
    {
      RecordPersistentDataEvent($"Set: {action}");
      PersistentData.Clear();
      PersistentData.Append(ModelAction.Cast(action));
      OnObjectChanged(GH_ObjectEventType.PersistentData);
      ExpireSolution(true);
    }

    #endregion
  }
}
