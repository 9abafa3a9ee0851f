using System.IO;
using Grasshopper.Kernel;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// Part 039 (Glasses.gha): the Save Logo component writes the icons of the document's other
  /// objects to image files named after its path input.
  /// </summary>
  public class GlassesTests
  {
    const string SaveLogo = "{9e321154-af2d-4322-8845-0ec517ae72ce}";

    [Fact]
    public void SaveLogoWritesTheIconsOfTheOtherObjects()
    {
      var folder = Path.Combine(Path.GetTempPath(), "glasses-" + System.Guid.NewGuid().ToString("N"));
      Directory.CreateDirectory(folder);
      var path = Path.Combine(folder, "logo.png");

      var doc = new GH_Document { Enabled = true };
      var saver = Place(SaveLogo, doc);
      var other = Place(SaveLogo, doc);
      Set(saver, 0, path);
      Set(other, 0, path);
      Set(saver, 1, false);
      doc.NewSolution(false);
      // Nothing is written until the toggle is on.
      Assert.Empty(Directory.GetFiles(folder));

      Set(saver, 1, true);
      doc.NewSolution(false);
      // The index is the other object's place in the document; the saver skips itself.
      Assert.Equal(new[] { Path.Combine(folder, "logo_1.png") }, Directory.GetFiles(folder));
      using (var image = System.Drawing.Image.FromFile(Path.Combine(folder, "logo_1.png")))
        Assert.Equal(24, image.Width);
      Directory.Delete(folder, true);
    }

    [Fact]
    public void SaveLogoWritesTheIconOfACluster()
    {
      var folder = Path.Combine(Path.GetTempPath(), "glasses-" + System.Guid.NewGuid().ToString("N"));
      Directory.CreateDirectory(folder);
      var path = Path.Combine(folder, "logo.png");

      var doc = new GH_Document { Enabled = true };
      var saver = Place(SaveLogo, doc);
      Place("{4C0A1A2B-6D3E-4F57-8B2E-1C9D5E7A3F60}", doc);
      Set(saver, 0, path);
      Set(saver, 1, true);
      doc.NewSolution(false);
      Assert.Equal("", Problems(saver));
      using (var image = System.Drawing.Image.FromFile(Path.Combine(folder, "logo_1.png")))
        Assert.Equal(24, image.Width);
      Directory.Delete(folder, true);
    }
  }
}
