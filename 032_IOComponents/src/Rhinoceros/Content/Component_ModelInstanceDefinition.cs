/*
 * Builds, modifies or takes apart a block definition. The attributes of an incoming definition, or
 * empty ones when there is none, take each supplied name, notes, URL, URL description and object
 * list, and a new definition is made from them. When only the definition input exists, it passes
 * through unchanged. In every case the definition's objects, name, notes and URL fields go to the
 * outputs. The definition output itself gets a value only if a source definition or a name was
 * given.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Content
{
    public class Component_ModelInstanceDefinition : ZuiComponent
    {
        #region SDK
        public override Grasshopper.Kernel.GH_Exposure Exposure => Grasshopper.Kernel.GH_Exposure.quarternary;
        public override Guid ComponentGuid => new Guid("{eacece94-a2fa-4c51-9461-2baa582bc403}");
        protected override Bitmap Icon => BitmapExtension.LoadSVG("InstanceDefinition");
        public Component_ModelInstanceDefinition()
          : base("Model Block Definition", "Block Definition", "Block Definition",
              ModuleOptions.ComponentsCategory,
              ModuleOptions.ModelSubcategory)
        { }

        /// <summary>
        /// SolveInstance reads these in this order with a running index, and a message names
        /// inputs[1] directly, so Objects must stay second.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(
                new Param_ModelInstanceDefinition
                {
                    Name = "Block Definition",
                    NickName = "Bd",
                    Description = "Block Definition",
                    Optional = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_ModelObject
                {
                    Name ="Objects",
                    NickName = "O",
                    Access = Grasshopper.Kernel.GH_ParamAccess.list,
                    Description = "Geometric objects used to define the block.",
                    Optional = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The name of the block definition.",
                    Optional = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Notes",
                    NickName = "Nt",
                    Description = "The description of the block definition.",
                    Optional = true,
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition
            (
                new Param_String
                {
                    Name = "URL",
                    NickName = "U",
                    Description = "The URL or hyperlink of the definition.",
                    Optional = true,
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition
            (
                new Param_String
                {
                    Name = "URL Description",
                    NickName = "Ud",
                    Description = "The description of the URL or hyperlink of the definition.",
                    Optional = true,
                },
                ParamRelevance.Secondary
            ),
        };

        /// <summary>
        /// Written in this order by the running index in SolveInstance, so this sequence must match
        /// the writes below.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(
                new Param_ModelInstanceDefinition
                {
                    Name = "Block Definition",
                    NickName = "Bd",
                    Description = "Block Definition"
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_ModelObject
                {
                    Name ="Objects",
                    NickName = "O",
                    Access = Grasshopper.Kernel.GH_ParamAccess.list,
                    Description = "Geometric objects used to define the block.",
                    Hidden = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The name of the block definition.",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Notes",
                    NickName = "Nt",
                    Description = "The description of the block definition.",
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition
            (
                new Param_String
                {
                    Name = "URL",
                    NickName = "U",
                    Description = "The URL or hyperlink of the definition.",
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition
            (
                new Param_String
                {
                    Name = "URL Description",
                    NickName = "Ud",
                    Description = "The description of the URL or hyperlink of the definition.",
                },
                ParamRelevance.Secondary
            ),
        };

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            int i = 0;

            ModelInstanceDefinition source_definition;
            {
                // A failed read of the definition, objects or name ends the solve; notes and the
                // two URL fields may be missing without stopping it.
                if (!TryGetData(DA, inputs[i++].Param.Name, out source_definition)) { return; }
            }

            ModelObject[] objects;
            {
                if (!TryGetDataList(DA, inputs[i++].Param.Name, out objects)) { return; }
            }

            string name;
            {
                if (!TryGetData(DA, inputs[i++].Param.Name, out name)) { return; }
            }

            string notes;
            {
                TryGetData(DA, inputs[i++].Param.Name, out notes);
            }

            string url;
            {
                TryGetData(DA, inputs[i++].Param.Name, out url);
            }

            string url_description;
            {
                TryGetData(DA, inputs[i++].Param.Name, out url_description);
            }

            // The two references have different types, so they can be equal only when both are
            // null. Valid is therefore false exactly when neither a source definition nor a name
            // was supplied; for example, objects alone with no name leave it false.
            var valid = (object) source_definition != (object) name;

            // With only the definition input present there is nothing to apply, and the source
            // passes through to the outputs untouched.
            if (Params.Input.Count > 1)
              {
                // The remark appears only when some input has a wire, so an unconnected component
                // stays quiet.
                if (!valid && Params.Input.Sum(x => x.SourceCount) > 0)
                {
                  AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Remark, "Assign a text to 'Name' input in order to create a new block definition.");
                }
                // Check whether instance name follows Rhino rules
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid block definition name.");
                    return;
                }
                // An empty list, unlike a missing one, replaces the source objects with none, so
                // the remark warns of an empty definition.
                if(objects is ModelObject[] _objects && _objects.Length == 0)
                {
                    AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Remark, $"Input parameter '{inputs[1].Param.Name}' collected no data, resulting block definition will be empty.");
                }

                // Create or duplicate (i.e. modify) instance definition
                var attributes = source_definition?.ToAttributes() ?? new ModelInstanceDefinition.Attributes();
                // Each field overrides the copied attributes only when supplied, and a null keeps
                // the source value; for example, renaming an existing definition keeps its objects
                // and notes.
                if(name is string _name)
                    attributes.Name = (ModelContentName) _name;
                if(notes is string _notes)
                    attributes.Notes = _notes;
                if(url is string _url)
                    attributes.Url = _url;
                if(url_description is string _url_description)
                    attributes.UrlDescription = _url_description;
                if(objects is ModelObject[] _objects1)
                    attributes.Objects = _objects1;
                // The result replaces source_definition, so every output below reports the
                // modified definition, not the input.
                source_definition = (attributes as ModelData.Attributes).ToModelData() as ModelInstanceDefinition;
            }
            // Output data
            i = 0;
            {
                TrySetData(DA, outputs[i++].Param.Name,
                    () =>
                    {
                        // With no source and no name, the definition output is set to null; the
                        // other outputs still come from source_definition.
                        if (!valid) return null;
                        return source_definition;
                    }
                );
            }

            {
                // Null-conditional access makes this output and those below null when there is no
                // definition.
                TrySetDataList(DA, outputs[i++].Param.Name, () => source_definition?.Objects);
            }

            {
                // Name and Notes are read through ModelContent.
                TrySetData(DA, outputs[i++].Param.Name, () => (source_definition as ModelContent)?.Name);
            }

            {
                TrySetData(DA, outputs[i++].Param.Name, () => (source_definition as ModelContent)?.Notes);
            }

            {
                TrySetData(DA, outputs[i++].Param.Name, () => source_definition?.Url);
            }

            {
                TrySetData(DA, outputs[i++].Param.Name, () => source_definition?.UrlDescription);
            }
        }
        #endregion
    }
}
