/*
 * Opens the direction analysis as a dockable panel instead of a modal dialog. Each run first
 * checks for an active view, then registers the DirectionAnalysisPanel type as a per-document
 * panel and opens it by its PanelId. The command returns Success as soon as the panel is asked to
 * open, without waiting on it.
 */
using Commands.UI.DirectionAnalysis;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class DirectionAnalysisTestCommand : Command
    {
        public DirectionAnalysisTestCommand()
        {
            TheCommand = this;
        }

        /// <summary>The only instance of the DirectionAnalysisTestCommand command.</summary>
        public static DirectionAnalysisTestCommand TheCommand { get; private set; }

        public override string EnglishName => "DirectionAnalysisTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Need an active (a.k.a as last-used-or-selected) view
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;

            // Registration runs on every invocation, before OpenPanel, so the panel type is known
            // when it is opened by id.
            Panels.RegisterPanel(PlugIn, typeof(DirectionAnalysisPanel), "Direction Analysis", (System.Reflection.Assembly)null, null, PanelType.PerDoc);
            Panels.OpenPanel(DirectionAnalysisPanel.PanelId);

            // Success means the open request was issued, not that any analysis ran.
            return Result.Success;
        }
    }
}
