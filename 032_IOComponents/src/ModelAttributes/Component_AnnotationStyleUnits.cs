/*
 * Defines a Grasshopper component that builds or edits the units settings of an annotation style.
 * SolveInstance reads an optional existing settings value plus thirteen optional overrides, in the
 * order of the inputs table. It starts from that value's attributes, or fresh ones when none is
 * given, and replaces each attribute whose override was supplied. Negative resolutions and
 * fraction scales are raised to zero, and the fraction scale is turned from a percentage into a
 * fraction. Every enum-backed attribute is checked against its Rhino enumeration before anything
 * is written. The outputs table mirrors the inputs, so the merged settings come out both as one
 * value and as separate attributes, with enum members shown as their integers.
 */
using System;
using System.Drawing;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// Gets its parameter tables, icon and identity from the members below and does all of its work
    /// in SolveInstance; ZuiComponent is the base class that receives these definitions through the
    /// Inputs and Outputs overrides.
    /// </summary>
    public class Component_AnnotationStyleUnits : ZuiComponent
    {
        /// <summary>
        /// The position of each definition in this table is significant: SolveInstance walks it
        /// with a running index and reads the inputs in exactly this order, so adding, removing or
        /// reordering an entry needs the matching TryGetData line moved with it. The first entry
        /// carries the existing settings and is marked Binding; all later entries are optional
        /// overrides marked Primary. In the descriptions, the "{0:D}" format writes each enum
        /// member as its underlying integer, so each listed number is the value a user types into
        /// that integer input.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_AnnotationUnitsSettings
                {
                    Name = "Units Settings",
                    NickName = "U",
                    Description = "Units Settings",
                    Optional = true
                },
                ParamRelevance.Binding
            ),

            new ParamDefinition
            (
                new Param_Integer
                {
                    Name = "Length Units Format",
                    NickName = "Lu",
                    Description = "Length units format: " + Environment.NewLine +
                    String.Format("{0:D}) Decimal model units" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.ModelUnits) +
                    String.Format("{0:D}) Fractional inches" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.InchesFractional) +
                    String.Format("{0:D}) Fractional feet and inches" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.FeetAndInches) +
                    String.Format("{0:D}) Decimal millimeters" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Millmeters) +
                    String.Format("{0:D}) Decimal centimeters" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Centimeters) +
                    String.Format("{0:D}) Decimal meters" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Meters) +
                    String.Format("{0:D}) Decimal kilometers" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Kilometers) +
                    String.Format("{0:D}) Decimal inches" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.InchesDecimal) +
                    String.Format("{0:D}) Decimal feet" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.FeetDecimal) +
                    String.Format("{0:D}) Decimal miles", Rhino.DocObjects.DimensionStyle.LengthDisplay.Miles),
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Length Factor",
                    NickName = "Lf",
                    Description = "Length factor",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Linear Resolution",
                    NickName = "Lr",
                    Description = "Linear resolution",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Roundoff",
                    NickName = "R",
                    Description = "Roundoff",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_String()
                {
                    Name = "Prefix",
                    NickName = "P",
                    Description = "Prefix",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_String()
                {
                    Name = "Suffix",
                    NickName = "S",
                    Description = "Suffix",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Zero Suppression",
                    NickName = "Zs",
                    Description =
                    "Angle zero suppression: " + Environment.NewLine +
                    String.Format("{0:D}) No zero suppression" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.None) +
                    String.Format("{0:D}) Suppress leading zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeading) +
                    String.Format("{0:D}) Suppress trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressTrailing) +
                    String.Format("{0:D}) Suppress leading and trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeadingAndTrailing) +
                    String.Format("{0:D}) Suppress zero feet" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeet) +
                    String.Format("{0:D}) Suppress zero inches." + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroInches) +
                    String.Format("{0:D}) Suppress zero feet and zero inches", Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeetAndZeroInches),
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Fraction Format",
                    NickName = "Ff",
                    Description =
                    "Fraction format: " + Environment.NewLine +
                    String.Format("{0:D}) No stacking" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.StackDisplayFormat.None) +
                    String.Format("{0:D}) Stack with horizontal line" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.StackDisplayFormat.StackHorizontal) +
                    String.Format("{0:D}) Stack with angled line", Rhino.DocObjects.DimensionStyle.StackDisplayFormat.StackDiagonal),
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Fraction Height Scale",
                    NickName = "Fs",
                    Description = "Fraction height scale (percentage)",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Angular Units Format",
                    NickName = "Au",
                    Description =
                    "Angular units format: " + Environment.NewLine +
                    String.Format("{0:D}) Decimal degrees" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.DecimalDegrees) +
                    String.Format("{0:D}) Degrees minutes seconds" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.DegMinSec) +
                    String.Format("{0:D}) Decimal radians" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.Radians) +
                    String.Format("{0:D}) Decimal gradians", Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.Grads),
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Angle Resolution",
                    NickName = "Ar",
                    Description = "Angle resolution",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Angle Roundoff",
                    NickName = "Ao",
                    Description = "Roundoff",
                    Optional = true
                },
                ParamRelevance.Primary
            ),

            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Angle Zero Suppression",
                    NickName = "Az",
                    Description =
                    "Angle zero suppression: " + Environment.NewLine +
                    String.Format("{0:D}) No zero suppression" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.None) +
                    String.Format("{0:D}) Suppress leading zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeading) +
                    String.Format("{0:D}) Suppress trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressTrailing) +
                    String.Format("{0:D}) Suppress leading and trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeadingAndTrailing) +
                    String.Format("{0:D}) Suppress zero feet" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeet) +
                    String.Format("{0:D}) Suppress zero inches." + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroInches) +
                    String.Format("{0:D}) Suppress zero feet and zero inches", Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeetAndZeroInches),
                    Optional = true
                },
                ParamRelevance.Primary
            ),
        };

        /// <summary>
        /// Mirrors the inputs table one for one, with the same names and order, and SolveInstance
        /// fills it with a second running index, so the two tables and the output calls must be
        /// kept in step when a parameter changes. Enum-valued attributes go out through integer
        /// parameters, which matches the numbers listed in their descriptions.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AnnotationUnitsSettings()
            {
                Name = "Units Settings",
                NickName = "U",
                Description = "Units Settings"
            },
            ParamRelevance.Binding
            ),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Length Units Format",
                NickName = "Lu",
                Description =
                    "Length units format: " + Environment.NewLine +
                    String.Format("{0:D}) Decimal model units" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.ModelUnits) +
                    String.Format("{0:D}) Fractional inches" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.InchesFractional) +
                    String.Format("{0:D}) Fractional feet and inches" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.FeetAndInches) +
                    String.Format("{0:D}) Decimal millimeters" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Millmeters) +
                    String.Format("{0:D}) Decimal centimeters" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Centimeters) +
                    String.Format("{0:D}) Decimal meters" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Meters) +
                    String.Format("{0:D}) Decimal kilometers" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.Kilometers) +
                    String.Format("{0:D}) Decimal inches" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.InchesDecimal) +
                    String.Format("{0:D}) Decimal feet" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.LengthDisplay.FeetDecimal) +
                    String.Format("{0:D}) Decimal miles", Rhino.DocObjects.DimensionStyle.LengthDisplay.Miles)
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Number()
            {
                Name = "Length Factor",
                NickName = "Lf",
                Description = "Length factor"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Linear Resolution",
                NickName = "Lr",
                Description = "Linear resolution"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Number()
            {
                Name = "Roundoff",
                NickName = "R",
                Description = "Roundoff"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_String()
            {
                Name = "Prefix",
                NickName = "P",
                Description = "Prefix"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_String()
            {
                Name = "Suffix",
                NickName = "S",
                Description = "Suffix"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Zero Suppression",
                NickName = "Zs",
                Description =
                    "Angle zero suppression: " + Environment.NewLine +
                    String.Format("{0:D}) No zero suppression" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.None) +
                    String.Format("{0:D}) Suppress leading zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeading) +
                    String.Format("{0:D}) Suppress trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressTrailing) +
                    String.Format("{0:D}) Suppress leading and trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeadingAndTrailing) +
                    String.Format("{0:D}) Suppress zero feet" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeet) +
                    String.Format("{0:D}) Suppress zero inches." + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroInches) +
                    String.Format("{0:D}) Suppress zero feet and zero inches", Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeetAndZeroInches)
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Fraction Format",
                NickName = "Ff",
                Description =
                    "Fraction format: "  + Environment.NewLine +
                    String.Format("{0:D}) No stacking" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.StackDisplayFormat.None) +
                    String.Format("{0:D}) Stack with horizontal line" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.StackDisplayFormat.StackHorizontal) +
                    String.Format("{0:D}) Stack with angled line", Rhino.DocObjects.DimensionStyle.StackDisplayFormat.StackDiagonal)
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Number()
            {
                Name = "Fraction Height Scale",
                NickName = "Fs",
                Description = "Fraction height scale (percentage)"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Angular Units Format",
                NickName = "Au",
                Description =
                    "Angular units format: " + Environment.NewLine +
                    String.Format("{0:D}) Decimal degrees" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.DecimalDegrees) +
                    String.Format("{0:D}) Degrees minutes seconds" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.DegMinSec) +
                    String.Format("{0:D}) Decimal radians" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.Radians) +
                    String.Format("{0:D}) Decimal gradians", Rhino.DocObjects.DimensionStyle.AngleDisplayFormat.Grads)
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Angle Resolution",
                NickName = "Ar",
                Description = "Angle resolution"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Number()
            {
                Name = "Angle Roundoff",
                NickName = "Ao",
                Description = "Roundoff"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(new Param_Integer()
            {
                Name = "Angle Zero Suppression",
                NickName = "Az",
                Description =
                    "Angle zero suppression: " + Environment.NewLine +
                    String.Format("{0:D}) No zero suppression" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.None) +
                    String.Format("{0:D}) Suppress leading zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeading) +
                    String.Format("{0:D}) Suppress trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressTrailing) +
                    String.Format("{0:D}) Suppress leading and trailing zeros" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressLeadingAndTrailing) +
                    String.Format("{0:D}) Suppress zero feet" + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeet) +
                    String.Format("{0:D}) Suppress zero inches." + Environment.NewLine, Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroInches) +
                    String.Format("{0:D}) Suppress zero feet and zero inches", Rhino.DocObjects.DimensionStyle.ZeroSuppression.SuppressZeroFeetAndZeroInches)
            },
            ParamRelevance.Primary
            )
        };


        /// <summary>
        /// Sets which exposure group of the toolbar panel the component is placed in.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        /// <summary>
        /// Grasshopper matches saved definitions to this component by this GUID, so it has to stay
        /// fixed once files using the component exist.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{2eccca8b-b190-4eef-9ead-0659ac1ef900}");
        /// <summary>
        /// The icon is loaded by name through UIUtility, so the name has to match an SVG resource
        /// the loader can find.
        /// </summary>
        protected override Bitmap Icon => UIUtility.LoadSVG("UnitsAttribute");

        /// <summary>
        /// Passes the display name, nickname, description, category and subcategory to the base
        /// class. The category comes from ModuleOptions instead of a literal.
        /// </summary>
        public Component_AnnotationStyleUnits() : base
        (
            "Annotation Units Settings",
            "AS-Units",
            "Annotation Style Units Settings",
            ModuleOptions.ComponentsCategory,
            "Annotations"
        )
        {
        }
        /// <summary>
        /// Hands the shared static table to the base class. The definitions are built once per type
        /// and are not rebuilt for each instance.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        /// <summary>
        /// Like Inputs, this returns the static outputs table whose order SolveInstance depends on.
        /// </summary>
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Works in four stages: read every input, clamp negative numbers, merge the overrides into
        /// the incoming or fresh attributes, then validate the enum fields and write every output.
        /// Any validation error returns before the output stage, so none of the outputs are set on
        /// that solve.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Each read below advances this index, so parameter names are looked up by position in
            // the inputs table and not by a literal string.
            int inIndex = 0;

            // When reading the settings input fails, the solve stops here, before any override is
            // read or any output set. An unwired optional input still reaches the override stage
            // with attributesValue null.
            if (!TryGetData(DA, inputs[inIndex++].Param.Name, out AnnotationUnitsSettings? attributesValue))
                return;

            // The integer on Lu is read straight into the LengthDisplay enum. Whether it names a
            // real member is checked only after the merge, further down.
            TryGetData(DA, inputs[inIndex++].Param.Name, out Rhino.DocObjects.DimensionStyle.LengthDisplay? lengthUnitsFormatValue);
            // Like every override that follows, the length factor is read into a nullable, so null
            // means the input supplied nothing and the incoming attribute is kept.
            TryGetData(DA, inputs[inIndex++].Param.Name, out double? lengthFactorValue);
            // Linear resolution may arrive negative here; the clamp below handles that case before
            // the merge.
            TryGetData(DA, inputs[inIndex++].Param.Name, out int? linearResolutionValue);
            // Roundoff is passed through with no range check.
            TryGetData(DA, inputs[inIndex++].Param.Name, out double? roundoffValue);
            // Prefix and suffix are read as strings; the merge below handles null and empty
            // strings differently from the other overrides.
            TryGetData(DA, inputs[inIndex++].Param.Name, out string? prefixValue);
            TryGetData(DA, inputs[inIndex++].Param.Name, out string? suffixValue);
            // Zs is read as the same ZeroSuppression enum as Az and is checked against that enum
            // after the merge.
            TryGetData(DA, inputs[inIndex++].Param.Name, out Rhino.DocObjects.DimensionStyle.ZeroSuppression? zeroSuppressionValue);
            // Ff is read as StackDisplayFormat, so its valid integers are the three listed in its
            // description.
            TryGetData(DA, inputs[inIndex++].Param.Name, out Rhino.DocObjects.DimensionStyle.StackDisplayFormat? fractionFormatValue);
            // The fraction height scale arrives as a percentage and is converted to a fraction
            // during the merge.
            TryGetData(DA, inputs[inIndex++].Param.Name, out double? fractionHeightScaleValue);
            // Au is read as AngleDisplayFormat and validated after the merge like the other enum
            // inputs.
            TryGetData(DA, inputs[inIndex++].Param.Name, out Rhino.DocObjects.DimensionStyle.AngleDisplayFormat? angularUnitsFormatValue);
            // Angle resolution is clamped at zero below, in the same way as the linear resolution.
            TryGetData(DA, inputs[inIndex++].Param.Name, out int? angleResolutionValue);
            // Angle roundoff, like length roundoff, is not range-checked.
            TryGetData(DA, inputs[inIndex++].Param.Name, out double? angleRoundoffValue);
            // This is the last input, so after this read inIndex equals the length of the inputs
            // table.
            TryGetData(DA, inputs[inIndex++].Param.Name, out Rhino.DocObjects.DimensionStyle.ZeroSuppression? angleZeroSuppressionValue);

            // Lifted comparison on a nullable gives false when the value is null, so an unwired
            // input stays null and still falls through to the existing attribute. A supplied -2
            // becomes 0.
            if (linearResolutionValue < 0)  linearResolutionValue = 0;
            // A negative percentage becomes 0, which gives a stored scale of 0 after the
            // percentage conversion.
            if (fractionHeightScaleValue < 0) fractionHeightScaleValue = 0;
            // Same clamp for angle resolution, for example -1 becomes 0.
            if (angleResolutionValue < 0) angleResolutionValue = 0;

            // The merge is done on an attributes object taken from the incoming settings, so
            // overrides change only the fields they supply. With no settings wired, every field
            // begins with the default value of a new Attributes instance.
            var current = attributesValue?.ToAttributes() ?? new AnnotationUnitsSettings.Attributes();
            // Each ?? line keeps the current value when its override is null. With an incoming
            // factor of 2, an unwired Lf leaves 2 and Lf = 0.5 gives 0.5.
            current.LengthFactor = lengthFactorValue ?? current.LengthFactor;
            // The clamped value is used here, so a negative input stored as 0 replaces the
            // existing resolution rather than leaving it unchanged.
            current.LengthResolution = linearResolutionValue ?? current.LengthResolution;
            // Same override rule for the length roundoff.
            current.LengthRoundoff = roundoffValue ?? current.LengthRoundoff;
            // The clamped angle resolution replaces the current one whenever Ar was supplied.
            current.AngleResolution = angleResolutionValue ?? current.AngleResolution;
            // Same override rule for the angle roundoff.
            current.AngleRoundoff = angleRoundoffValue ?? current.AngleRoundoff;

            // The enum overrides are merged before validation, so an invalid integer is stored
            // into current at this point and rejected only by the checks below.
            current.LengthDisplay = lengthUnitsFormatValue ?? current.LengthDisplay;
            // Same override rule for the fraction stacking format.
            current.StackFractionFormat = fractionFormatValue ?? current.StackFractionFormat;
            // Same override rule for the angle display format.
            current.AngleFormat = angularUnitsFormatValue ?? current.AngleFormat;
            // The Zs input maps to the length zero suppression attribute.
            current.LengthZeroSuppression = zeroSuppressionValue ?? current.LengthZeroSuppression;
            // The Az input maps to the angle zero suppression attribute, using the same enum as
            // Zs.
            current.AngleZeroSuppression = angleZeroSuppressionValue ?? current.AngleZeroSuppression;

            // Unlike the ?? merges, an empty string is treated the same as no input, so the prefix
            // can be replaced only with non-empty text and cannot be set to empty through this
            // input.
            if (string.IsNullOrEmpty(prefixValue)) current.LengthPrefix = current.LengthPrefix;
            else current.LengthPrefix = prefixValue;

            // Same rule for the suffix: null or empty keeps the current suffix, and any other text
            // replaces it.
            if (string.IsNullOrEmpty(suffixValue)) current.LengthSuffix = current.LengthSuffix;
            else current.LengthSuffix = suffixValue;

            // A supplied percentage is scaled to a fraction, so 25 is stored as 0.25 and a clamped
            // negative is stored as 0. When nothing is supplied, the stored scale is left as it
            // was.
            if (fractionHeightScaleValue == null) current.StackHeightScale = current.StackHeightScale;
            else current.StackHeightScale = fractionHeightScaleValue * 0.01;

            // Validation runs on the merged attributes, so an undefined value that came in with
            // the settings input is rejected as well as one typed on Lu. A null field is allowed
            // and passes.
            if (current.LengthDisplay != null && !Enum.IsDefined(typeof(Rhino.DocObjects.DimensionStyle.LengthDisplay), current.LengthDisplay))
            {
                // The enum is cast to int so the message shows the raw number that failed, for
                // example '42'. The return then leaves all outputs unset.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid length units format value", (int)current.LengthDisplay));
                return;
            }

            // Checks the merged fraction format against the StackDisplayFormat members.
            if (current.StackFractionFormat != null && !Enum.IsDefined(typeof(Rhino.DocObjects.DimensionStyle.StackDisplayFormat), current.StackFractionFormat))
            {
                // Reports the failing integer and stops before any output is written.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid fraction format value", (int)current.StackFractionFormat));
                return;
            }

            // Checks the merged angle format against the AngleDisplayFormat members.
            if (current.AngleFormat != null && !Enum.IsDefined(typeof(Rhino.DocObjects.DimensionStyle.AngleDisplayFormat), current.AngleFormat))
            {
                // Same error-and-return pattern for the angle format.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid angular units format value", (int)current.AngleFormat));
                return;
            }

            // The length zero suppression is checked against the ZeroSuppression enum.
            if (current.LengthZeroSuppression != null && !Enum.IsDefined(typeof(Rhino.DocObjects.DimensionStyle.ZeroSuppression), current.LengthZeroSuppression))
            {
                // The first failing check ends the solve, so at most one of these enum errors is
                // reported per solve.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid zero suppression value", (int)current.LengthZeroSuppression));
                return;
            }

            // Angle zero suppression is checked against the same ZeroSuppression enum as the
            // length value.
            if (current.AngleZeroSuppression != null && !Enum.IsDefined(typeof(Rhino.DocObjects.DimensionStyle.ZeroSuppression), current.AngleZeroSuppression))
            {
                // This is the last validation; reaching the output stage means every non-null enum
                // field names a defined member.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid angle zero suppression value", (int)current.AngleZeroSuppression));
                return;
            }

            // Outputs are addressed by position in the outputs table, just as inputs were, so the
            // calls below must follow that table's order.
            int outIndex = 0;
            // Each value is passed as a lambda, and the first output rebuilds a settings value
            // from the merged attributes with ToModelData.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.ToModelData());
            // The enum goes out as its integer, the same number listed in the description. A null
            // display stays null and is not written as 0.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.LengthDisplay == null ? (int?)null : (int)(Rhino.DocObjects.DimensionStyle.LengthDisplay)current.LengthDisplay);
            // The merged factor is written as it stands, whether it came from Lf or from the
            // incoming settings.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.LengthFactor);
            // Writes the possibly clamped linear resolution.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.LengthResolution);
            // Writes the merged length roundoff.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.LengthRoundoff);
            // The prefix written here is the original one when the input was empty, following the
            // merge rule above.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.LengthPrefix);
            // Same for the suffix.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.LengthSuffix);
            // Zero suppression goes out as a nullable integer, so an unset value gives null and
            // not 0.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.LengthZeroSuppression == null ? (int?)null : (int?)(Rhino.DocObjects.DimensionStyle.ZeroSuppression)current.LengthZeroSuppression);
            // The stacking format is converted back to its integer in the same way, with null kept
            // as null.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.StackFractionFormat == null ? (int?)null : (int?)(Rhino.DocObjects.DimensionStyle.StackDisplayFormat)current.StackFractionFormat);
            // The stored fraction is converted back to a percentage for output. An input of
            // 70 therefore comes out as 70.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.StackHeightScale * 100.0);
            // The angle format is written as its integer, matching the list in the Au description.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.AngleFormat == null ? (int?)null : (int?)(Rhino.DocObjects.DimensionStyle.AngleDisplayFormat)current.AngleFormat);
            // Writes the possibly clamped angle resolution.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.AngleResolution);
            // Writes the merged angle roundoff.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.AngleRoundoff);
            // This is the last output, the angle zero suppression as a nullable integer, and it
            // closes the one-for-one mapping to the outputs table.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => current.AngleZeroSuppression == null ? (int?)null : (int?)(Rhino.DocObjects.DimensionStyle.ZeroSuppression)current.AngleZeroSuppression);
        }
    }
}
