/*
 * Opens the content instance browser three times in a row, each time with a different set of
 * dialog buttons, and stops with Cancel as soon as one of the calls returns false.
 */
using System;
using Rhino;
using Rhino.Render;
using Rhino.Commands;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestContentInstanceBrowser : Command
  {
    public override string EnglishName => nameof(TestContentInstanceBrowser);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // new Guid() is Guid.Empty. Because id is passed by ref, whatever the first dialog selects
      // becomes the starting selection of the next one.
      var id = new Guid();
      // The flags are OR-ed, so both materials and textures are listed.
      var kind = RenderContentKind.Material | RenderContentKind.Texture;

      if (!Rhino.Render.RenderContent.ShowContentInstanceBrowser(doc, ref id, kind, Rhino.Render.RenderContent.ContentInstanceBrowserButtons.None))
        return Result.Cancel;
      if (!Rhino.Render.RenderContent.ShowContentInstanceBrowser(doc, ref id, kind, Rhino.Render.RenderContent.ContentInstanceBrowserButtons.Ok))
        return Result.Cancel;
      if (!Rhino.Render.RenderContent.ShowContentInstanceBrowser(doc, ref id, kind, Rhino.Render.RenderContent.ContentInstanceBrowserButtons.OkCancel))
        return Result.Cancel;

      return Result.Success;
    }
  }
}
