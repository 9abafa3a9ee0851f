/*
 * Turns a code object into a Grasshopper component's behaviour. RegisterInputs and RegisterOutputs
 * add one generic parameter for each of the code's inputs and outputs, in the code's order. Solve
 * relies on that same order: it reads input i from component slot i, runs the code in a fresh
 * context named after the component, and writes output i back to slot i. The code object is shared
 * by every solve of the component, and each solve gets its own run context.
 */
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Execution;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// A component script: the code's inputs and outputs become the component's parameters, and a
  /// solve runs the code with the inputs' values and hands its outputs to the component.
  /// </summary>
  public sealed class Grasshopper1Script : IGrasshopper1Script
  {
    readonly Code m_code;

    public Grasshopper1Script(Code code) => m_code = code;

    public string Title => m_code.Title;

    public ImageSet Image { get; set; }

    public Code.ReferenceSet References => m_code.References;

    public Code.LanguageLibrarySet Libraries => m_code.Libraries;

    public void RegisterInputs(GH_Component component)
    {
      // Inputs are item access and optional, so a component with unconnected inputs still solves;
      // those inputs reach the code as null.
      foreach (Param param in m_code.Inputs)
        component.Params.RegisterInputParam(new Param_GenericObject { Name = param.Name, NickName = param.Name, Description = param.Description, Access = GH_ParamAccess.item, Optional = true });
    }

    public void RegisterOutputs(GH_Component component)
    {
      foreach (Param param in m_code.Outputs)
        component.Params.RegisterOutputParam(new Param_GenericObject { Name = param.Name, NickName = param.Name, Description = param.Description });
    }

    public void Solve(GH_Component component, IGH_DataAccess access)
    {
      var context = new RunContext(component.Name);
      var inputs = m_code.Inputs.ToArray();
      for (int i = 0; i < inputs.Length; i++)
      {
        // Starts as null so an empty or missing input stays null instead of keeping a value from
        // an earlier slot.
        IGH_Goo goo = null;
        access.GetData(i, ref goo);
        context.Inputs[inputs[i].Name] = goo?.ScriptVariable();
      }
      var outputs = m_code.Outputs.ToArray();
      // Each output name is set in the context before the run so that the code has every declared
      // output to assign to.
      foreach (Param param in outputs)
        context.Outputs.Set(param.Name);

      m_code.Run(context);

      for (int i = 0; i < outputs.Length; i++)
      {
        // An output the context holds no value for is left unset on the component.
        if (context.Outputs.TryGet(outputs[i].Name, out object value))
          access.SetData(i, value);
      }
    }

    public void Dispose() { }
  }
}
