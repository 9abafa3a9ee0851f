// Stand-in for the host's toolbar user-interface state of one document: the toolbars shown for it and the history of
// what was done to them.
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels
{
  public class UIInstance
  {
    static readonly Dictionary<uint, UIInstance> s_instances = new Dictionary<uint, UIInstance>();

    UIInstance(uint documentSerialNumber) { DocumentSerialNumber = documentSerialNumber; }

    public uint DocumentSerialNumber { get; }
    public List<ToolBarController> ShownToolBars { get; } = new List<ToolBarController>();
    /// <summary>What was done to the toolbars, oldest first.</summary>
    public List<string> History { get; } = new List<string>();

    /// <summary>The document's instance, made on first use; false when no document has the serial number.</summary>
    public static bool TryGetNewOrExistingInstance(uint documentSerialNumber, out UIInstance instance)
    {
      instance = null;
      if (RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber) == null)
        return false;
      if (!s_instances.TryGetValue(documentSerialNumber, out instance))
        s_instances[documentSerialNumber] = instance = new UIInstance(documentSerialNumber);
      return true;
    }
  }
}
