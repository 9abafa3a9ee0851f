// Stand-in for the host print dialog's layout entry.
using System;

namespace Rhino.UI.Forms.ViewModels
{
  public class PageViewItem
  {
    public string PageViewName { get; set; }
    public string PageName { get; set; }
    /// <summary>The layout's page number, counted from 1.</summary>
    public int PageNumber { get; set; }
    public Guid ViewGuid { get; set; }
    public bool Checked { get; set; }
    public uint RuntimeSerialNumber { get; set; }
  }
}
