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

    /// <summary>The errors and warnings of the component.</summary>
    internal static string Problems(IGH_Component c) => Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning);

    /// <summary>The one item of the output named so (null when it holds none).</summary>
    internal static object Output(IGH_Component c, string name) => Values(c, c.Params.IndexOfOutputParam(name)).SingleOrDefault();

    /// <summary>The index of the input named so (-1 when it is not shown).</summary>
    internal static int Input(IGH_Component c, string name) => c.Params.IndexOfInputParam(name);

    /// <summary>Wires output <paramref name="output"/> of one component into the named input of another.</summary>
    internal static void Wire(IGH_Component to, string input, IGH_Component from, int output = 0) => to.Params.Input[Input(to, input)].AddSource(from.Params.Output[output]);

    /// <summary>Places the component with all its inputs and outputs shown (as added from its menu).</summary>
    internal static IGH_Component PlaceAll(string id, GH_Document document = null)
    {
      var c = Place(id, document);
      var zui = (IGH_VariableParameterComponent)c;
      foreach (var side in new[] { GH_ParameterSide.Input, GH_ParameterSide.Output })
      {
        var list = side == GH_ParameterSide.Input ? c.Params.Input : c.Params.Output;
        for (int i = 0; i <= list.Count; i++)
          while (zui.CanInsertParameter(side, i))
          {
            var param = zui.CreateParameter(side, i);
            if (side == GH_ParameterSide.Input) c.Params.RegisterInputParam(param, i); else c.Params.RegisterOutputParam(param, i);
            i++;
          }
      }
      zui.VariableParameterMaintenance();
      return c;
    }

    /// <summary>
    /// The document as the editor has it once it opened it from a file: saved to a .ghx file
    /// through the kernel's archive, read back, enabled and solved.
    /// </summary>
    internal static GH_Document Solved(GH_Document document)
    {
      var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "saved-" + Guid.NewGuid().ToString("N") + ".ghx");
      try
      {
        Assert.True(new GH_DocumentIO(document).Save(file));
        var io = new GH_DocumentIO();
        Assert.True(io.Open(file));
        io.Document.Enabled = true;
        io.Document.NewSolution(false);
        return io.Document;
      }
      finally { System.IO.File.Delete(file); }
    }

    /// <summary>The component of the opened document that was saved from <paramref name="saved"/>.</summary>
    internal static IGH_Component Opened(GH_Document document, IGH_Component saved) => (IGH_Component)document.FindObject(saved.InstanceGuid, true);
  }
}
