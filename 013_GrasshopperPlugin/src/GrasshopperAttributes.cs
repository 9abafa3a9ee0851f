/*
 * Supplies the vendor details shown for the plug-in by overriding each attribute method of the
 * host's attributes base class with a fixed string, so nothing here depends on state or call
 * order.
 */
using RMA.Rhino;

namespace GrasshopperPlugin
{
  public class GrasshopperAttributes : MRhinoPlugInAttributes
  {
    public override string Organization()
    {
      return "Example Software Associates";
    }

    public override string Address()
    {
      return "100 Example Street\nSpringfield";
    }

    public override string Country()
    {
      return "USA";
    }

    public override string Email()
    {
      return "support@plugin-vendor.example";
    }

    public override string Phone()
    {
      return "(555) 010-0100";
    }

    public override string Fax()
    {
      return "(555) 010-0101";
    }

    public override string Website()
    {
      return "http://www.plugin-vendor.example";
    }

    /// <summary>
    /// Returns the same string as Website, so the update location and the home page stay identical
    /// unless both are edited.
    /// </summary>
    public override string UpdateURL()
    {
      return "http://www.plugin-vendor.example";
    }
  }
}
