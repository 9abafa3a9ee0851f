/*
 * Supplies fixed vendor contact details that Rhino reads for this plug-in; each override returns a
 * constant string, and none reads or shares state.
 */
using RMA.Rhino;

namespace GrasshopperPlugin
{
  /// <summary>
  /// Information about Grasshopper 
  /// </summary>
  public class GrasshopperAttributes : MRhinoPlugInAttributes
  {
    public override string Organization()
    {
      return "Example Design Tools";
    }

    public override string Address()
    {
      // The \n splits the address into two lines.
      return "100 Sample Street\nSpringfield";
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

    public override string UpdateURL()
    {
      // Returns the same string as Website.
      return "http://www.plugin-vendor.example";
    }
  }
}
