/*
 * Evaluates a render texture's colour at a list of UVW points. Each point is first remapped from
 * the user's U, V and W domains to the unit range, then a cached texture evaluator returns its
 * colour. SolveInstance reads the four inputs in declaration order and builds one nullable colour
 * per input point. It then fans that list out to eight outputs: the colour, its RGBA channels and
 * its HSL components. Evaluators are cached by texture id for one solution, and AfterSolveInstance
 * disposes and clears them once it ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino.Display;
using Rhino.Render;

using Rhino.Geometry;


namespace IOComponents.Rhinoceros.Render
{
  public class Component_TextureEvaluator : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("{9834dbb0-5d3c-4c50-ae4f-2b52097b949d}");

    protected override System.Drawing.Bitmap Icon => Properties.Resources.TextureEvaluator_24x24;

    /// <summary>
    /// Cache of evaluators keyed by render texture Id. SolveInstance fills it lazily and
    /// AfterSolveInstance empties it, so each evaluator is shared across the iterations of one
    /// solution and then released.
    /// </summary>
    private readonly Dictionary<Guid, TextureEvaluator> Evaluators = new Dictionary<Guid, TextureEvaluator>();

    /// <summary>
    /// SolveInstance fetches these by name through an incrementing index, so the order here must
    /// match the order of the reads there. Both domains default to the unit interval.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition
      (
        new Param_ModelRenderTexture()
        {
          Name = "Texture",
          NickName = "T",
          Description = "Texture to evaluate",
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_Interval2D()
        {
          Name = "Domain UV",
          NickName = "Duv",
          Description = "Two-dimensional domain of the input texture coordinates",
          Optional = true,
        }.SetDefaultValue(new UVInterval(new Interval(0.0, 1.0), new Interval(0.0, 1.0))),
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Interval()
        {
          Name = "Domain W",
          NickName = "Dw",
          Description = "One-dimensional domain of the input texture coordinates",
          Optional = true,
        }.SetDefaultValue(new Interval(0.0, 1.0)),
        ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_Point()
        {
          Name = "UVW",
          NickName = "uvw",
          Description = "Texture coordinates (UVW) to evalute on the texture",
          Access = GH_ParamAccess.list,
        }
      ),
    };

    /// <summary>
    /// The order here must match the sequence of TrySetDataList calls below, which pick each output
    /// name with an incrementing index.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition
      (
        new Param_Colour()
        {
          Name = "Colour",
          NickName = "C",
          Description = "Evaluated colour at the specified texture coordinates",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Red",
          NickName = "R",
          Description = "Evaluated colour red channel [0.0, 1.0]",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Green",
          NickName = "G",
          Description = "Evaluated colour green channel [0.0, 1.0]",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Blue",
          NickName = "B",
          Description = "Evaluated colour blue channel [0.0, 1.0]",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Alpha",
          NickName = "A",
          Description = "Evaluated colour alpha channel (Opacity) [0.0, 1.0]",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Hue",
          NickName = "H",
          Description = "Evaluated HSL colour H component  [0.0, 1.0]",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Saturation",
          NickName = "S",
          Description = "Evaluated HSL colour S component  [0.0, 1.0]",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Lightness",
          NickName = "L",
          Description = "Evaluated HSL colour L component [0.0, 1.0]",
          Access = GH_ParamAccess.item,
          Optional = true,
        },
        ParamRelevance.Secondary
      ),
    };

    public Component_TextureEvaluator() : base("Texture Evaluator", "Evaluator", "Evaluate a texture at a specific (UVW) coordinate", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    {
    }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Walks the inputs array in declaration order, so each read gets the next parameter's name.
      int j = 0;

      if
      (
        !TryGetData<ModelRenderTexture>
        (
          DA,
          inputs[j++].Param.Name,
          out var texture
        )
      )
        return;

      if
      (
        !TryGetData<UVInterval>
        (
          DA,
          inputs[j++].Param.Name,
          out var domainUv
        )
      )
        return;

      if
      (
        !TryGetData<Interval>
        (
          DA,
          inputs[j++].Param.Name,
          out var domainW
        )
      )
        return;

      if
      (
        !TryGetDataList<GH_Point>
        (
          DA,
          inputs[j++].Param.Name,
          out var uvwList
        )
      )
        return;

      // If either the texture or the point list is missing, no output is set.
      if (texture is object && uvwList is object)
      {
        // Holds exactly one entry per input point, with null standing in for a point that yields
        // no colour. This keeps every output list aligned index-for-index with the UVW input.
        List<Color4f?> data = new List<Color4f?>(uvwList.Length);

        if (uvwList.Length > 0)
        {
          var tex = texture.AsRenderTexture();

          // Only a texture whose wrap-type field equals Clamped rejects points outside the unit
          // range. Any other wrap type lets them through to the evaluator.
          bool isWrapTypeClamped = texture.GetFieldValue<int>("rdk-texture-wrap-type", default(int?)) == (int) TextureWrapType.Clamped;

          // Falls back to the unit interval when a domain is null, which makes the remapping below
          // the identity.
          Interval intervalU = domainUv?.U ?? new Interval(0.0, 1.0);
          Interval intervalV = domainUv?.V ?? new Interval(0.0, 1.0);
          Interval intervalW = domainW ?? new Interval(0.0, 1.0);

          // Creates an evaluator only the first time a texture id is seen in this solution. Later
          // iterations with the same texture reuse it.
          if (!Evaluators.TryGetValue(tex.Id, out var eval))
            Evaluators[tex.Id] = eval = tex.CreateEvaluator(RenderTexture.TextureEvaluatorFlags.Normal);

          foreach
          (
            var uvw
            in uvwList
          )
          {
            if (uvw?.IsValid is true)
            {
              // Remaps each coordinate into its domain's normalized range. For example, with U
              // domain [0, 10], X = 2.5 becomes 0.25 and X = 12 becomes 1.2.
              var point = new Point3d
              (
                intervalU.NormalizedParameterAt(uvw.Value.X),
                intervalV.NormalizedParameterAt(uvw.Value.Y),
                intervalW.NormalizedParameterAt(uvw.Value.Z)
              );

              // The upper bound is exclusive. With U domain [0, 10], X = 10 normalizes to 1.0 and
              // yields null, just as 1.2 does.
              if
              (
                isWrapTypeClamped
                && (
                  point.X < 0.0
                  || point.X >= 1.0
                  || point.Y < 0.0
                  || point.Y >= 1.0
                  || point.Z < 0.0
                  || point.Z >= 1.0
                )
              )
              {
                data.Add(null);
                continue;
              }

              Color4f color = default(Color4f);
              // Passes zero vectors for the two derivative arguments, so the colour is sampled at
              // the point alone.
              eval.GetColor(point, Vector3d.Zero, Vector3d.Zero, ref color);

              // Invalid or null points fall to the else branch and add null, so the list length
              // stays equal to the input count.
              data.Add(color);
            }
            else
              data.Add(null);
          }
        }

        // Walks the outputs array in declaration order, mirroring the index used for inputs.
        int i = 0;
        // The projection is passed as a lambda, and null entries stay null in the colour and RGBA
        // outputs.
        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x?.AsSystemColor())
        );

        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x?.R)
        );

        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x?.G)
        );

        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x?.B)
        );

        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x?.A)
        );

        // Unlike the RGBA outputs, the HSL outputs emit 0.0 rather than null for points without a
        // colour. Each component rebuilds the HSL conversion from the RGBA values separately.
        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x is Color4f c ? ColorHSL.CreateFromRGBA(new ColorRGBA(c.R, c.G, c.B, c.A)).H : 0.0)
        );

        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x is Color4f c ? ColorHSL.CreateFromRGBA(new ColorRGBA(c.R, c.G, c.B, c.A)).S : 0.0)
        );

        TrySetDataList
        (
          DA,
          outputs[i++].Param.Name,
          () => data.Select((x) => x is Color4f c ? ColorHSL.CreateFromRGBA(new ColorRGBA(c.R, c.G, c.B, c.A)).L : 0.0)
        );
      }
    }

    protected override void AfterSolveInstance()
    {
      // Runs after the solution's last SolveInstance call, so no iteration still holds an
      // evaluator when it is disposed.
      foreach (var eval in Evaluators.Values)
        eval.Dispose();

      // Clearing matters because the next solution would otherwise find disposed evaluators still
      // stored under their texture ids.
      Evaluators.Clear();

      base.AfterSolveInstance();
    }
  }
}
