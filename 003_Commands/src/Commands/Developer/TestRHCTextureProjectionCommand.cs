/*
 * Provides three test commands that each pick one brep, extrusion or mesh and inspect or change
 * its texture setup. The first prints the projection mode of every texture on the object's
 * material. The second fills the cached texture coordinates of each render mesh from the material
 * and prints, per texture, the coordinate count and mapping id. The third copies the selected
 * geometry to a new object and times repeated assignments of mapping channel 1 on that copy. Each
 * command class stores its most recently constructed instance in a static field that its Instance
 * property returns.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Render;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestRHCTextureProjectionCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Written only by the constructor, so Instance stays null until the command object has been
    /// created.
    /// </summary>
    static TestRHCTextureProjectionCommand _instance;
    public TestRHCTextureProjectionCommand() { _instance = this; }
    public static TestRHCTextureProjectionCommand Instance => _instance;
    public override string EnglishName => "TestRHCTextureProjection";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef objref = null;
      using (GetObject go = new GetObject())
      {
        go.SetCommandPrompt("Select object");
        // Only breps, extrusions and meshes can be picked; cancelling or any other result ends the
        // command with the getter's own result.
        go.GeometryFilter = ObjectType.Brep | ObjectType.Extrusion | ObjectType.Mesh;
        if (go.Get() != GetResult.Object)
          return go.CommandResult();

        objref = go.Object(0);
      }
      // The object is looked up again by id; if it is no longer found, nothing is printed and the
      // command still succeeds.
      var rhino_object = doc.Objects.FindId(objref.ObjectId);
      if (rhino_object != null)
      {
        var mat = rhino_object.GetMaterial(true);
        if (mat != null)
        {
          foreach (var tex in mat.GetTextures())
          {
            if (tex != null)
            {
              // Only the projection mode is printed; the two WCS flags are read but not printed.
              var my_mode = tex.ProjectionMode;
              bool wcsProjected = tex.WcsProjected;
              bool wcsBoxProjected = tex.WcsBoxProjected;
              RhinoApp.WriteLine("Projection mode is " + my_mode.ToString());
            }
          }
        }
      }


      // The texture is local and never attached to a material or object, so these assignments
      // change no document state; its final mode is WCS.
      Texture t = new Texture();
      t.ProjectionMode = TextureProjectionModes.WCS;
      t.ProjectionMode = TextureProjectionModes.Object;
      t.ProjectionMode = TextureProjectionModes.WCSBox;
      t.ProjectionMode = TextureProjectionModes.WCS;

      return Result.Success;
    }
  }
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestRHCMeshCachedTCsCommand : Rhino.Commands.Command
  {
    static TestRHCMeshCachedTCsCommand _instance;
    public TestRHCMeshCachedTCsCommand()
    {
      _instance = this;
    }

    ///<summary>The only instance of the TestRHCMeshCachedTCs command.</summary>
    public static TestRHCMeshCachedTCsCommand Instance => _instance;

    public override string EnglishName => "TestRHCMeshCachedTCs";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef objref = null;
      using (GetObject go = new GetObject())
      {
        go.SetCommandPrompt("Select object");
        go.GeometryFilter = ObjectType.Brep | ObjectType.Extrusion | ObjectType.Mesh;
        if (go.Get() != GetResult.Object)
          return go.CommandResult();

        objref = go.Object(0);
      }
      var rhino_object = doc.Objects.FindId(objref.ObjectId);
      if (rhino_object != null)
      {
        // Render meshes may be missing, for example when none have been built yet, so the null
        // check skips the object.
        var meshes = rhino_object.GetMeshes(MeshType.Render);
        if (meshes != null)
        {
          var mat = rhino_object.GetMaterial(true);
          if (mat != null)
          {
            foreach (var m in meshes)
            {
              // Cached coordinates are written from the material first, before the per-texture
              // lookups below read them back.
              m.SetCachedTextureCoordinatesFromMaterial(rhino_object, mat);
              CachedTextureCoordinates[] cc = new CachedTextureCoordinates[32];
              // Counts only the non-null textures, so entry j of cc belongs to the j-th non-null
              // texture and the print loop stops at the last filled slot.
              int index = 0;
              foreach (var tex in mat.GetTextures())
              {
                if (tex != null)
                {
                  cc[index++] = m.GetCachedTextureCoordinates(rhino_object, tex);
                }
              }
              for (int j = 0; j < index; j++)
                if (cc[j] != null)
                  RhinoApp.WriteLine("Count {0}, Id {1}", cc[j].Count, cc[j].MappingId);
                else
                  RhinoApp.WriteLine("null entry");
            }
          }
        }

      }
      return Result.Success;
    }
  }

  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestRHCRepeatSetTextureMappingCommand : Rhino.Commands.Command
  {
    static TestRHCRepeatSetTextureMappingCommand _instance;
    public TestRHCRepeatSetTextureMappingCommand() { _instance = this; }
    public static TestRHCRepeatSetTextureMappingCommand Instance => _instance;
    public override string EnglishName => "TestRHCRepeatSetTextureMapping";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt("select");
      // Requires at least one object with no upper limit; only the first selection is used.
      go.GetMultiple(1, 0);
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      var watch = new System.Diagnostics.Stopwatch();
      watch.Start();

      // Duplicate. We do this to avoid irreversible changes to the document object.
      var original_rhino_object = go.Object(0).Object();
      // The copy gets the geometry only, and every later change goes to the copy.
      var dup_id = doc.Objects.Add(original_rhino_object.Geometry);
      var rhino_object = doc.Objects.Find(dup_id);

      // Reads mapping channel 1 and its object transform xf; the same xf is passed to all three
      // assignments below.
      TextureMapping tm = original_rhino_object.GetTextureMapping(1, out var xf);

      // Create a custom mesh mapping from the mapping mesh of the original one.
      Mesh m = null;
      // Stops when channel 1 has no mapping or that mapping has no mapping mesh to build the
      // custom mapping from.
      if (tm == null || !tm.TryGetMappingMesh(out m))
        return Result.Failure;
      TextureMapping other = TextureMapping.CreateCustomMeshMapping(m);
      // Each printed time is the gap between two stopwatch readings around one set-and-commit
      // pair; readings of 10 and 25 ms print 15 ms.
      var t1 = watch.ElapsedMilliseconds;
      rhino_object.SetTextureMapping(1, tm, xf);
      rhino_object.CommitChanges();
      var t2 = watch.ElapsedMilliseconds;
      RhinoApp.WriteLine($"New Object Set the Same TextureMapping Back. Time:{t2 - t1} ms");

      rhino_object.SetTextureMapping(1, other, xf);
      rhino_object.CommitChanges();
      var t3 = watch.ElapsedMilliseconds;
      RhinoApp.WriteLine($"New Object Set rebuild TextureMapping Time:{t3 - t2} ms");

      // The same custom mapping is assigned a second time, so this reading times re-setting a
      // mapping the object already has.
      rhino_object.SetTextureMapping(1, other, xf);
      rhino_object.CommitChanges();
      var t4 = watch.ElapsedMilliseconds;
      RhinoApp.WriteLine($"New Object Set rebuild TextureMapping AGAIN. Time:{t4 - t3} ms");

      return Result.Success;
    }
  }
}
