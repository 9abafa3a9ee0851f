using System;
using Grasshopper.Kernel;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Display;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// The script of a component of a built Grasshopper 1 plug-in: it gives the component its
  /// parameters and solves it.
  /// </summary>
  public interface IGrasshopper1Script : IDisposable
  {
    string Title { get; }

    ImageSet Image { get; }

    Code.ReferenceSet References { get; }

    Code.LanguageLibrarySet Libraries { get; }

    void RegisterInputs(GH_Component component);

    void RegisterOutputs(GH_Component component);

    void Solve(GH_Component component, IGH_DataAccess access);
  }
}
