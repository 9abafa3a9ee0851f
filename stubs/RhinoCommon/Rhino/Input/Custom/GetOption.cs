// Stand-in for the host's option getter.
namespace Rhino.Input.Custom
{
  public class GetOption : GetBaseClass
  {
    public GetOption() { }
    public GetResult Get() { return Read(item => GetResult.NoResult); }
  }
}
