using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Rhino;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  public class ExportSVGTests
  {
    [Fact]
    public void DocumentExportsToAnSvgOfItsObjects()
    {
      var registry = new Host.CommandRegistry();
      registry.LoadAssembly(typeof(Export_SVG.ExportSvgPlugIn).Assembly, new StringWriter());

      var doc = new RhinoDoc();
      doc.Objects.AddPolyline(new[] { new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 5, 0) });
      doc.Objects.AddCircle(new Circle(new Point3d(0, 0, 0), 4));
      doc.Objects.AddPoint(new Point3d(3, 3, 0));
      var hidden = doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(0, 9, 0));
      doc.Objects.Hide(hidden, true);

      var file = Path.Combine(Path.GetTempPath(), "svg_" + Guid.NewGuid().ToString("N") + ".svg");
      Assert.True(doc.Export(file));

      var svg = XDocument.Load(file);
      XNamespace ns = "http://www.w3.org/2000/svg";
      Assert.Equal(ns + "svg", svg.Root.Name);
      Assert.Single(svg.Descendants(ns + "polyline"));
      Assert.Equal(64, svg.Descendants(ns + "polygon").Single().Attribute("points").Value.Split(' ').Length);
      Assert.Single(svg.Descendants(ns + "circle"));
      File.Delete(file);
    }
  }
}
