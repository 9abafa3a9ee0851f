using System;
using Rhino;
using Rhino.Commands;
using Rhino.Display;

namespace Commands.Commands;
static internal class ZebraSettings
{
    /// <summary>
    /// Print the current Zebra settings to the command-line
    /// </summary>
    public static void PrintSettings()
    {
        // Looks up Rhino's built-in zebra stripe analysis mode by its fixed id.
        Guid id = VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
        string mode = VisualAnalysisMode.Find(id).Name;
        RhinoApp.WriteLine("{0}", mode);
    }

    /// <summary>
    /// Toggles Zebra stripe mode on/off
    /// </summary>
    /// <param name="enabled">Zebra enabled</param>
    public static void ToggleZebra(bool enabled)
    {
        Guid id = VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
        VisualAnalysisMode zebra = VisualAnalysisMode.Find(id);
        zebra.EnableUserInterface(enabled);
        foreach (var obj in RhinoDoc.ActiveDoc.Objects)
            obj.EnableVisualAnalysisMode(zebra, enabled);
        RhinoDoc.ActiveDoc.Views.Redraw();
    }
}
