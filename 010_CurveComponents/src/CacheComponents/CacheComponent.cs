/*
 * Keeps named snapshots of Grasshopper data trees inside one component and hands them to another
 * component for lookup. StoreComponent writes each incoming tree into its private dictionary under
 * the given key, then outputs the sorted key list and the dictionary object itself. ReuseComponent
 * takes that dictionary as its input and returns the tree stored under a key. The dictionary can
 * also be written to a binary .ghcache archive, read back from one, or emptied through the
 * component's context menu.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.GUI.Gradient;
using Grasshopper.GUI;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using GH_IO.Serialization;
using Grasshopper;
using Rhino.UI;

namespace CacheComponents
{
  public class StoreComponent : GH_Component
  {
    /// <summary>
    /// Key to data tree map for this component instance; entries persist across solutions until
    /// cleared, and a repeated key replaces the earlier tree.
    /// </summary>
    Dictionary<string, GH_Structure<IGH_Goo>> _dict = new Dictionary<string, GH_Structure<IGH_Goo>>();

    public StoreComponent() : base("Cache","Cache",
      "Cache data with a given key", "Params", "Util")
    {
    }
    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      pManager.AddTextParameter("Key", "K", "Key used for caching", GH_ParamAccess.item);
      pManager.AddGenericParameter("Data", "D", "Cached data", GH_ParamAccess.tree);
      // Both inputs are optional so the component can still output its existing keys and cache
      // when nothing is connected.
      pManager[0].Optional = true;
      pManager[1].Optional = true;
    }
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      pManager.AddTextParameter("Keys", "K", "Keys for all data cached", GH_ParamAccess.list);
      pManager.AddGenericParameter("Cache", "C", "Cached set of data", GH_ParamAccess.item);
    }
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      string key = "";
      DA.GetData(0, ref key);

      GH_Structure<IGH_Goo> data;
      // A tree is stored only when one was retrieved and the key is non-empty; otherwise the
      // solution just re-outputs what is already cached.
      if (DA.GetDataTree(1, out data) && !string.IsNullOrEmpty(key))
      {
        // Stores the result of ShallowDuplicate rather than the incoming tree object itself.
        var copy = data.ShallowDuplicate() as GH_Structure<IGH_Goo>;
        _dict[key] = copy;
      }
      var list = new List<string>(_dict.Keys);
      // Keys come out in sorted order, so keys "b" and "a" are output as "a", "b" regardless of
      // insertion order.
      list.Sort();
      DA.SetDataList(0, list);
      // The whole dictionary is passed as a single item so a ReuseComponent can look up any key in
      // it.
      DA.SetData(1, _dict);
    }

    public override GH_Exposure Exposure
    {
      get
      {
        return GH_Exposure.hidden;
      }
    }

    protected override System.Drawing.Bitmap Icon
    {
      get
      {
        return null;
      }
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("fe6ffbec-78e6-494a-ae7e-3f2c04d6fc12"); }
    }

    void OnExportCache(object sender, EventArgs e)
    {
      var save_dlg = new Eto.Forms.SaveFileDialog();
      save_dlg.Filters.Add(new Eto.Forms.FileFilter("ghcache file", ".ghcache"));
      var win = Rhino.UI.Runtime.PlatformServiceProvider.Service.GetEtoWindow(Instances.DocumentEditor.Handle);
      if (save_dlg.ShowDialog(win)== Eto.Forms.DialogResult.Ok)
      {
        var archive = new GH_Archive();
        archive.CreateNewRoot(true);
        var r = archive.GetRootNode;
        foreach (var kv in _dict)
        {
          var key = kv.Key;
          var tree = kv.Value;
          // Each tree is written into a chunk named by its key, which is how import recovers the
          // keys.
          var n = r.CreateChunk(key);
          tree.Write(n);
        }
        archive.Path = save_dlg.FileName;
        var datastream = archive.Serialize_Binary();
        File.WriteAllBytes(save_dlg.FileName, datastream);
      }
    }

    void OnImportCache(object sender, EventArgs e)
    {
      var load_dlg = new Eto.Forms.OpenFileDialog();
      load_dlg.Filters.Add(new Eto.Forms.FileFilter("ghcache file", ".ghcache"));
      var win = Rhino.UI.Runtime.PlatformServiceProvider.Service.GetEtoWindow(Instances.DocumentEditor.Handle);
      if (load_dlg.ShowDialog(win) == Eto.Forms.DialogResult.Ok)
      {
        var archive = new GH_Archive();
        var datastream = File.ReadAllBytes(load_dlg.FileName);
        if(archive.Deserialize_Binary(datastream))
        {
          var r = archive.GetRootNode;
          // Imported entries merge into the existing dictionary: keys in the file replace matching
          // entries and all other entries stay.
          foreach (var k in r.Chunks)
          {
            var key = k.Name;
            var n = k as GH_Chunk;
            GH_Structure<IGH_Goo> tree = new GH_Structure<IGH_Goo>();
            // A chunk whose tree fails to read is skipped and leaves any existing entry with that
            // key untouched.
            if(tree.Read(n))
            {
              _dict[key] = tree;
            }
          }
          // Recomputes so the outputs reflect the imported entries.
          this.ExpireSolution(true);
        }
      }
    }

    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);
      var item = new ToolStripMenuItem("Clear Cache", null, (s, e) =>
      {
        _dict.Clear();
      });
      menu.Items.Add(item);
      item = new ToolStripMenuItem("Export...", null, OnExportCache);
      // Enabled state is decided when the menu is built, so export is unavailable while the cache
      // is empty.
      item.Enabled = _dict.Keys.Count > 0;
      menu.Items.Add(item);
      item = new ToolStripMenuItem("Import...", null, OnImportCache);
      menu.Items.Add(item);
    }
  }

  public class ReuseComponent : GH_Component
  {
    public ReuseComponent() : base("Cache Access","Cache Access",
      "Access cached data from a cache component", "Params", "Util")
    {
    }
    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      pManager.AddGenericParameter("Cache", "C", "Cache to read from", GH_ParamAccess.item);
      pManager.AddTextParameter("Key", "K", "Key used for caching", GH_ParamAccess.item);
    }
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      pManager.AddGenericParameter("Data", "D", "Cached data", GH_ParamAccess.tree);
    }
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var cache = new Dictionary<string, GH_Structure<IGH_Goo>>();
      // With no cache connected the output stays empty.
      if (!DA.GetData(0, ref cache))
        return;
      string key = "";
      if (!DA.GetData(1, ref key) || string.IsNullOrEmpty(key))
        return;
      // An unknown key also leaves the output empty rather than raising an error.
      if(cache.TryGetValue(key, out GH_Structure<IGH_Goo> data))
        DA.SetDataTree(0,data);
    }
    public override GH_Exposure Exposure
    {
      get
      {
        return GH_Exposure.hidden;
      }
    }

    protected override System.Drawing.Bitmap Icon
    {
      get
      {
        return null;
      }
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("E875EDEA-33ED-4015-A075-C2A63A8FC567"); }
    }
  }
}
