using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Xunit;

namespace Tests
{
  /// <summary>
  /// Component libraries as a user places them: the component server loads the .gha files from
  /// the folder of Grasshopper.dll, components are placed in a document, given stored inputs or
  /// wired to each other, and the document is solved.
  /// </summary>
  internal static class ComponentDocument
  {
    /// <summary>Places the component with this id in the document (a new one when null).</summary>
    internal static IGH_Component Place(string id, GH_Document document = null)
    {
      var component = Grasshopper.Instances.ComponentServer.EmitObject(new Guid(id)) as IGH_Component;
      Assert.NotNull(component);
      // The editor enables a document when it shows it; only an enabled document solves.
      document = document ?? new GH_Document();
      document.Enabled = true;
      document.AddObject(component, false);
      return component;
    }

    /// <summary>Gives input i the values as its stored data (null leaves the input as it is).</summary>
    internal static void Set(IGH_Component component, int input, params object[] values)
    {
      object param = component.Params.Input[input];
      var data = param.GetType().GetProperty("PersistentData").GetValue(param);
      data.GetType().GetMethod("Clear").Invoke(data, null);
      param.GetType().GetMethod("SetPersistentData", new[] { typeof(object[]) }).Invoke(param, new object[] { values });
      // As the editor does after a user edits stored data: the next solution recomputes from here.
      component.Params.Input[input].ExpireSolution(false);
    }

    /// <summary>Places the component in a new document, sets its inputs and solves the document.</summary>
    internal static IGH_Component Solve(string id, params object[] inputs)
    {
      var component = Place(id);
      for (int i = 0; i < inputs.Length; i++)
      {
        if (inputs[i] == null) continue;
        Set(component, i, inputs[i] is object[] list ? list : new[] { inputs[i] });
      }
      component.OnPingDocument().NewSolution(false);
      return component;
    }

    /// <summary>The items of an output, as their plain values.</summary>
    internal static List<object> Values(IGH_Component component, int output)
    {
      return component.Params.Output[output].VolatileData.AllData(true).Select(g => g.ScriptVariable()).ToList();
    }

    internal static string Messages(IGH_ActiveObject obj, GH_RuntimeMessageLevel level)
    {
      return string.Join("|", obj.RuntimeMessages(level));
    }
  }
}
