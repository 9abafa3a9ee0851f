/*
 * A Grasshopper component that builds or edits a Rhino render sun from optional inputs and then
 * splits the resulting sun back into its properties. SolveInstance reads all ten inputs in the
 * order of the inputs array and stops at the first read that fails. If any input holds a value, it
 * starts from the incoming sun's attributes, or fresh attributes when none is given, and
 * overwrites only the supplied fields. It then outputs the sun and each property in the order of
 * the outputs array. VariableParameterMaintenance adds preset named values to the angle inputs.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// The base class supplies the parameters from the Inputs and Outputs arrays and the typed
    /// TryGetData/TrySetData helpers. This class only defines the parameter list, the named presets
    /// and the solve step.
    /// </summary>
    public class Component_Sun : ZuiComponent
    {
        /// <summary>
        /// The order matters because SolveInstance reads inputs by index 0 to 9 and relies on each
        /// index being the expected type. Every input is Optional, so an empty input gives a null
        /// nullable rather than stopping the solve.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ModelRenderSun()
            {
                Name = "Sun",
                NickName = "S",
                Description = "The Rhino sun",
                Optional = true
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_Boolean()
            {
                Name = "Enabled",
                NickName = "E",
                Description = "Defines if the sun is turned on (True) or off (False)",
                Optional = true
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Intensity",
                NickName = "I",
                Description = "Light intensity",
                Optional = true,
                Minimum = 0,
                Validate = Param_Number.Validator.Error
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Time()
            {
                Name = "Date Time",
                NickName = "Dt",
                Description = "The observer's date and time.\r\n"
                              + "This date and time are stored as the local sun time, i.e., the time you see in the Rhino UI under 'Local'.",
                Optional = true
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Boolean()
            {
                Name = "Daylight Saving",
                NickName = "Ds",
                Description = "Is daylight savings turned on",
                Optional = true
            }, ParamRelevance.Tertiary),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Daylight Saving Minutes",
                NickName = "Dsm",
                Description = "Daylight saving time in minutes",
                Optional = true
            }, ParamRelevance.Tertiary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Time Zone",
                NickName = "Tz",
                Description = "Offset from UTC+00:00",
                Optional = true,
            }, ParamRelevance.Secondary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Latitude",
                NickName = "La",
                Description = "Latitude on Earth.",
                Optional = true,
                AngleParameter = true,
                UseDegrees = true,
                Minimum = -0.25,
                Maximum = 0.25,
                Validate = Param_Number.Validator.Error
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Longitude",
                NickName = "Lo",
                Description = "Longitude on Earth.",
                Optional = true,
                AngleParameter = true,
                UseDegrees = true,
                Minimum = -0.5,
                Maximum = +0.5,
                Validate = Param_Number.Validator.Wrap
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number()
            {
                Name = "North",
                NickName = "N",
                Description = "The angle of North.\r\n"
                              + "North is the angle between positive World X axis and model North, as measured on World XY plane.",
                Optional = true,
                AngleParameter = true,
                UseDegrees = true,
                Minimum = +0.0,
                Maximum = +1.0,
                Validate = Param_Number.Validator.Wrap
            }, ParamRelevance.Secondary)
        };

        /// <summary>
        /// Mirrors the inputs one for one. SolveInstance fills these with a running counter, so
        /// their order must match the order of the TrySetData calls at the end of SolveInstance.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelRenderSun()
            {
                Name = "Sun",
                NickName = "S",
                Description = "The Rhino sun"
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_Boolean()
            {
                Name = "Enabled",
                NickName = "E",
                Description = "Defines if the sun is turned on (True) or off (False)"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Intensity",
                NickName = "I",
                Description = "Light intensity"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Time()
            {
                Name = "Date Time",
                NickName = "Dt",
                Description = "The observer's date and time.\r\n"
                              + "This date and time are stored as the local sun time, i.e., the time you see in the Rhino UI under 'Local'."
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Boolean()
            {
                Name = "Daylight Saving",
                NickName = "Ds",
                Description = "Is daylight savings turned on"
            }, ParamRelevance.Tertiary),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Daylight Saving Minutes",
                NickName = "Dsm",
                Description = "Daylight saving time in minutes"
            }, ParamRelevance.Tertiary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Time Zone",
                NickName = "Tz",
                Description = "Offset from UTC+00:00",
            }, ParamRelevance.Secondary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Latitude",
                NickName = "La",
                Description = "Latitude on Earth.",
                Optional = true,
                AngleParameter = true,
                UseDegrees = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number()
            {
                Name = "Longitude",
                NickName = "Lo",
                Description = "Longitude on Earth.",
                Optional = true,
                AngleParameter = true,
                UseDegrees = true,
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_Number()
            {
                Name = "North",
                NickName = "N",
                Description = "The angle of North.\r\n"
                              + "North is the angle between positive World X axis and model North, as measured on World XY plane.",
                AngleParameter = true,
                UseDegrees = true
            }, ParamRelevance.Secondary)
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        /// <summary>
        /// This GUID identifies the component in saved definitions, so changing it breaks documents
        /// that already use the component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{2a0a5db2-f3e4-4680-9f7a-87cabcc0b165}");

        protected override System.Drawing.Bitmap Icon => Properties.Resources.SunLight_24x24;

        /// <summary>
        /// The name, nickname, description and category/subcategory are passed to ZuiComponent,
        /// which places the component in the toolbar.
        /// </summary>
        public Component_Sun() : base("Sun", "Sun", "Sun from Earth anchor point and date/time.",
            ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory)
        {
        }

        /// <summary>
        /// Inputs and Outputs return the shared static arrays, so every instance of the component
        /// is built from the same definitions.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Runs after the base maintenance and reapplies the preset named values on the Latitude,
        /// Longitude and North inputs. The inputs are found by name, not by index, and any input
        /// that is absent or is not a Param_Number is skipped.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            // Three separate blocks follow, one per input. Each has its own scope, so the names i
            // and p can be reused.
            base.VariableParameterMaintenance();
            {
                // The preset values share the scale of the input limits: 0.25 is labelled North
                // Pole and -0.25 South Pole, the same as Latitude's Minimum and Maximum.
                var i = Params.IndexOfInputParam("Latitude");
                if (i >= 0)
                {
                    var p = Params.Input[i] as Param_Number;
                    if (p != null)
                    {
                        // The list is cleared first so that repeated maintenance calls replace the
                        // presets rather than add duplicate entries.
                        p.ClearNamedValues();
                        p.AddNamedValue(0.25, "North Pole");
                        p.AddNamedValue("Artic Circle", 0.18472222222222223);
                        p.AddNamedValue("Tropic of Cancer", 0.06527777777777778);
                        p.AddNamedValue(0, "Equator");
                        p.AddNamedValue("Tropic of Capricorn", -0.06527777777777778);
                        p.AddNamedValue("Antarctic Circle", -0.18472222222222223);
                        p.AddNamedValue(-0.25, "South Pole");
                    }
                }
            }
            {
                var i = Params.IndexOfInputParam("Longitude");
                if (i >= 0)
                {
                    var p = Params.Input[i] as Param_Number;
                    if (p != null)
                    {
                        p.ClearNamedValues();
                        // On this scale 0.25 is labelled 90°E and 0.5 is labelled 180°, matching
                        // Longitude's limits of -0.5 to +0.5. Values outside that range are set to
                        // use the Wrap validator rather than Error, as Latitude does.
                        p.AddNamedValue(0, "0°");
                        p.AddNamedValue(-0.25, "90°W");
                        p.AddNamedValue(+0.25, "90°E");
                        p.AddNamedValue(+0.50, "180°");
                    }
                }
            }
            {
                // North runs from 0 to 1 on the same scale, and its named values mark each quarter
                // turn, starting from the World +X axis.
                var i = Params.IndexOfInputParam("North");
                if (i >= 0)
                {
                    var p = Params.Input[i] as Param_Number;
                    if (p != null)
                    {
                        p.ClearNamedValues();
                        p.AddNamedValue(0, "+X axis°");
                        p.AddNamedValue(+0.25, "+Y axis");
                        p.AddNamedValue(+0.50, "-X axis");
                        p.AddNamedValue(+0.75, "-Y Axis");
                    }
                }
            }
        }

        /// <summary>
        /// Reads inputs, optionally builds a new sun, then writes outputs. With no sun and no other
        /// input, renderSun stays null and no output is set.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Each TryGetData call passes the parameter's Name and gives back a nullable value
            // that is null when the input is empty. A false return ends the solve at once, before
            // any attribute is changed.
            if (!TryGetData<ModelRenderSun>(DA, inputs[0].Param.Name, out var renderSun))
            {
                return;
            }

            if (!TryGetData<bool>(DA, inputs[1].Param.Name, out bool? enabled))
            {
                return;
            }

            if (!TryGetData<double>(DA, inputs[2].Param.Name, out double? intensity))
            {
                return;
            }

            if (!TryGetData<DateTime>(DA, inputs[3].Param.Name, out DateTime? dateTime))
            {
                return;
            }

            if (!TryGetData<bool>(DA, inputs[4].Param.Name, out bool? daylightSaving))
            {
                return;
            }

            if (!TryGetData<int>(DA, inputs[5].Param.Name, out int? daylightSavingMinutes))
            {
                return;
            }

            if (!TryGetData<double>(DA, inputs[6].Param.Name, out double? timeZone))
            {
                return;
            }

            // Latitude, Longitude and North are the inputs set as angle parameters in degrees, and
            // they are read through TryGetDegrees rather than TryGetData.
            if (!TryGetDegrees(DA, inputs[7].Param.Name, out double? latitude))
            {
                return;
            }

            if (!TryGetDegrees(DA, inputs[8].Param.Name, out double? longitude))
            {
                return;
            }

            if (!TryGetDegrees(DA, inputs[9].Param.Name, out double? north))
            {
                return;
            }

            // If any input was provided then update the sun.
            if (renderSun != null || enabled.HasValue || intensity.HasValue || dateTime.HasValue
                || daylightSaving.HasValue || daylightSavingMinutes.HasValue || timeZone.HasValue || latitude.HasValue || longitude.HasValue || north.HasValue)
            {
                // Starting from the incoming sun's attributes keeps every property that no input
                // overrides. For example, feeding only Intensity returns a copy of that sun with
                // just the intensity changed.
                var attributes = renderSun?.ToAttributes() ?? new ModelRenderSun.Attributes();

                // Manual is set to false on every rebuilt sun, whether or not the incoming sun had
                // it set.
                attributes.Manual = false;

                if (enabled.HasValue)
                {
                    attributes.Enabled = enabled.Value;
                }
                if (intensity.HasValue)
                {
                    attributes.Intensity = intensity.Value;
                }
                if (dateTime.HasValue)
                {
                    // Synchronize the sun and the provided value's time of day if the provided value is a pure date.
                    // Synchronize the sun and the provided value's date if the provided value is a pure time.
                    if (GH_Convert.IsPureDate(dateTime.Value))
                    {
                        // Pure date case: the time of day comes from the attributes' existing
                        // DateTime, or from the active document sun when the attributes have none.
                        // So a date input on its own keeps the current time of day, for example
                        // 14:30, and changes only the day.
                        var time = GH_Convert.CreatePureTime(attributes.DateTime ?? new DateTime(ModelRenderSun.Active.DateTime.Value.TimeOfDay.Ticks));
                        attributes.DateTime = GH_Convert.CombineDateAndTime(dateTime.Value, time);
                    }
                    else if (GH_Convert.IsPureTime(dateTime.Value))
                    {
                        // Pure time case: the calendar date comes from the existing attributes or,
                        // failing that, from the active sun, and it is combined with the supplied
                        // time of day.
                        var date = GH_Convert.CreatePureDate(attributes.DateTime?.Date ?? ModelRenderSun.Active.DateTime.Value.Date);
                        attributes.DateTime = GH_Convert.CombineDateAndTime(date, dateTime.Value);
                    }
                    else
                    {
                        // Full date-time case: the ticks are kept and the Kind is reset to
                        // Unspecified. The clock value is stored as written, with no UTC or local
                        // conversion based on its Kind.
                        attributes.DateTime = new DateTime(dateTime.Value.Ticks, DateTimeKind.Unspecified);
                    }
                }
                if (daylightSaving.HasValue)
                {
                    attributes.DaylightSavingEnabled = daylightSaving.Value;
                }
                if (daylightSavingMinutes.HasValue)
                {
                    attributes.DaylightSavingMinutes = daylightSavingMinutes.Value;
                }
                if (timeZone.HasValue)
                {
                    attributes.TimeZone = timeZone.Value;
                }
                if (latitude.HasValue)
                {
                    attributes.Latitude = latitude.Value;
                }
                if (longitude.HasValue)
                {
                    attributes.Longitude = longitude.Value;
                }
                if (north.HasValue)
                {
                    attributes.North = north.Value;
                }
                // The edited attributes are turned into new model data. The as-cast leaves
                // renderSun null when the result is not a ModelRenderSun, and in that case no
                // output is set.
                renderSun = attributes.ToModelData() as ModelRenderSun;
            }

            // Output the sun
            if (renderSun != null)
            {
                // outputCounter walks the outputs array from 0 to 9, so each call below must stay
                // in the same position as its parameter definition. The three angle outputs use
                // TrySetDegrees, matching how their inputs are read.
                int outputCounter = 0;
                TrySetData(DA, outputs[outputCounter++].Param.Name, () => renderSun);
                TrySetData(DA, outputs[outputCounter++].Param.Name, () => renderSun.Enabled);
                TrySetData(DA, outputs[outputCounter++].Param.Name, () => renderSun.Intensity);
                TrySetData(DA, outputs[outputCounter++].Param.Name, () => renderSun.DateTime);
                TrySetData(DA, outputs[outputCounter++].Param.Name, () => renderSun.DaylightSavingEnabled);
                TrySetData(DA, outputs[outputCounter++].Param.Name, () => renderSun.DaylightSavingMinutes);
                TrySetData(DA, outputs[outputCounter++].Param.Name, () => renderSun.TimeZone);
                TrySetDegrees(DA, outputs[outputCounter++].Param.Name, () => renderSun.Latitude);
                TrySetDegrees(DA, outputs[outputCounter++].Param.Name, () => renderSun.Longitude);
                TrySetDegrees(DA, outputs[outputCounter++].Param.Name, () => renderSun.North);
            }
        }
    }
}
