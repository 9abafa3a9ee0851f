/*
 * Registers a hidden Grasshopper parameter that carries ModelExportOptions values.
 */
using Grasshopper;
using Grasshopper.Kernel;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.FileIO.Params
{
    public class Param_ModelExportOptions : GH_Param<ModelExportOptions>
    {
        public override Guid ComponentGuid => new Guid("{1F5B19A3-8259-4746-ABDC-E28C2507C817}");

        /// <summary>
        /// Hidden exposure keeps the parameter off the toolbar.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.hidden;

        protected override Bitmap Icon => My.Resources.Res_ObjectIcons.Param_Generic_24x24;

        public Param_ModelExportOptions() : base(
            "Export Options",
            "EOptions",
            "Contains a collection of export options",
            ModuleOptions.ComponentsCategory,
            ModuleOptions.ContentSubcategory,
            GH_ParamAccess.item)
        { }

        /// <summary>
        /// Incoming data is converted through ModelExportOptions.Cast; anything Cast cannot map
        /// becomes null.
        /// </summary>
        protected override ModelExportOptions PreferredCast(object data) => ModelExportOptions.Cast(data);
    }
}
