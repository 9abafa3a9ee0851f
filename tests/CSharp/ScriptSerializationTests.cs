using System.IO;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages.Roslyn;
using Rhino.Runtime.Code.Serialization.Json;
using Xunit;

namespace Tests
{
  [Collection(ScriptRuntime.Collection)]
  public class ScriptSerializationTests
  {
    static ScriptSerializationTests() => ScriptRuntime.Start();

    [Fact]
    public void CodeRoundTripsThroughJsonAndRuns()
    {
      var code = RhinoCode.CreateCode("// #! csharp\nc = a * 2;\n");
      code.Title = "double";

      string json = JsonStream.Write(new TemplateScript(code));
      var read = JsonStream.Read<TemplateScript>(json);

      Assert.Equal("double", read.Title);
      var copy = read.CreateCode();
      copy.Inputs.Add("a");
      copy.Outputs.Add("c");
      var context = new RunContext("test");
      context.Inputs.Set("a", 21);
      context.Outputs.Set("c");
      copy.Run(context);
      Assert.Equal(42, context.Outputs.Get("c"));
    }
  }
}
