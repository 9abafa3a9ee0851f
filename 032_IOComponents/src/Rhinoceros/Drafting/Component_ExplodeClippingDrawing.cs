/*
 * Takes one block instance, classifies every object of its definition into a drawing category, and
 * transforms each object by the instance placement. It returns one list per category plus a
 * trailing Unclassified list. The Categories table drives both the output definitions and
 * AliasToCategory, so output position i, buckets[i] and category index i always refer to the same
 * category. CategoryIndexFor first tries the object's user text values through MatchAlias and then
 * falls back to MatchLayer. MatchLayer tries a pass-qualified layer name before the plain layer
 * name. All alias lookups ignore case.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using System.Drawing;

namespace IOComponents.Rhinoceros.Drafting
{
  /// <summary>
  /// Explodes a clipping drawing block instance into one list per drawing
  /// category. Each object is classified by the category named in its user
  /// text or, failing that, by its layer. Objects that match no category are
  /// returned on a trailing "Unclassified" output.
  /// </summary>
  public class Component_ExplodeClippingDrawing : ZuiComponent
  {
    #region Component Details

    public override GH_Exposure Exposure => GH_Exposure.quinary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{7f3c9a41-2d6b-4e58-9c07-8a1b5d4e6f22}");

    protected override Bitmap Icon => Properties.Resources.ExplodeClippingDrawings_24x24;

    public Component_ExplodeClippingDrawing() : base
    (
      name: "Explode Clipping Drawing",
      nickname: "Explode Clipping Drawing",
      description: "Explode a clipping drawing block into the categories it was built from",
      category: ModuleOptions.ComponentsCategory,
      subCategory: ModuleOptions.DraftingSubcategory
    )
    { }

    /// <summary>
    /// Descriptive information for one output category. A category's
    /// identity is its position in <see cref="Categories"/>.
    /// </summary>
    private struct DrawingCategory
    {
      public string Name;
      public string NickName;
      public string Description;
      /// <summary>
      /// This relevance is passed unchanged to the category's output parameter definition.
      /// </summary>
      public ParamRelevance Relevance;

      /// Names that map to the category, matched against user text values
      /// and layer names.
      public string[] Aliases;
    }

    /// <summary>
    /// The output groups. Both the outputs and the alias table are built
    /// from this one table, so adding a category is a single new entry.
    /// </summary>
    private static readonly DrawingCategory[] Categories =
    [
      new DrawingCategory()
      {
        // Entry order here sets the output order and the category index. When several entries list
        // the same alias, the earliest entry wins.
        Name = "Curves",
        NickName = "C",
        Relevance = ParamRelevance.Primary,
        Description = "Section curves where the clipping plane cuts the objects",
        Aliases = ["Curves"],
      },
      new DrawingCategory()
      {
        Name = "Points",
        NickName = "P",
        Relevance = ParamRelevance.Primary,
        Description = "Section points where the clipping plane meets a curve",
        Aliases = ["Points"],
      },
      new DrawingCategory()
      {
        Name = "Hatches",
        NickName = "Ha",
        Relevance = ParamRelevance.Primary,
        Description = "Filled regions of each closed section boundary",
        Aliases = ["Hatches"],
      },
      new DrawingCategory()
      {
        Name = "Surfaces",
        NickName = "Sf",
        Relevance = ParamRelevance.Primary,
        Description = "Planar surfaces built from each closed section boundary",
        Aliases = ["Surfaces"],
      },
      new DrawingCategory()
      {
        Name = "Visible",
        NickName = "V",
        Relevance = ParamRelevance.Primary,
        Description = "Visible background curves whose source object the plane cut through",
        Aliases = ["Parallel Visible", "Visible"],
      },
      new DrawingCategory()
      {
        Name = "Visible Not Sectioned",
        NickName = "Vns",
        Relevance = ParamRelevance.Primary,
        Description = "Visible background curves whose source object the plane did not cut",
        Aliases = ["Parallel Visible Not Sectioned", "Visible Not Sectioned"],
      },
      new DrawingCategory()
      {
        Name = "Visible Tangents",
        NickName = "Vt",
        Relevance = ParamRelevance.Secondary,
        Description = "Visible tangent edges and seams",
        Aliases = ["Parallel Visible Tangents", "Visible Tangents",
          "Tangent Visible", "Tangent"],
      },
      new DrawingCategory()
      {
        Name = "Hidden",
        NickName = "H",
        Relevance = ParamRelevance.Primary,
        Description = "Background curves hidden behind other geometry",
        Aliases = ["Parallel Hidden", "Hidden"],
      },
      new DrawingCategory()
      {
        Name = "Hidden Tangents",
        NickName = "Ht",
        Relevance = ParamRelevance.Secondary,
        Description = "Hidden tangent edges and seams",
        Aliases = ["Parallel Hidden Tangents", "Hidden Tangents",
          "Tangent Hidden"],
      },
      new DrawingCategory()
      {
        Name = "Silhouette",
        NickName = "Sil",
        Relevance = ParamRelevance.Secondary,
        Description = "Scene silhouette curves",
        Aliases = ["Parallel Silhouette", "Silhouette", "Silhouettes", "Sil"],
      },
      new DrawingCategory()
      {
        Name = "Dimensions",
        NickName = "Dm",
        Relevance = ParamRelevance.Secondary,
        Description = "Dimensions whose plane is parallel to the clipping plane",
        Aliases = ["Parallel Dimensions", "Dimensions", "Dim_", "Dim"],
      },
      new DrawingCategory()
      {
        Name = "Text",
        NickName = "Tx",
        Relevance = ParamRelevance.Secondary,
        Description = "Text entities whose plane is parallel to the clipping plane",
        Aliases = ["Parallel Text", "Text"],
      },
      new DrawingCategory()
      {
        Name = "Leaders",
        NickName = "Ld",
        Relevance = ParamRelevance.Secondary,
        Description = "Leaders whose plane is parallel to the clipping plane",
        Aliases = ["Parallel Leaders", "Leaders", "Leader"],
      },
      new DrawingCategory()
      {
        Name = "Dots",
        NickName = "Dt",
        Relevance = ParamRelevance.Secondary,
        Description = "Annotation dots inside the drawing",
        Aliases = ["Parallel Dots", "Dots", "Dot_", "Dot"],
      },
      new DrawingCategory()
      {
        Name = "Label",
        NickName = "L",
        Relevance = ParamRelevance.Secondary,
        Description = "The drawing's annotation label",
        Aliases = ["Label", "Annotations"],
      },
      new DrawingCategory()
      {
        Name = "Reflected Visible",
        NickName = "Rv",
        Relevance = ParamRelevance.Secondary,
        Description = "Visible curves of a reflected background",
        Aliases = ["Reflected Visible", "RVisible"],
      },
      new DrawingCategory()
      {
        Name = "Reflected Hidden",
        NickName = "Rh",
        Relevance = ParamRelevance.Secondary,
        Description = "Hidden curves of a reflected background",
        Aliases = ["Reflected Hidden", "RHidden"],
      },
      new DrawingCategory()
      {
        Name = "Reflected Dimensions",
        NickName = "RDm",
        Relevance = ParamRelevance.Secondary,
        Description = "Dimensions of a reflected background",
        Aliases = ["Reflected Dimensions"],
      },
      new DrawingCategory()
      {
        Name = "Reflected Text",
        NickName = "RTx",
        Relevance = ParamRelevance.Secondary,
        Description = "Text entities of a reflected background",
        Aliases = ["Reflected Text"],
      },
      new DrawingCategory()
      {
        Name = "Reflected Leaders",
        NickName = "RLd",
        Relevance = ParamRelevance.Secondary,
        Description = "Leaders of a reflected background",
        Aliases = ["Reflected Leaders"],
      },
      new DrawingCategory()
      {
        Name = "Reflected Dots",
        NickName = "RDt",
        Relevance = ParamRelevance.Secondary,
        Description = "Annotation dots of a reflected background",
        Aliases = ["Reflected Dots"],
      },
    ];

    /// <summary>
    /// C# runs static initializers in textual order, so Categories is already filled when
    /// BuildAliasMap runs. Moving this field above Categories would hand BuildAliasMap a null
    /// table.
    /// </summary>
    private static readonly Dictionary<string, int> AliasToCategory = BuildAliasMap();

    private static Dictionary<string, int> BuildAliasMap()
    {
      // Matching is ordinal and ignores case, so a layer named "hidden" maps to the same index as
      // "Hidden".
      Dictionary<string, int> map = new(StringComparer.OrdinalIgnoreCase);
      for (int category = 0; category < Categories.Length; category++)
      {
        foreach (string alias in Categories[category].Aliases)
        {
          // The first category to claim a name keeps it.
          if (!map.ContainsKey(alias))
            map[alias] = category;
        }
      }

      return map;
    }

    #endregion

    #region Inputs

    /// <summary>
    /// The single input takes one drawing object per solve.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    [
      new ParamDefinition
      (
        new Param_ModelObject()
        {
          Name = "Drawing",
          NickName = "D",
          Description = "A clipping drawing block instance, from either Create Clipping Drawing component or the Rhino ClippingDrawing command",
        },
        ParamRelevance.Binding
      ),
    ];

    protected override ParamDefinition[] Inputs => inputs;

    #endregion

    #region Outputs

    /// <summary>
    /// Layer names of the passes that group categories beneath them.
    /// </summary>
    private static readonly string[] PassNames = ["Parallel", "Reflected"];

    /// <summary>
    /// The category outputs are listed first, in table order, so the Unclassified output sits at
    /// index Categories.Length.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
      [
        .. Categories.Select(c => new ParamDefinition
        (
          new Param_ModelObject()
          {
            Name = c.Name,
            NickName = c.NickName,
            Description = c.Description,
            Access = GH_ParamAccess.list,
          },
          c.Relevance
        )),
        // Objects whose category could not be determined, returned on a
        // trailing output.
        new ParamDefinition
        (
          new Param_ModelObject()
          {
            Name = "Unclassified",
            NickName = "U",
            Description = "Drawing objects whose category could not be determined.",
            Access = GH_ParamAccess.list,
          },
          ParamRelevance.Secondary
        ),
      ];

    protected override ParamDefinition[] Outputs => outputs;

    #endregion

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;

      // Inputs
      if (!TryGetData(DA, inputs[index++].Param.Name, out ModelObject? drawingObj))
        return;

      if (drawingObj is null)
        return;

      // The input is rejected unless its geometry is an instance reference whose definition
      // exposes an object collection. An error message is added in that case.
      if (drawingObj.Geometry is not Grasshopper.Kernel.Types.GH_InstanceReference instanceRef || instanceRef.InstanceDefinition?.Objects is null)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Drawing is not a block instance. Pass the block a clipping drawing produced.");
        return;
      }

      // The buckets run parallel to Categories. Each one starts empty so every category output
      // still receives a list, possibly an empty one.
      List<ModelObject>[] buckets = new List<ModelObject>[Categories.Length];
      for (int i = 0; i < buckets.Length; i++)
        buckets[i] = [];

      var unclassified = new List<ModelObject>();

      // The definition name is used as a user text key in CategoryIndexFor. It is null when the
      // name is empty, which skips that lookup.
      string? definitionName = instanceRef.InstanceDefinition.Name.IsDefaultOrEmpty
        ? null
        : instanceRef.InstanceDefinition.Name.ToString();

      // Objects are moved from definition space to the instance's placement.
      var placement = instanceRef.ModelTransform;

      // Null definition objects are skipped outright.
      foreach (ModelObject? obj in instanceRef.InstanceDefinition.Objects)
      {
        if (obj is null)
          continue;

        // The category is decided from the untransformed source object. If Place returns null, the
        // object is dropped and appears in neither a category nor Unclassified.
        int category = CategoryIndexFor(obj, definitionName);
        ModelObject? placed = Place(obj, placement);
        if (placed is null)
          continue;

        if (category >= 0)
          buckets[category].Add(placed);
        else
          unclassified.Add(placed);
      }

      // Only a remark is added, because unclassified objects are still returned on their own
      // output.
      if (unclassified.Count > 0)
        AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"{unclassified.Count} object(s) could not be classified. See the Unclassified output.");

      // Outputs
      index = 0;
      // Copying each list into a per-iteration local binds every lambda to its own bucket rather
      // than to the shared loop variable i.
      for (int i = 0; i < Categories.Length; i++)
      {
        List<ModelObject> bucket = buckets[i];
        TrySetDataList(DA, outputs[index++].Param.Name, () => bucket);
      }

      // At this point index equals Categories.Length, which is the Unclassified output.
      TrySetDataList(DA, outputs[index++].Param.Name, () => unclassified);
    }

    /// <summary>
    /// Transforms a definition object by the instance placement.
    /// </summary>
    private static ModelObject? Place(ModelObject obj, Rhino.Geometry.Transform placement)
    {
      // Rebuilding through the attributes keeps the source object's
      // attributes with the transformed geometry.
      ModelObject.Attributes attributes = obj.ToAttributes();
      // An object without geometry yields null geometry here instead of failing the transform.
      attributes.Geometry = obj.Geometry?.Transform(placement);
      return attributes;
    }

    /// <summary>
    /// Determines an object's category, or -1 when none can be found.
    /// A category named in the object's user text takes precedence over its
    /// layer; the entry keyed by the definition's name is tried first, and
    /// keys starting with '$' are skipped.
    /// </summary>
    private static int CategoryIndexFor(ModelObject obj, string? definitionName)
    {
      // User text is consulted only when present and non-empty. Otherwise classification falls
      // straight to the layer.
      if (obj.UserText is { } userText && !userText.IsDefaultOrEmpty)
      {
        // The value stored under the definition's own name is tried first. If it names no
        // category, the general scan below still runs.
        if (definitionName is not null && userText.TryGetValue(definitionName, out string? owned))
        {
          int ownedIndex = MatchAlias(owned);
          if (ownedIndex >= 0)
            return ownedIndex;
        }

        // Entries are scanned in the collection's enumeration order, and the first value that
        // matches an alias decides the category. Entries with empty keys or keys beginning with
        // '$' are skipped, so a key "$x" with value "Hidden" has no effect.
        foreach (var entry in userText)
        {
          if (string.IsNullOrEmpty(entry.Key) || entry.Key[0] == '$')
            continue;

          int index = MatchAlias(entry.Value);
          if (index >= 0)
            return index;
        }
      }

      return MatchLayer(obj.Layer);
    }

    /// <summary>
    /// Maps a layer to a category by name. A layer nested directly under a
    /// Parallel or Reflected pass layer is first matched together with the
    /// pass name.
    /// </summary>
    private static int MatchLayer(ModelLayer? layer)
    {
      // An object without a layer cannot be classified by layer and returns -1.
      if (layer is null)
        return -1;

      string? path = layer.Path.ToString();
      if (!string.IsNullOrEmpty(path))
      {
        // For example, the path "Drawing::Parallel::Visible" splits into Drawing, Parallel and
        // Visible. The pass is "Parallel" and the lookup key is "Parallel Visible", which gives
        // category 4, Visible.
        string[] segments = path.Split(LayerPathSeparator, StringSplitOptions.RemoveEmptyEntries);

        // A drawing's pass sits directly above its categories.
        if (segments.Length >= 2)
        {
          // The pass is the segment just above the layer itself. A layer at the top level has no
          // parent segment and skips this branch.
          string pass = segments[segments.Length - 2];
          if (PassNames.Any(p => string.Equals(p, pass, StringComparison.OrdinalIgnoreCase)))
          {
            // Qualifying by pass keeps "Reflected::Dimensions" in Reflected Dimensions rather than
            // Dimensions. If the combined name is unknown, the method falls through to the plain
            // layer name.
            int index = MatchAlias(pass + " " + segments[segments.Length - 1]);
            if (index >= 0)
              return index;
          }
        }
      }

      // This fallback matches the layer's own name under any parent. For example, a layer "Hidden"
      // maps to Hidden.
      return MatchAlias(layer.Name.ToString());
    }

    private static readonly string[] LayerPathSeparator = ["::"];

    /// <summary>
    /// Returns -1 for an empty or null value before the lookup, because Dictionary.TryGetValue
    /// throws on a null key. Values that are not aliases also give -1.
    /// </summary>
    private static int MatchAlias(string value)
    {
      return !string.IsNullOrEmpty(value) && AliasToCategory.TryGetValue(value, out int index)
          ? index
          : -1;
    }
  }
}
