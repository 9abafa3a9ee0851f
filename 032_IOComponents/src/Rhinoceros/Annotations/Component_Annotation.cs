/*
 * Base class for annotation components. It fills in a default category and subcategory and, while
 * the component is selected, previews any planes on an output named "Plane" as colored axis
 * arrows.
 */
using System.Drawing;
using System.Linq;
using GH_IO.Serialization;

using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    public abstract class Component_Annotation : ZuiComponent
    {
        /// <summary>
        /// A null category or subcategory falls back to the module defaults, so derived classes can
        /// pass only the parts they change.
        /// </summary>
        protected internal Component_Annotation(string name, string nickname, string description, string category = null, string subCategory = null)
            : base(name, nickname, description, category ?? ModuleOptions.ComponentsCategory, subCategory ?? ModuleOptions.AnnotationsSubcategory)
        {
        }

        /// <summary>The category and subcategory given as one path (category first).</summary>
        protected internal Component_Annotation(string name, string nickname, string description, string[] categoryPath)
            : this(name, nickname, description, categoryPath[0], categoryPath.Length > 1 ? categoryPath[1] : null)
        {
        }

        public override void DrawViewportWires(Grasshopper.Kernel.IGH_PreviewArgs args)
        {
            base.DrawViewportWires(args);

            if (Attributes.Selected)
            {
                // The output is found by name, so components without a "Plane" output draw only
                // the base preview.
                var pi = Params.IndexOfOutputParam("Plane");

                if (pi < 0)
                {
                    return;
                }

                // AllData(true) skips null items. Only valid planes are drawn, with their X, Y and
                // Z axes in dark red, dark green and dark blue.
                foreach (var pln in Params.Output[pi].VolatileData.AllData(true).OfType<Grasshopper.Kernel.Types.GH_Plane>())
                {
                    if (pln.Value.IsValid)
                    {
                        var p = pln.Value;
                        args.Display.DrawDirectionArrow(p.Origin, p.XAxis, Color.DarkRed);
                        args.Display.DrawDirectionArrow(p.Origin, p.YAxis, Color.DarkGreen);
                        args.Display.DrawDirectionArrow(p.Origin, p.ZAxis, Color.DarkBlue);
                    }
                }
            }
        }
    }
}
