/*
 * Defines three Grasshopper components that list objects from a Rhino document, all built on
 * QueryObjects. The model and layout variants keep the base behaviour; the layout one adds a
 * layout input and a detail-view output ahead of the base parameters. QueryFilteredObjects turns
 * its root into a block instance reference, then walks nested block definitions depth first
 * through Enumerate. That walk uses an explicit stack with enter and exit markers, and calls back
 * into SolveInstance so the output branch path and the chain of parent instances stay in step with
 * the current nesting level. Children that pass the optional predicate go to the Objects tree, and
 * each branch that received objects gets its parent chain in the Parents tree.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino.DocObjects;
using Types = Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Query
{
  // Inside this namespace the alias wins over the library's own IOComponents.Rhinoceros.Model.
  using Model = Grasshopper.Rhinoceros.Model;
  /// <summary>
  /// Supplies only identity, exposure, name and icon; inputs, outputs and solving come entirely
  /// from QueryObjects.
  /// </summary>
  public sealed class QueryModelObjects : QueryObjects
  {

    public override GH_Exposure Exposure => GH_Exposure.primary;
    public override Guid ComponentGuid => new Guid("{3ED98048-ED09-41EF-B378-74C60C8D3E9A}");
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("QueryGeometry");

    public QueryModelObjects() : base("Query Model Objects", "M-Objects", "Query a Rhino document for all available model objects",
      ModuleOptions.ComponentsCategory, ModuleOptions.ObjectsSubcategory)
    {
    }
  }

  public sealed class QueryLayoutObjects : QueryObjects
  {
    /// <summary>
    /// The single layout input, placed before the base inputs by the Inputs override below.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
    {
      new ZuiComponent.ParamDefinition
      (
        new Param_ModelPageViewport()
        {
          Name = _Layout_,
          NickName = "L",
          Description = "Layout to query for objects."
        }
      )
    };

    /// <summary>
    /// Detail-view output tagged with ObjectType.Detail, placed before the base outputs by the
    /// Outputs override.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
    {
      new ZuiComponent.ParamDefinition(
        new Grasshopper.Rhinoceros.Model.Params.Param_ModelObject()
        {
          Name = "Details",
          NickName = "D",
          Description = "The resultant list of available detail views.",
          Hidden = true,
          Access = GH_ParamAccess.list
        },
        ZuiComponent.ParamRelevance.Primary,
        ObjectType.Detail
      )
    };

    public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("{C0AC66B8-2AFD-4E96-A914-831FB263934E}");
    protected override Bitmap Icon => IOComponents.Properties.Resources.QueryLayoutObjects_24x24;

    public QueryLayoutObjects() : base("Query Layout Objects", "L-Objects", "Query a Rhino document for all available layout objects",
      ModuleOptions.ComponentsCategory, ModuleOptions.ObjectsSubcategory)
    {
    }

    /// <summary>
    /// Builds a new array on every read, with the layout parameter first and the base parameters
    /// after it in their own order.
    /// </summary>
    protected override ParamDefinition[] Inputs => base.Inputs.Prepend(inputs[0]).ToArray();
    protected override ParamDefinition[] Outputs => base.Outputs.Prepend(outputs[0]).ToArray();
  }

  public sealed class QueryFilteredObjects : QueryObjects
  {
    /// <summary>
    /// SolveInstance reads these by position with a running index, so the order Root, Min Depth,
    /// Max Depth, Filter must match the reads there.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
    {
      new ZuiComponent.ParamDefinition
      (
        new Grasshopper.Rhinoceros.Params.Param_ModelContent()
        {
          Name = "Root",
          NickName = "R",
          Description = $"Root of the query.{Environment.NewLine}" +
          "When parameter is removed model space will be used."
        },
        ZuiComponent.ParamRelevance.Tertiary
      ),
      new ZuiComponent.ParamDefinition
      (
        new Param_Integer()
        {
          Name = "Min Depth",
          NickName = "Mi",
          Description = "Minimum query depth of geometry tree.",
          Optional = true
        }.SetDefaultValue(0),
        ZuiComponent.ParamRelevance.Tertiary
      ),
      new ZuiComponent.ParamDefinition
      (
        new Param_Integer()
        {
          Name = "Max Depth",
          NickName = "Mx",
          Description = "Maximum query depth of geometry tree.",
          Optional = true
        }.SetDefaultValue(0),
        ZuiComponent.ParamRelevance.Secondary
      ),
      new ZuiComponent.ParamDefinition
      (
        new Param_Predicate()
        {
          Name = "Filter",
          NickName = "F",
          Description = "Determines the filtering criteria that the objects must satisfy to be included",
          Optional = true
        }
      )
    };

    /// <summary>
    /// Written by position in SolveInstance, Parents first and then Objects.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
    {
      new ZuiComponent.ParamDefinition
      (
        new Grasshopper.Rhinoceros.Model.Params.Param_ModelObject()
        {
          Name = "Parents",
          NickName = "P",
          Description = "The list of parent block instances.",
          Hidden = true,
          Access = GH_ParamAccess.tree,
          ExpireOnChange = null
        },
        ZuiComponent.ParamRelevance.Secondary
      ),
      new ZuiComponent.ParamDefinition
      (
        new Grasshopper.Rhinoceros.Model.Params.Param_ModelObject()
        {
          Name = "Objects",
          NickName = "O",
          Description = "The resultant list of available objects.",
          Hidden = true,
          Access = GH_ParamAccess.tree,
          ExpireOnChange = null
        },
        ZuiComponent.ParamRelevance.Binding,
        ObjectType.AnyObject
      )
    };

    public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("{5120229F-167B-48A3-A8F9-21111D9FE4C0}");
    protected override Bitmap Icon => IOComponents.Properties.Resources.QueryFilteredObjects_24x24;

    public QueryFilteredObjects() : base("Query Objects", "Objects", "Query a Rhino document for objects",
      ModuleOptions.ComponentsCategory, ModuleOptions.ObjectsSubcategory)
    {
      ExcludeInstanceDefinitionGeometry = false;
      // Re-evaluates the model handlers whenever attributes change, since removing the Root input
      // changes IsSyncroniseCapable.
      AttributesChanged += OnAttributesChanged;
    }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    private void OnAttributesChanged(IGH_DocumentObject sender, GH_AttributesChangedEventArgs e)
    {
      if (IsSyncroniseCapable)
      {
        EnableModelHandlers();
      }
      else
      {
        DisableModelHandlers();
      }
    }

    public override bool IsPreviewCapable => false;
    internal override bool IsQueryCapable => base.IsQueryCapable && IsSyncroniseCapable;
    /// <summary>
    /// The component follows the document directly only when the Root input has been removed;
    /// otherwise its results come from whatever is wired to Root.
    /// </summary>
    internal override bool IsSyncroniseCapable => Params.IndexOfInputParam("Root") < 0;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;
      // Each read stops the solve when TryGetData reports failure; the running index walks the
      // inputs array in declaration order.
      if (!TryGetData<IGH_ModelContentData>(DA, inputs[i++].Param.Name, out var root)) return;
      if (!TryGetData<int>(DA, inputs[i++].Param.Name, out var minDepth)) return;
      if (!TryGetData<int>(DA, inputs[i++].Param.Name, out var maxDepth)) return;
      if (!TryGetData<Types.GH_Predicate>(DA, inputs[i++].Param.Name, out var predicate)) return;

      // A missing Max Depth means top level only, and a negative value produces no output.
      maxDepth ??= 0;

      if (maxDepth.Value < 0) return;

      if (minDepth is null)
      {
        minDepth = 0;
      }

      // A negative Min Depth counts back from Max Depth, clamped at zero: Max 3 and Min -1 give 2,
      // while Max 1 and Min -3 give 0.
      if (minDepth.Value < 0)
      {
        minDepth = Math.Max(0, maxDepth.Value + minDepth.Value);
      }

      // An empty depth range produces no output.
      if (minDepth.Value > maxDepth.Value) return;

      using var scope = ModelManifest.SynchronizedScope(ExpireOnModelEvent);

      {
        int info_index = Params.IndexOfOutputParam("Objects");
        // The base path is this iteration's target path plus its index, so each solve writes its
        // own branch, and nested levels append child indices below it.
        var objects_path = DA.ParameterTargetPath(info_index).AppendElement(DA.ParameterTargetIndex(info_index));
        var objects = new GH_Structure<Model.ModelObject>();
        var instances = new GH_Structure<Model.ModelObject>();
        var instance_stack = new List<Model.ModelObject>();

        // Both trees get the base branch even when nothing is found, keeping one branch per
        // iteration.
        instances.EnsurePath(objects_path);
        objects.EnsurePath(objects_path);
        if (root is Model.ModelObject rootObject)
        {
          // A root block instance is recorded as the parent of the top-level branch.
          if (rootObject.ObjectType == ObjectType.InstanceReference)
          {
            instances.Append(rootObject);
          }
        }
        else if (root is Model.ModelInstanceDefinition rootInstance)
        {
          // Wraps a bare definition in an identity-transform reference so Enumerate treats it like
          // a placed block.
          var attributes = new Model.ModelObject.Attributes();
          attributes.Geometry = new Types.GH_InstanceReference(Rhino.Geometry.Transform.Identity, rootInstance);
          root = (Model.ModelObject) attributes;
        }
        else if (root is Grasshopper.Rhinoceros.Display.ModelPageViewport layout && layout.Id is Guid layoutId)
        {
          // Layout objects are gathered into a synthetic definition so the walk treats them as
          // depth-0 children.
          root = ComputeObjectSpace(CurrentDocument.Manifest.OfType<RhinoObject>().Where(x => IsLayoutObject(x, layout.Id.Value)));
        }
        else if (root is null)
        {
          // Without a Root, the query covers the model-space objects of the current document.
          root = ComputeObjectSpace(CurrentDocument.Manifest.OfType<RhinoObject>().Where(IsModelObject));
        }
        else return;

        // push appends the child index to the path and records the instance; pop copies the whole
        // ancestor chain to Parents only if that level received objects, then unwinds both. The
        // walk ends early once the escape-key check fails.
        foreach (var child in Enumerate(root, minDepth.Value, maxDepth.Value, push: (key, value) =>
          {
            instance_stack.Add(value);
            objects_path = objects_path.AppendElement(key);
          },
          pop: () =>
          {
            // Example: the base path {0;0} and a block at child index 2 give the path {0;0;2}, and
            // Parents there receives that block only if some child inside it passed the filter.
            if (objects.get_Branch(objects_path) is object)
            {
              instances.AppendRange(instance_stack, objects_path);
            }
            instance_stack.RemoveAt(instance_stack.Count - 1);
            objects_path = objects_path.CullElement();
          }).TakeWhileIsNotEscapeKeyDown(this))
        {
          // Without a predicate every enumerated child is kept.
          if (predicate?.Invoke(child) ?? true)
          {
            objects.Append(child, objects_path);
          }
        }

        {
          int e = 0;
          TrySetDataTree<Model.ModelObject>(DA, outputs[e++].Param.Name, () => instances);
          TrySetDataTree<Model.ModelObject>(DA, outputs[e++].Param.Name, () => objects);
        }
      }
    }

    /// <summary>
    /// Rejects deleted objects, reference objects, geometry that belongs to block definitions, and
    /// types outside ObjectTypeMask.
    /// </summary>
    private bool IsRelevantObject(RhinoObject rhinoObject)
    {
      if (rhinoObject.IsDeleted) return false;
      if (rhinoObject.IsReference) return false;
      if (rhinoObject.IsInstanceDefinitionGeometry) return false;
      if ((Model.ModelObject.GetObjectType(rhinoObject) & Model.ModelObject.ObjectTypeMask) == 0) return false;
      return true;
    }
    private bool IsModelObject(RhinoObject rhinoObject)
    {
      // Model-space objects that are not tied to a viewport.
      if (rhinoObject.Attributes.Space is not ActiveSpace.ModelSpace) return false;
      if (rhinoObject.Attributes.ViewportId != Guid.Empty) return false;
      return IsRelevantObject(rhinoObject);
    }
    private bool IsLayoutObject(RhinoObject rhinoObject, Guid layoutId)
    {
      // Page-space objects that belong to the given layout viewport.
      if (rhinoObject.Attributes.Space is not ActiveSpace.PageSpace) return false;
      if (rhinoObject.Attributes.ViewportId != layoutId) return false;
      return IsRelevantObject(rhinoObject);
    }
    /// <summary>
    /// Packs the given objects into an unnamed definition and returns an identity-transform
    /// reference to it, so they appear as the root's direct children.
    /// </summary>
    private Model.ModelObject ComputeObjectSpace(IEnumerable<RhinoObject> documentObjects)
    {
      var attributes = new Model.ModelInstanceDefinition.Attributes()
      {
        Objects = documentObjects.Select(x => (Model.ModelObject)x).ToArray()
      };
      return new Model.ModelObject.Attributes()
      {
        Geometry = new Types.GH_InstanceReference(Rhino.Geometry.Transform.Identity, attributes)
      };
    }

    /// <summary>
    /// Depth-first walk that keeps nesting state on an explicit stack instead of using recursion. A
    /// definition at depth d yields its objects when d is at least minDepth, and it descends only
    /// while d is below maxDepth. Trace with min 0 and max 1: the root's definition yields its
    /// objects at depth 0; a block child at index 2 pushes exit, child, enter; popping enter raises
    /// depth to 1 and calls push; the child pushes its definition, which yields at depth 1 without
    /// descending; popping exit lowers depth to 0 and calls pop.
    /// </summary>
    private IEnumerable<Model.ModelObject> Enumerate(IGH_ModelContentData root, int minDepth, int maxDepth,
      Action<int, Model.ModelObject> push = null,
      Action pop = null)
    {
      var stack = new Stack<object>();
      stack.Push(root);
      int depth = 0;
      while (stack.Count > 0)
      {
        var entry = stack.Pop();

        // Marker entries only move the depth and fire the callbacks; a non-negative key enters a
        // child level, and -1 leaves it.
        if (entry is KeyValuePair<int, Model.ModelObject> tuple)
        {
          if (tuple.Key >= 0)
          {
            depth++;
            push?.Invoke(tuple.Key, tuple.Value);
          }
          else
          {
            depth--;
            pop?.Invoke();
          }
          continue;
        }

        switch (entry)
        {
          case null:
            {
              yield return null;
              continue;
            }
          case Model.ModelObject modelObject:
            {
              // An object that is not a block reference yields nothing here; objects are yielded
              // only as members of a definition.
              if ((modelObject.Geometry as Types.GH_InstanceReference)?.InstanceDefinition is Model.ModelInstanceDefinition instance)
              {
                stack.Push(instance);
              }
              break;
            }
          case Model.ModelInstanceDefinition modelInstance:
            {
              // A definition without an object list is skipped, so it yields nothing and is not
              // descended into.
              if (modelInstance.Objects is null) continue;

              if (depth >= minDepth)
              {
                for (int i = 0; i < modelInstance.Objects.Count; i++)
                {
                  yield return modelInstance.Objects[i];
                }
              }

              if (depth < maxDepth)
              {
                // Pushing in reverse lets the stack pop lower indices first, so subtrees are
                // visited in index order.
                for (int i = modelInstance.Objects.Count - 1; i >= 0; i--)
                {
                  var modelObject = modelInstance.Objects[i];
                  // Only children that reference a definition are descended into.
                  if ((modelObject.Geometry as Types.GH_InstanceReference)?.InstanceDefinition is object)
                  {
                    // The exit marker goes in first so it pops last, after the child's whole
                    // subtree.
                    stack.Push(new KeyValuePair<int, Model.ModelObject>(-1, null));
                    stack.Push(modelObject);
                    stack.Push(new KeyValuePair<int, Model.ModelObject>(i, modelObject));
                  }
                }
              }

              break;
            }
        }
      }
    }
  }
}
