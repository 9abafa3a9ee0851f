/*
 * These tests drive `BoxEditPanel` directly against a session document. Points are selected, and
 * `PanelShown` loads the selection's bounding box into the size and scale fields. Values are typed
 * into those private fields, found by reflection, and `Apply` transforms the selected objects
 * about the box centre. The tests then read every point object back from the document to check
 * which moved and which were kept.
 */
using System.Linq;
using System.Reflection;
using Commands.Commands.BoxEdit;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Xunit;

namespace Tests
{
  /// <summary>The BoxEdit panel of part 003 on the headless Eto platform.</summary>
  [Collection("Host commands")]
  public class CommandsBoxEditTests
  {
    /// <summary>
    /// Reads a private instance field of the panel by name. A wrong name leaves `GetField`
    /// returning null, and the `GetValue` call then throws a `NullReferenceException`.
    /// </summary>
    static Rhino.UI.Controls.NumericUpDownWithUnitParsing Field(BoxEditPanel panel, string name)
    {
      return (Rhino.UI.Controls.NumericUpDownWithUnitParsing)typeof(BoxEditPanel).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(panel);
    }

    [Fact]
    public void TypedSizeScalesTheSelectedObjectsAboutTheBoxCenter()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(2, 4, 0));
        s.Doc.Objects.AddPoint(new Point3d(10, 10, 10));
        s.Doc.Objects.Select(a, true);
        s.Doc.Objects.Select(b, true);

        using (var panel = new BoxEditPanel(s.Doc.RuntimeSerialNumber))
        {
          // Showing the panel reads the current selection. The box of (0,0,0) and (2,4,0) is 2
          // wide and 4 deep, centred at (1,2,0).
          panel.PanelShown(s.Doc.RuntimeSerialNumber, ShowPanelReason.Show);
          Assert.Equal(2.0, Field(panel, "SizeX").Value, 9);
          Assert.Equal(4.0, Field(panel, "SizeY").Value, 9);

          // Doubling X alone leaves Y; the scale field of X follows.
          Field(panel, "SizeX").Value = 4.0;
          // The scale follows as new size over old size: 4 / 2 = 2.
          Assert.Equal(2.0, Field(panel, "ScaleX").Value, 9);
          // Scaling X by 2 about centre x = 1 maps x = 0 to 1 + 2·(0 − 1) = −1 and x = 2 to 3. The
          // unselected point stays put.
          panel.Apply();
        }

        var xs = s.Doc.Objects.OfType<PointObject>().Select(p => p.PointGeometry.Location).OrderBy(p => p.X).ToArray();
        Assert.Equal(new Point3d(-1, 0, 0), xs[0]);
        Assert.Equal(new Point3d(3, 4, 0), xs[1]);
        Assert.Equal(new Point3d(10, 10, 10), xs[2]);
      }
    }

    [Fact]
    public void UniformSizeScalesEveryAxisAndCopyKeepsTheOriginals()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(2, 4, 6));
        s.Doc.Objects.Select(a, true);
        s.Doc.Objects.Select(b, true);

        using (var panel = new BoxEditPanel(s.Doc.RuntimeSerialNumber))
        {
          panel.PanelShown(s.Doc.RuntimeSerialNumber, ShowPanelReason.Show);
          // `SizeLock` is set on the data context by reflection; with it on, a change to one size
          // scales all three axes.
          panel.DataContext.GetType().GetProperty("SizeLock").SetValue(panel.DataContext, true);
          ((Eto.Forms.CheckBox)typeof(BoxEditPanel).GetField("m_chk_copy", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(panel)).Checked = true;

          // The box is 2 x 4 x 6, so setting X to 1 gives a factor of 0.5. Y becomes 2, Z becomes
          // 3, and every scale field reads 0.5.
          Field(panel, "SizeX").Value = 1.0;
          Assert.Equal(2.0, Field(panel, "SizeY").Value, 9);
          Assert.Equal(0.5, Field(panel, "ScaleZ").Value, 9);
          panel.Apply();
        }

        var points = s.Doc.Objects.OfType<PointObject>().Select(p => p.PointGeometry.Location).ToArray();
        // With copy on, the two originals stay, and two scaled copies are added about the centre
        // (1,2,3): (0,0,0) goes to (0.5,1,1.5) and (2,4,6) goes to (1.5,3,4.5).
        Assert.Equal(4, points.Length);
        Assert.Contains(new Point3d(0, 0, 0), points);
        Assert.Contains(new Point3d(0.5, 1, 1.5), points);
        Assert.Contains(new Point3d(1.5, 3, 4.5), points);
      }
    }
  }
}
