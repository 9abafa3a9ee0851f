/*
 * A Grasshopper component that creates or edits a physical-sky render texture and reports its
 * settings. SolveInstance reads the optional Texture input and one optional input per sky setting,
 * then checks that a texture or a name was given and that any name is valid. When any setting has
 * data, it builds texture attributes and makes sure they hold physical-sky render content. It
 * writes each supplied value into that content's fields, clamping most numbers, and turns the
 * attributes back into a texture. It then reads every field back out to the matching output, using
 * GetSun to rebuild a sun from the stored location and date.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using static Grasshopper.Rhinoceros.ModelData;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Drawing;
using System.Linq;
namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Manage render physical-sky texture attributes.
    /// </summary>
    public class Component_PhysicalSkyTexture : ZuiComponent
    {
        #region constructor

        /// <summary>
        /// Initializes a new instance of the Component_PhysicalSkyTexture class.
        /// </summary>
        public Component_PhysicalSkyTexture() : base("Physical Sky Texture", "Physical Sky Texture",
            "Create an equirectangular physical sky texture",
            ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        /// <summary>
        /// The input parameter definitions.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderTexture {Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String {Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){Name = "Use Document Sun", NickName = "Us", Description = "Use the sun from the active Rhino document", Optional = true }),
            new ParamDefinition(new Param_ModelContent {Name = "Sun", NickName = "S", Description = "The Rhino sun. If the 'Use Document Sun' setting is False, then the settings from this sun will be used instead.", Optional = true }),
            new ParamDefinition(new Param_Boolean(){Name = "Show Sun", NickName = "Ss", Description = "Show sun in the texture", Optional = true }),
            new ParamDefinition(new Param_Number {Name = "Sun Size", NickName = "Sz", Description = "Sun Size", Optional = true }),
            new ParamDefinition(new Param_Number {Name = "Sun Brightness", NickName = "Sb", Description = "Sun Brightness", Optional = true }),
            new ParamDefinition(new Param_Colour {Name = "Coronal Colour", NickName = "Cc", Description = "Coronal Colour", Optional = true }),
            new ParamDefinition(new Param_Number {Name = "Atmospheric Density", NickName = "Ad", Description = "Atmospheric Density", Optional = true }),
            new ParamDefinition(new Param_Number {Name = "Light Scattering", NickName = "Ls", Description = "Light Scattering", Optional = true }),
            new ParamDefinition(new Param_Number {Name = "Particle Scattering", NickName = "Ps", Description = "Particle Scattering", Optional = true }),
            new ParamDefinition(new Param_Vector {Name = "Light Wavelengths", NickName = "Lw", Description = "Light Wavelengths", Optional = true }),
            new ParamDefinition(new Param_Number {Name = "Exposure", NickName = "E", Description = "Exposure", Optional = true }),
        };

        /// <summary>
        /// The output parameter definitions.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderTexture {Name = "Texture", NickName = "T", Description = "Texture"}, ParamRelevance.Binding),
            new ParamDefinition(new Param_String {Name = "Name", NickName = "N", Description = "Name"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean(){Name = "Use Document Sun", NickName = "Us", Description = "Use the sun from the active Rhino document"}),
            new ParamDefinition(new Param_ModelContent {Name = "Sun", NickName = "S", Description = "The Rhino sun. If the 'Use Document Sun' setting is False, then the settings from this sun will be used instead."}),
            new ParamDefinition(new Param_Boolean(){Name = "Show Sun", NickName = "Ss", Description = "Show sun in the texture"}),
            new ParamDefinition(new Param_Number {Name = "Sun Size", NickName = "Sz", Description = "Sun Size"}),
            new ParamDefinition(new Param_Number {Name = "Sun Brightness", NickName = "Sb", Description = "Sun Brightness"}),
            new ParamDefinition(new Param_Colour {Name = "Coronal Colour", NickName = "Cc", Description = "Coronal Colour"}),
            new ParamDefinition(new Param_Number {Name = "Atmospheric Density", NickName = "Ad", Description = "Atmospheric Density"}),
            new ParamDefinition(new Param_Number {Name = "Light Scattering", NickName = "Ls", Description = "Light Scattering"}),
            new ParamDefinition(new Param_Number {Name = "Particle Scattering", NickName = "Ps", Description = "Particle Scattering"}),
            new ParamDefinition(new Param_Vector {Name = "Light Wavelengths", NickName = "Lw", Description = "Light Wavelengths"}),
            new ParamDefinition(new Param_Number {Name = "Exposure", NickName = "E", Description = "Exposure"}),
        };

        /// <summary>
        /// Gets the exposure level of the component.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        /// <summary>
        /// Gets the unique ID for this component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{816e5250-e64b-460c-bbfb-a8dfc7d447ba}");

        /// <summary>
        /// Gets the input parameters.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// Gets the output parameters
        /// </summary>
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Gets the component icon.
        /// </summary>
        protected override Bitmap Icon => Properties.Resources.RenderPhysicalSkyTexture_24x24;

        #endregion

        #region methods

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">
        /// The DA object can be used to retrieve data from input parameters and to store data in output parameters.
        /// </param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            /*** process inputs ***/
            int index = 0;

            // Texture is the binding input; when TryGetData reports failure, solving stops here
            // and no outputs are set.
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture))
            {
                // Returning before anything is assigned leaves every output of this iteration
                // empty.
                return;
            }

            // The inputs are read by position through index, so these reads must stay in the same
            // order as the inputs array. A setting left null is skipped by its HasValue check
            // below, so the texture keeps its current value for it.
            TryGetData(DA, inputs[index++].Param.Name, out string name);

            TryGetData(DA, inputs[index++].Param.Name, out bool? useDocumentSun);

            TryGetData(DA, inputs[index++].Param.Name, out ModelRenderSun sun);

            TryGetData(DA, inputs[index++].Param.Name, out bool? showSun);

            TryGetData(DA, inputs[index++].Param.Name, out double? sunSize);

            TryGetData(DA, inputs[index++].Param.Name, out double? sunBrightness);

            TryGetData(DA, inputs[index++].Param.Name, out Color? coronalColour);

            TryGetData(DA, inputs[index++].Param.Name, out double? atmosphericDensity);

            TryGetData(DA, inputs[index++].Param.Name, out double? lightScattering);

            TryGetData(DA, inputs[index++].Param.Name, out double? particleScattering);

            TryGetData(DA, inputs[index++].Param.Name, out Vector3d? lightWavelengths);

            // The last read uses index without incrementing it, because no input follows.
            TryGetData(DA, inputs[index].Param.Name, out double? exposure);


            /*** process data ***/

            // illegal changes checking
            bool valid = !ReferenceEquals(texture, name);

            // The zoomable component can run with only the Texture input, so the name checks apply
            // only when further inputs exist. valid is false only when texture and name are both
            // null, since a texture and a string can be the same reference only when both are
            // null.
            if (Params.Input.Count > 1)
            {
                // Reaching this point means there is no existing texture to edit and no name to
                // create one under.
                if (!valid)
                {
                    // When neither a texture nor a name is given, the component warns and stops
                    // instead of creating an unnamed texture.
                    if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                        return;
                    }
                }

                // A null name means the current name is kept, so only a supplied name is checked.
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    // An invalid name is an error and stops solving, so nothing is written to the
                    // outputs.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }

            // property setters
            if (AnyHasValue(name, sun, useDocumentSun, showSun, sunSize, sunBrightness, coronalColour, atmosphericDensity, lightScattering, particleScattering, lightWavelengths, exposure))
            {
                // This block runs only when at least one setting input has data; otherwise the
                // incoming texture is passed through to the outputs as it is. It starts from the
                // incoming texture's attributes, or from fresh attributes when no texture was
                // given.
                var textureAttributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
                if (name != null) textureAttributes.Name = name;

                // Every field write below assumes physical-sky content, so the content is created
                // when it is missing or replaced when it is of another type.
                if (textureAttributes.RenderTexture == null)
                {
                    // A brand-new texture gets default physical-sky content, which the supplied
                    // settings then override.
                    textureAttributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.PhysicalSkyTextureType) as RenderTexture;
                }
                else if (textureAttributes.RenderTexture.TypeId != ContentUuids.PhysicalSkyTextureType)
                {
                    // Content of another type is replaced by new physical-sky content. MatchData
                    // is called with the old content so that data the two types share is carried
                    // over.
                    var t = RenderContentType.NewContentFromTypeId(ContentUuids.PhysicalSkyTextureType) as RenderTexture;
                    t.MatchData(textureAttributes.RenderTexture);
                    textureAttributes.RenderTexture = t;
                }

                if (useDocumentSun.HasValue)
                {
                    // Fields is null-checked only here; the later writes dereference Fields
                    // directly.
                    textureAttributes.RenderTexture.Fields?.Set("use-document-sun", useDocumentSun.Value);
                }

                // Only a supplied sun changes the sky. Its settings are stored in this texture's
                // fields, not in the sun object.
                if (sun is ModelRenderSun modelRenderSun)
                {
                    // The location is written only when both coordinates are present. When either
                    // is missing, the date is skipped as well.
                    if (modelRenderSun.Longitude.HasValue && modelRenderSun.Latitude.HasValue)
                    {
                        // The location is stored as (X = latitude, Y = longitude), the order in
                        // which GetSun reads it back.
                        textureAttributes.RenderTexture.Fields.Set("latlong", new Vector2d(modelRenderSun.Latitude.Value, modelRenderSun.Longitude.Value));
                        // The date falls back from the given sun's date to the active sun's date,
                        // and then to the J2000 epoch.
                        textureAttributes.RenderTexture.Fields.Set("date", modelRenderSun.DateTime ?? ModelRenderSun.Active.DateTime ?? ModelRenderSun.J2000Epoch);
                    }
                }

                if (showSun.HasValue)
                {
                    textureAttributes.RenderTexture.Fields.Set("show-sun", showSun.Value);
                }

                if (sunSize.HasValue)
                {
                    // Sun size has only a lower bound: for example, -2 becomes 0, while any
                    // positive size is kept.
                    textureAttributes.RenderTexture.Fields.Set("sun-size", RhinoMath.Clamp(sunSize.Value, 0, double.MaxValue));
                }

                if (sunBrightness.HasValue)
                {
                    // Brightness is kept within 0 to 1000; for example, an input of 1500 is stored
                    // as 1000.
                    textureAttributes.RenderTexture.Fields.Set("sun-brightness", RhinoMath.Clamp(sunBrightness.Value, 0, 1000));
                }

                if (coronalColour.HasValue)
                {
                    // The coronal colour is stored without range checks.
                    textureAttributes.RenderTexture.Fields.Set("coronal-color", coronalColour.Value);
                }

                if (atmosphericDensity.HasValue)
                {
                    // Atmospheric density has a floor of 1, so an input of 0.5 is stored as 1, and
                    // a ceiling of 1000.
                    textureAttributes.RenderTexture.Fields.Set("atmospheric-density", RhinoMath.Clamp(atmosphericDensity.Value, 1, 1000));
                }

                if (lightScattering.HasValue)
                {
                    // Light scattering is clamped to 0 through 50; for example, 75 becomes 50.
                    textureAttributes.RenderTexture.Fields.Set("light-scattering", RhinoMath.Clamp(lightScattering.Value, 0, 50));
                }

                if (particleScattering.HasValue)
                {
                    // Particle scattering is clamped to 1 through 100; for example, 0 becomes 1.
                    textureAttributes.RenderTexture.Fields.Set("particle-scattering", RhinoMath.Clamp(particleScattering.Value, 1, 100));
                }

                if (lightWavelengths.HasValue)
                {
                    // The wavelength vector is stored without clamping.
                    textureAttributes.RenderTexture.Fields.Set("light-wavelengths", lightWavelengths.Value);
                }

                if (exposure.HasValue)
                {
                    // Exposure is clamped to 0 through 100; for example, -1 becomes 0.
                    textureAttributes.RenderTexture.Fields.Set("exposure", RhinoMath.Clamp(exposure.Value, 0, 100));
                }

                // The edited attributes replace the texture, so the getters below report the new
                // values.
                texture = textureAttributes.ToModelData() as ModelRenderTexture;
            }

            // property getters
            if (texture is not null)
            {
                // The raw render content is pulled out once because GetSun works on fields that
                // are not exposed by a typed getter here.
                var renderTexture = (texture?.Attribs as ModelRenderTexture.Attributes)?.RenderTexture;

                /*** process outputs ***/
                index = 0;

                // Outputs are written by position in the order of the outputs array. Only the
                // Texture output depends on valid; the other outputs read from texture directly.
                TrySetData(DA, outputs[index++].Param.Name, () => valid ? texture : null);

                TrySetData(DA, outputs[index++].Param.Name, () => texture.Name);

                // Numeric fields are read back as float, so a value stored as a double comes out
                // at single precision.
                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<bool>("use-document-sun"));

                // GetSun returns no sun while the texture uses the document sun, so this output is
                // empty in that case.
                TrySetData(DA, outputs[index++].Param.Name, () => GetSun(renderTexture));

                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<bool>("show-sun"));

                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<float>("sun-size"));

                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<float>("sun-brightness"));

                // The coronal colour is read as a Color4f and converted to a system colour; a
                // missing value gives null.
                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<Color4f>("coronal-color")?.AsSystemColor());

                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<float>("atmospheric-density"));

                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<float>("light-scattering"));

                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<float>("particle-scattering"));

                TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<Vector3d>("light-wavelengths"));

                TrySetData(DA, outputs[index].Param.Name, () => texture.GetFieldValue<float>("exposure"));
            }
        }

        /// <summary>
        /// Rebuilds a sun from the texture's own location and date fields, the same fields written
        /// from the Sun input above.
        /// </summary>
        private ModelRenderSun GetSun(RenderTexture texture)
        {
            // A null texture, a missing Fields collection or a missing use-document-sun field all
            // count as using the document sun, so these cases return no sun.
            if (texture?.Fields?.GetField("use-document-sun")?.GetValue<bool>() ?? true)
            {
                return null;
            }

            // Manual is set to false on the rebuilt sun, which then carries only a location and a
            // date.
            var attribs = new ModelRenderSun.Attributes
            {
                Manual = false
            };

            var latlong = texture.Fields.GetField("latlong").GetValue<Vector2d>();
            // An invalid stored location leaves latitude and longitude unset rather than copying
            // bad values. X maps to latitude and Y to longitude, matching the write above.
            if (latlong.IsValid)
            {
                attribs.Latitude = latlong.X;
                attribs.Longitude = latlong.Y;
            }

            // The stored date is always copied, even when the location was skipped.
            attribs.DateTime = texture.Fields.GetField("date").GetValue<DateTime>();

            // The attributes are turned back into model data so the result can be sent to the Sun
            // output.
            return attribs.ToModelData() as ModelRenderSun;
        }
        #endregion
    }
}
