/*
 * Writes the in-memory default RUI file to default_test.rui in the user's desktop folder. It
 * returns Success without checking the result of the write.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using System.IO;
using Rhino.UI.RuiIo;
namespace Commands.Commands.Developer
{
    [CommandStyle(Style.ScriptRunner)]
    public class TestWriteToolBarFile : Command
    {
        public override string EnglishName
        {
            get { return "TestWriteToolBarFile"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var path = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "default_test.rui");

            var file = RuiDefaultRui.File;
            file.Write(path);

            return Result.Success;
        }
    }
}
