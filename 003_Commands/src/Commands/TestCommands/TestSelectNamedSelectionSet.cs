/*
 * Selects what a named selection set records through two paths that share the static Instance and
 * its SelectionSetItem. RunCommand passes the ids from the set's grip list to a native selection
 * call, with redraw suspended so the views repaint once at the end. The constructor also registers
 * ObjectSelectionHook as a named callback. When invoked, the hook turns grips on for each listed
 * object and selects the recorded grip indices. It reports a result under "success".
 * SelectionSetItem must be set before either path runs.
 */
using Commands.ViewModels;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Transparent | Style.DoNotRepeat | (Style)32)]
  public class TestSelectNamedSelectionSet : Command
  {
    /// <summary>
    /// Static and checked for null in the constructor, so the callback is registered only on first
    /// construction however many instances are built.
    /// </summary>
    private static EventHandler<NamedParametersEventArgs> g_object_selection_hook;
    public TestSelectNamedSelectionSet()
    {
      Instance = this;
      if(g_object_selection_hook == null)
      {
        g_object_selection_hook = ObjectSelectionHook;
        var name = "RHC_RhSeletObjectList";
        HostUtils.RegisterNamedCallback(name, g_object_selection_hook);
      }
    }

    public NamedSelection SelectionSetItem { get; set; }

    ///<summary>The only instance of the TestSelectNamedSelectionSet command.</summary>
    public static TestSelectNamedSelectionSet Instance { get; private set; }

    public override string EnglishName => "TestSelectNamedSelectionSet";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var selectionSet = SelectionSetItem;
      if (selectionSet == null)
        return Result.Cancel;

      // Redraw is turned off during selection and back on afterwards, and the explicit Redraw then
      // shows the new selection once.
      doc.Views.RedrawEnabled = false;
      if (selectionSet.Grips.GripList.Any())
      {
        var ids = from i in selectionSet.Grips.GripList.ToList().Distinct()
                  select i.Id;
        SelectObjectsFromGuids(doc.RuntimeSerialNumber, ids);
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();

      return Result.Success;
    }

    private void SelectObjectsFromGuids(uint documentRuntimeSerial, IEnumerable<Guid> guidList)
    {
      // The ids are packed into a native GUID array so that its const pointer can be passed to the
      // native selection function.
      var simpleArray = new SimpleArrayGuid();
      foreach (var guid in guidList)
      {
        simpleArray.Append(guid);
      }
      IntPtr pConstArray = simpleArray.ConstPointer();
      UnsafeNativeMethods.RHC_RhSeletObjectList(documentRuntimeSerial, pConstArray, false, true, true, true, true, false, false);
    }

    internal static void ObjectSelectionHook(object sender, NamedParametersEventArgs args)
    {
      try
      {
        // rc stays 0 unless a grip gets selected, and when several grips are selected only the
        // last Select result is reported.
        int rc = 0;
        // The TryGet return values are ignored, so a missing key leaves the default value, 0 or
        // false.
        args.TryGetUnsignedInt("doc", out uint doc_sn);
        var doc = RhinoDoc.FromRuntimeSerialNumber(doc_sn);
        if (doc != null)
        {
          args.TryGetBool("persistentSelect", out bool persistentSelect);
          args.TryGetBool("ignoreGripsState", out bool ignoreGripsState);
          args.TryGetBool("ignoreLayerLocking", out bool ignoreLayerLocking);
          args.TryGetBool("ignoreLayerVisibility", out bool ignoreLayerVisibility);

          args.TryGetUnsignedInt("objectId", out uint eto_selectStatus);
          // The hook reads the static command's SelectionSetItem. If Instance or SelectionSetItem
          // is null, the exception is swallowed by the empty catch and "success" is never set.
          if (Instance.SelectionSetItem.Grips.GripList.Any())
          {
            foreach (var id in (from i in Instance.SelectionSetItem.Grips.GripList.ToList().Distinct()
                                select i.Id))
            {
              // Get the RhinoObject
              var obj = doc.Objects.Find(id);
              if (obj != null)
              {
                // Set the object's GripsOn property
                obj.GripsOn = true;
                // Get the Selection Set Item's GripList objects for this object that are of interest
                var ns_grips = (from i in Instance.SelectionSetItem.Grips.GripList
                                where i.Id == id && !i.IsDeleted
                                select i).ToArray();
                // Get all this object's grips
                var grips = obj.GetGrips();
                foreach (var ns_grip in ns_grips)
                {
                  // Each recorded GripIndex indexes the array GetGrips returns for this object.
                  rc = grips[ns_grip.GripIndex].Select(true);
                }
              }
            }
          }
        }
        args.Set("success", rc);
      }
      catch (Exception)
      {
      }
    }
  }
}
