/*
 * Exports selected meshes to an OBJ file, optionally mapping Z to Y. The user picks one or more
 * mesh objects while a "ZUp" yes/no toggle sits on the command line. Then a save dialog chooses
 * the path. The toggle's final value sets MapZtoY on the OBJ write options. Every selected
 * reference that resolves to a mesh is collected and written in a single FileObj.Write call.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Remoting.Contexts;

namespace Commands.Commands
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestExportOBJ_ZUpCommand : Command
    {
        public override string EnglishName => "TestExportOBJ_ZUpCommand";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            GetObject go = new GetObject();
            go.GeometryFilter = ObjectType.Mesh;
            var toggle = new OptionToggle(false, "no", "yes");
            go.AddOptionToggle("ZUp", ref toggle);

            // Starting at Option makes the loop run at least once. Clicking the ZUp toggle returns
            // Option and re-prompts, so the loop ends only on a selection, a cancel or another
            // result.
            GetResult rc = GetResult.Option;
            while (GetResult.Option == rc)
                rc = go.GetMultiple(1, 0);
            // Any outcome other than objects being picked, such as cancel, returns the getter's
            // own command result.
            if (GetResult.Object != rc)
                return go.CommandResult();

            Eto.Forms.SaveFileDialog saveDialog = new Eto.Forms.SaveFileDialog();
            saveDialog.FileName = "test.obj";
            if (Eto.Forms.DialogResult.Ok != saveDialog.ShowDialog(Rhino.UI.RhinoEtoApp.MainWindow))
                return Result.Cancel;

            FileObjWriteOptions options = new FileObjWriteOptions(new FileWriteOptions());
            options.MapZtoY = toggle.CurrentValue;

            ObjRef[] refs = go.Objects();
            List<Mesh> meshes = new List<Mesh>();
            foreach (ObjRef r in refs)
            {
                Mesh mesh = r.Mesh();
                // References that yield no mesh are skipped rather than failing the export.
                if (null != mesh)
                    meshes.Add(mesh);
            }

            FileObj.Write(saveDialog.FileName, meshes.ToArray(), options);
            return Result.Success;
        }
    }
}
