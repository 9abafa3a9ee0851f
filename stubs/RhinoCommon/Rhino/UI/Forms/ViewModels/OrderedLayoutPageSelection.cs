// Stand-in for the host print dialog's record of one layout chosen for printing, in the order chosen.
using System;

namespace Rhino.UI.Forms.ViewModels
{
  public class OrderedLayoutPageSelection
  {
    public uint PageViewSerialNumber { get; set; }
    public Guid PageViewGroupId { get; set; }
  }
}
