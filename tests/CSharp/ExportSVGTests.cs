using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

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

    [Fact]
    public void BlockExportComponentWritesSvgAndPdfThroughTheirPlugIns()
    {
      // The export plug-ins loaded beside the host's commands plug-in, as at the host's start: the
      // component finds each by its file type.
      var registry = new Host.CommandRegistry();
      registry.LoadAssembly(typeof(Commands.CommandsPlugIn).Assembly, new StringWriter());
      registry.LoadAssembly(typeof(ExportPDF.ExportPdfPlugIn).Assembly, new StringWriter());
      registry.LoadAssembly(typeof(Export_SVG.ExportSvgPlugIn).Assembly, new StringWriter());
      var folder = Path.Combine(Path.GetTempPath(), "svg_" + Guid.NewGuid().ToString("N"));
      Directory.CreateDirectory(folder);
      try
      {
        foreach (var name in new[] { "part.svg", "part.pdf" })
        {
          var block = Place("{eacece94-a2fa-4c51-9461-2baa582bc403}");
          Set(block, Input(block, "Objects"), new GH_Curve(new LineCurve(new Point3d(0, 0, 0), new Point3d(10, 5, 0))));
          Set(block, Input(block, "Name"), "Part");
          var export = PlaceAll("{72030d3d-12fc-4f1f-8565-c924781eef67}", block.OnPingDocument());
          Wire(export, "Block Definition", block);
          Set(export, Input(export, "File Path"), Path.Combine(folder, name));
          Set(export, Input(export, "Export"), true);
          export.OnPingDocument().NewSolution(false);
          Assert.Equal("", Problems(export));
        }
        XNamespace ns = "http://www.w3.org/2000/svg";
        Assert.Single(XDocument.Load(Path.Combine(folder, "part.svg")).Descendants(ns + "polyline"));
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(folder, "part.pdf")));
      }
      finally { Directory.Delete(folder, true); }
    }
  }
}
