// Stand-in for the host's English/local string pair: the program runs in English.
namespace Rhino.UI
{
  public class LocalizeStringPair
  {
    public LocalizeStringPair(string english, string local) { English = english; Local = local ?? english; }
    public string English { get; }
    public string Local { get; }
    public override string ToString() { return Local; }
    public static implicit operator string(LocalizeStringPair pair) { return pair?.Local; }
  }
}
