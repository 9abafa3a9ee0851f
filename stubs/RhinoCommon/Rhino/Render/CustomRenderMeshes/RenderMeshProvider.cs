// Stand-in for the host's base of objects that hand custom render meshes to the renderer (nothing renders here):
// providers are kept in a registry until disposed, and by default ask for no custom meshes.
using System;
using System.Collections.Generic;

namespace Rhino.Render.CustomRenderMeshes
{
    public abstract class RenderMeshProvider
    {
        static readonly List<RenderMeshProvider> s_registered = new List<RenderMeshProvider>();
        bool m_disposed;

        protected RenderMeshProvider() { }

        [Flags]
        public enum Flags { None = 0 }

        public virtual string Name => GetType().Name;

        /// <summary>True when the provider has meshes of its own for the object in the viewport.</summary>
        public virtual bool HasCustomRenderMeshes(Geometry.MeshType mt, DocObjects.ViewportInfo vp, RhinoDoc doc, Guid objectId, ref Flags flags, PlugIns.PlugIn plugin, Display.DisplayPipelineAttributes attrs) { return false; }
        public virtual CustomRenderMeshes.RenderMeshes RenderMeshes(Geometry.MeshType mt, DocObjects.ViewportInfo vp, RhinoDoc doc, Guid objectId, List<DocObjects.InstanceObject> ancestry, ref Flags flags, CustomRenderMeshes.RenderMeshes previousPrimitives, PlugIns.PlugIn plugin, Display.DisplayPipelineAttributes attrs) { return null; }

        /// <summary>Adds the provider to the renderer's list; false when it is null, disposed or already there.</summary>
        public static bool RegisterProvider(RenderMeshProvider provider, PlugIns.PlugIn plugin)
        {
            if (provider == null || provider.m_disposed) return false;
            lock (s_registered)
            {
                if (s_registered.Contains(provider)) return false;
                s_registered.Add(provider);
                return true;
            }
        }
        /// <summary>The providers registered and not disposed.</summary>
        internal static RenderMeshProvider[] Registered { get { lock (s_registered) return s_registered.ToArray(); } }

        /// <summary>Takes the provider off the renderer's list for good.</summary>
        public void Dispose()
        {
            m_disposed = true;
            lock (s_registered) s_registered.Remove(this);
        }
    }
}
