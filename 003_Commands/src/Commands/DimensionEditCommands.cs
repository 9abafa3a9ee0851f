/*
 * Four edit commands for linear, angular, ordinate and radial dimensions. Each binds the generic
 * dimension-edit base to one Rhino dimension object type and its geometry type. Each supplies a
 * localized prompt and title, a help page path, and factories that create a fresh view model or
 * panel on every call. DimensionGetObject is the picker the base class uses: it rejects any object
 * whose runtime type or geometry type differs from the pair the command was built with.
 */
using Eto.Forms;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;

#pragma warning disable 1591

namespace Commands.Commands
{
    /// <summary>
    /// Linear dimension editing: the base picks only linear dimension objects and builds the linear
    /// view model and panel from the overrides below.
    /// </summary>
    [CommandStyle(Style.ScriptRunner)]
    public class LinearDimensionEditCommand : DimensionEditCommand<LinearDimensionObject, LinearDimension>
    {
        public override string EnglishName => LOC.COMMANDNAME("LinearDimensionEdit");
        protected override string CommandPrompt => Localization.LocalizeString("Linear Dimension to Edit", 8);
        protected override string DialogTitle => Localization.LocalizeString("Edit Linear Dimension", 642);
        /// <summary>
        /// The array is the set of picked objects the base class passes in, so the view model edits
        /// those objects.
        /// </summary>
        internal override AnnotationViewModel AnnotationViewModel(RhinoDoc doc, LinearDimensionObject[] ay)
        {
            return new LinearDimensionViewModel(0U, doc, ay, Cep.Edit);
        }
        /// <summary>
        /// Expression-bodied, so every read builds a new panel rather than reusing one.
        /// </summary>
        internal override AnnotationPanel AnnotationPanel => new LinearDimensionPanel(false);
        internal override AnnotationV9ViewModel AnnotationV9ViewModel(RhinoDoc doc, LinearDimensionObject[] ay)
        {
            return new LinearDimensionV9ViewModel(0U, doc, ay, Cep.Edit);
        }
        internal override AnnotationV9Panel AnnotationV9Panel => new LinearDimensionV9Panel(false);

        /// <summary>
        /// Relative help path passed to RhinoHelp.Show when the dialog's Help button is clicked.
        /// </summary>
        protected override string HelpLink => "commands/dim.htm";
    }
    /// <summary>
    /// Same pattern as the linear command, bound to angular dimension objects and geometry, with
    /// its own prompt, title and help page.
    /// </summary>
    [CommandStyle(Style.ScriptRunner)]
    public class AngularDimensionEditCommand : DimensionEditCommand<AngularDimensionObject, AngularDimension>
    {
        public override string EnglishName => LOC.COMMANDNAME("AngularDimensionEdit");
        protected override string CommandPrompt => Localization.LocalizeString("Angular Dimension to Edit", 643);
        protected override string DialogTitle => Localization.LocalizeString("Edit Angular Dimension", 644);
        internal override AnnotationViewModel AnnotationViewModel(RhinoDoc doc, AngularDimensionObject[] ay)
        {
            return new AngularDimensionViewModel(0U, doc, ay, Cep.Edit);
        }
        internal override AnnotationPanel AnnotationPanel => new AngularDimensionPanel(false);
        internal override AnnotationV9ViewModel AnnotationV9ViewModel(RhinoDoc doc, AngularDimensionObject[] ay)
        {
            return new AngularDimensionV9ViewModel(0U, doc, ay, Cep.Edit);
        }
        internal override AnnotationV9Panel AnnotationV9Panel => new AngularDimensionV9Panel(false);

        protected override string HelpLink => "commands/dimangle.htm";
    }
    /// <summary>
    /// Same pattern again for ordinate dimensions; only the types, strings and help page differ.
    /// </summary>
    [CommandStyle(Style.ScriptRunner)]
    public class OrdinateDimensionEditCommand : DimensionEditCommand<OrdinateDimensionObject, OrdinateDimension>
    {
        public override string EnglishName => LOC.COMMANDNAME("OrdinateDimensionEdit");
        protected override string CommandPrompt => Localization.LocalizeString("Ordinate Dimension to Edit", 645);
        protected override string DialogTitle => Localization.LocalizeString("Edit Ordinate Dimension", 704);
        internal override AnnotationViewModel AnnotationViewModel(RhinoDoc doc, OrdinateDimensionObject[] ay)
        {
            return new OrdinateDimensionViewModel(0U, doc, ay, Cep.Edit);
        }
        internal override AnnotationPanel AnnotationPanel => new OrdinateDimensionPanel(false);
        internal override AnnotationV9ViewModel AnnotationV9ViewModel(RhinoDoc doc, OrdinateDimensionObject[] ay)
        {
            return new OrdinateDimensionV9ViewModel(0U, doc, ay, Cep.Edit);
        }
        internal override AnnotationV9Panel AnnotationV9Panel => new OrdinateDimensionV9Panel(false);
        protected override string HelpLink => "commands/dimordinate.htm";
    }
    /// <summary>
    /// Same pattern for radial dimensions.
    /// </summary>
    [CommandStyle(Style.ScriptRunner)]
    public class RadialDimensionEditCommand : DimensionEditCommand<RadialDimensionObject, RadialDimension>
    {
        public override string EnglishName => LOC.COMMANDNAME("RadialDimensionEdit");
        protected override string CommandPrompt => Localization.LocalizeString("Radial Dimension to Edit", 705);
        protected override string DialogTitle => Localization.LocalizeString("Edit Radial Dimension", 706);
        internal override AnnotationViewModel AnnotationViewModel(RhinoDoc doc, RadialDimensionObject[] ay)
        {
            return new RadialDimensionViewModel(0U, doc, ay, Cep.Edit);
        }
        internal override AnnotationPanel AnnotationPanel => new RadialDimensionPanel(false);
        internal override AnnotationV9ViewModel AnnotationV9ViewModel(RhinoDoc doc, RadialDimensionObject[] ay)
        {
            return new RadialDimensionV9ViewModel(0U, doc, ay, Cep.Edit);
        }
        internal override AnnotationV9Panel AnnotationV9Panel => new RadialDimensionV9Panel(false);
        protected override string HelpLink => "commands/dimradius.htm";
    }

    /// <summary>
    /// Picker shared by all four commands; the generic arguments choose which dimension kind is
    /// accepted.
    /// </summary>
    public class DimensionGetObject<TObject, TGeometry> : GetObject where TObject:RhinoObject where TGeometry : AnnotationBase
    {
        #region Methods

        public override bool CustomGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
        {
            // A failed cast yields null, so the candidate is rejected. For example, an angular
            // dimension offered to the linear command passes the annotation geometry filter but is
            // refused here.
            if ((rhObject as TObject) == null || (geometry as TGeometry) == null) { return false; }
            // Objects of the right types still face the base class's own filter.
            return base.CustomGeometryFilter(rhObject, geometry, componentIndex);
        }

        #endregion
    }
}
