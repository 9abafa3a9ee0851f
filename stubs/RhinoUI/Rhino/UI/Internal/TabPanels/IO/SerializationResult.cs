// Stand-in for the outcome of reading a toolbar file: success, and the messages of what went wrong.
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels.IO
{
  public class SerializationResult
  {
    public bool IsSuccess => Messages.Count == 0;
    public List<string> Messages { get; } = new List<string>();
  }
}
