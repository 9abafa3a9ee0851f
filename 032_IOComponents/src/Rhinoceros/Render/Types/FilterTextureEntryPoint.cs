/*
 * Registers this assembly's custom render content types with Rhino's render system, under the
 * Grasshopper plugin id, as soon as Grasshopper loads, and then lets loading continue.
 */
using System.Reflection;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render.Types
{
    public class FilterTextureEntryPoint : GH_AssemblyPriority
    {
        public override GH_LoadingInstruction PriorityLoad()
        {
            RenderContent.RegisterContent(Assembly.GetExecutingAssembly(), Instances.GrasshopperPluginId);
            return GH_LoadingInstruction.Proceed;
        }
    }
}
