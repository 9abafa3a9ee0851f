/*
 * Checks that the command registry answers an unknown command on the console and keeps running,
 * while Exit ends the run.
 */
using System.IO;
using Xunit;

namespace Tests
{
  public class HostTests
  {
    [Fact]
    public void UnknownCommandGetsTheHostsAnswer()
    {
      var registry = new Host.CommandRegistry();
      var output = new StringWriter();
      var saved = System.Console.Out;
      // Console output is captured so the answer can be read, and restored in finally for later
      // tests.
      System.Console.SetOut(output);
      try
      {
        Assert.True(registry.RunLine("NoSuchCommand 1 2"));
        Assert.False(registry.RunLine("Exit"));
      }
      finally { System.Console.SetOut(saved); }
      Assert.Contains("Unknown command: NoSuchCommand", output.ToString());
    }
  }
}
